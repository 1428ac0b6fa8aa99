Option Explicit On
Option Strict On

''' <summary>
''' Registers the trial's sound effects and background music, each cut from one packed file at fixed
''' byte offsets.
''' </summary>
Public Class SoundLoader
    '体験版のサウンドデータカタログ
    Public Function LoadSoundSet() As Boolean
        ' Every offset below is tied to this file's exact byte layout. If the file is repacked,
        ' every range has to be recomputed.
        Dim path As String = Application.StartupPath & "\Data\krpesoundtrial.yrt"
        ' When the file is missing, no sound is registered and the caller gets False.
        Dim loaded As Boolean = GameData.Resources.FileExists(path)
        ' Existence is tested before anything is read, so a missing file costs no read and
        ' registers nothing. No Try block surrounds the read or the slices, so an exception from
        ' either leaves this method without reaching the Return, after every entry above the
        ' failing line has already been added.
        If loaded Then
            ' The whole file is read once, and every entry is sliced from this one array.
            Dim data() As Byte = GameData.Resources.ReadAllBytes(path)

            ' Ranges are contiguous and in file order: each start is the previous end plus one,
            ' for example 0–119903 and then 119904. Inserting or resizing one entry shifts every
            ' later range.
            GameData.Books.AddSound("お金", Calc.Slice(data, 0, 119903), SoundBank.PlayMode.Once, 0)
            ' This range holds 187221 − 119904 + 1 = 67318 bytes, against 119904 for the entry
            ' above. Lengths differ freely, and only the start-equals-previous-end-plus-one rule
            ' ties neighbouring lines together.
            GameData.Books.AddSound("レベルアップ", Calc.Slice(data, 119904, 187221), SoundBank.PlayMode.Once, 0)
            ' To check a line, compare its start with the end on the line above: 187221 + 1 =
            ' 187222 here, so arrow00 holds 191297 − 187222 + 1 = 4076 bytes.
            GameData.Books.AddSound("arrow00", Calc.Slice(data, 187222, 191297), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("beep09", Calc.Slice(data, 191298, 198551), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("bell10", Calc.Slice(data, 198552, 222281), SoundBank.PlayMode.Once, 0)
            ' Lines run in byte order, not name order: bell10 precedes bell01, bosu14 sits before
            ' biri00, and bosu00 comes much later. Keep that order when editing so each start can
            ' still be checked against the line directly above.
            GameData.Books.AddSound("bell01", Calc.Slice(data, 222282, 228883), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("bell08", Calc.Slice(data, 228884, 244565), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("bosu14", Calc.Slice(data, 244566, 256129), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("biri00", Calc.Slice(data, 256130, 259285), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("biri02", Calc.Slice(data, 259286, 264889), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("biri03", Calc.Slice(data, 264890, 272295), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("bom00", Calc.Slice(data, 272296, 296045), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("bom15", Calc.Slice(data, 296046, 379913), SoundBank.PlayMode.Once, 0)
            ' 410616 ends this entry and bom32 starts at 410617, an odd start after a run of even
            ' ones. Entries are packed back to back at their exact lengths, with no padding or
            ' alignment between them.
            GameData.Books.AddSound("bom20_c", Calc.Slice(data, 379914, 410616), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("bom32", Calc.Slice(data, 410617, 482180), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("bom35", Calc.Slice(data, 482181, 562494), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("bosu00", Calc.Slice(data, 562495, 566654), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("byoro06", Calc.Slice(data, 566655, 581002), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("buble03", Calc.Slice(data, 581003, 627556), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("burst00", Calc.Slice(data, 627557, 658743), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("close01", Calc.Slice(data, 658744, 682219), SoundBank.PlayMode.Once, 0)
            ' cursor32 comes before cursor02 because of its place in the file, and its range holds
            ' 742167 − 682220 + 1 = 59948 bytes.
            GameData.Books.AddSound("cursor32", Calc.Slice(data, 682220, 742167), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("cursor02", Calc.Slice(data, 742168, 781647), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("cursor09", Calc.Slice(data, 781648, 808911), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("cursor10", Calc.Slice(data, 808912, 844507), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("cursor26", Calc.Slice(data, 844508, 903199), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("don09_a", Calc.Slice(data, 903200, 944991), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("drag03", Calc.Slice(data, 944992, 955339), SoundBank.PlayMode.Once, 0)
            ' eco00, eco01 and eco03 form one unbroken run from 955340 to 1084153, with no entry
            ' between them.
            GameData.Books.AddSound("eco00", Calc.Slice(data, 955340, 993757), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("eco01", Calc.Slice(data, 993758, 1029069), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("eco03", Calc.Slice(data, 1029070, 1084153), SoundBank.PlayMode.Once, 0)
            ' fire00, fire01 and fire02 hold 66604, 68340 and 116524 bytes, so numbered names say
            ' nothing about equal sizes.
            GameData.Books.AddSound("fire00", Calc.Slice(data, 1084154, 1150757), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("fire01", Calc.Slice(data, 1150758, 1219097), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("fire02", Calc.Slice(data, 1219098, 1335621), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("fm000", Calc.Slice(data, 1335622, 1364423), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("fm001", Calc.Slice(data, 1364424, 1403253), SoundBank.PlayMode.Once, 0)
            ' fm002 ends at 1430088 and fm003 begins at 1430089, so the five fm entries form one
            ' unbroken run from 1335622 to 1494415.
            GameData.Books.AddSound("fm002", Calc.Slice(data, 1403254, 1430088), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("fm003", Calc.Slice(data, 1430089, 1484387), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("fm004", Calc.Slice(data, 1484388, 1494415), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("freeze00", Calc.Slice(data, 1494416, 1517357), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("gas02", Calc.Slice(data, 1517358, 1542613), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("goro04", Calc.Slice(data, 1542614, 1554739), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("gun00_r", Calc.Slice(data, 1554740, 1570877), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("gun28", Calc.Slice(data, 1570878, 1593856), SoundBank.PlayMode.Once, 0)
            ' gun04 and gun05 are both 26588 bytes long (1620444 − 1593857 + 1 and 1647032 −
            ' 1620445 + 1), yet each keeps its own range. Equal lengths do not let one range stand
            ' in for the other.
            GameData.Books.AddSound("gun04", Calc.Slice(data, 1593857, 1620444), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("gun05", Calc.Slice(data, 1620445, 1647032), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("hit79", Calc.Slice(data, 1647033, 1666460), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("hit26", Calc.Slice(data, 1666461, 1671122), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("hit34", Calc.Slice(data, 1671123, 1676386), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("hit41", Calc.Slice(data, 1676387, 1685240), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("hit_s08_b", Calc.Slice(data, 1685241, 1721728), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("hit_s02", Calc.Slice(data, 1721729, 1730220), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("hit_s03_a", Calc.Slice(data, 1730221, 1736780), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("hit_s06", Calc.Slice(data, 1736781, 1745016), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("jya00", Calc.Slice(data, 1745017, 1756516), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("kachi36", Calc.Slice(data, 1756517, 1768518), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("mecha02", Calc.Slice(data, 1768519, 1780852), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("metal00", Calc.Slice(data, 1780853, 1791750), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("metal29_b", Calc.Slice(data, 1791751, 1805532), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("mizu03", Calc.Slice(data, 1805533, 1841536), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("noise11_a", Calc.Slice(data, 1841537, 1876366), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("noise16", Calc.Slice(data, 1876367, 1896844), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("open02", Calc.Slice(data, 1896845, 1905164), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("open25", Calc.Slice(data, 1905165, 1910268), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("pi56_b", Calc.Slice(data, 1910269, 1916725), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("power35", Calc.Slice(data, 1916726, 1944177), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("power00", Calc.Slice(data, 1944178, 1951107), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("power07", Calc.Slice(data, 1951108, 1963405), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("power11", Calc.Slice(data, 1963406, 1990087), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("power24", Calc.Slice(data, 1990088, 2000717), SoundBank.PlayMode.Once, 0)
            ' power32 ends at 2037682, so push17 must start at 2037683. Both Slice bounds are
            ' absolute offsets into data, not lengths.
            GameData.Books.AddSound("power32", Calc.Slice(data, 2000718, 2037682), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("push17", Calc.Slice(data, 2037683, 2046128), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("push14", Calc.Slice(data, 2046129, 2058372), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("puu37", Calc.Slice(data, 2058373, 2073812), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("pyoro06", Calc.Slice(data, 2073813, 2079248), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("pyoro17", Calc.Slice(data, 2079249, 2098068), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("saku00", Calc.Slice(data, 2098069, 2103774), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("swing38", Calc.Slice(data, 2103775, 2119407), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("swing04", Calc.Slice(data, 2119408, 2130417), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("swing06", Calc.Slice(data, 2130418, 2132799), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("swing07", Calc.Slice(data, 2132800, 2142491), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("swing10", Calc.Slice(data, 2142492, 2158251), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("swing12", Calc.Slice(data, 2158252, 2164521), SoundBank.PlayMode.Once, 0)
            ' swing24_a holds 2166237 − 2164522 + 1 = 1716 bytes, the shortest range in the list,
            ' and it follows the same contiguous rule as the long ones.
            GameData.Books.AddSound("swing24_a", Calc.Slice(data, 2164522, 2166237), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("water01_a", Calc.Slice(data, 2166238, 2204137), SoundBank.PlayMode.Once, 0)
            GameData.Books.AddSound("whip00", Calc.Slice(data, 2204138, 2219273), SoundBank.PlayMode.Once, 0)
            ' fall04 holds 2335653 − 2219274 + 1 = 116380 bytes, close to fire02's 116524. Size
            ' alone never changes the mode: every PlayMode.Once call here passes 0, whatever its
            ' length.
            GameData.Books.AddSound("fall04", Calc.Slice(data, 2219274, 2335653), SoundBank.PlayMode.Once, 0)
            ' The Japanese names are passed exactly as written, like the others.
            GameData.Books.AddSound("発射", Calc.Slice(data, 2335654, 2391579), SoundBank.PlayMode.Once, 0)
            ' 警報 holds 2434089 − 2391580 + 1 = 42510 bytes, starting right after 発射 ends at
            ' 2391579.
            GameData.Books.AddSound("警報", Calc.Slice(data, 2391580, 2434089), SoundBank.PlayMode.Once, 0)
            ' 空腹 holds 2646189 − 2434090 + 1 = 212100 bytes, more than any other PlayMode.Once
            ' entry, yet it still passes 0 like the rest.
            GameData.Books.AddSound("空腹", Calc.Slice(data, 2434090, 2646189), SoundBank.PlayMode.Once, 0)
            ' 白兵 is the last PlayMode.Once entry. Together the effects fill bytes 0 through
            ' 2677421, 2677422 bytes in all, and every looping track lies after them, starting at
            ' 2677422.
            GameData.Books.AddSound("白兵", Calc.Slice(data, 2646190, 2677421), SoundBank.PlayMode.Once, 0)
            ' Effects above pass 0 with PlayMode.Once. Looping tracks pass end minus start plus
            ' one, for example 6387086 − 2677422 + 1 = 3709665. Update that value whenever a
            ' track's range changes.
            GameData.Books.AddSound("海戦", Calc.Slice(data, 2677422, 6387086), SoundBank.PlayMode.Loop, 3709665)
            ' 1430543 = 7817629 − 6387087 + 1, the byte count of this track's own range.
            GameData.Books.AddSound("戦闘", Calc.Slice(data, 6387087, 7817629), SoundBank.PlayMode.Loop, 1430543)
            ' 1347135 = 9164764 − 7817630 + 1. A change to either bound of this range must also
            ' change this number.
            GameData.Books.AddSound("探検", Calc.Slice(data, 7817630, 9164764), SoundBank.PlayMode.Loop, 1347135)
            ' 1708592 = 10873356 − 9164765 + 1. The five looping tracks together span 12403528 −
            ' 2677422 + 1 = 9726107 bytes, more than three times the effects before them.
            GameData.Books.AddSound("航海", Calc.Slice(data, 9164765, 10873356), SoundBank.PlayMode.Loop, 1708592)
            ' Its end, 12403528, is the highest offset read. The packed file must reach at least
            ' that far for this last track to be complete.
            GameData.Books.AddSound("島", Calc.Slice(data, 10873357, 12403528), SoundBank.PlayMode.Loop, 1530172)
        End If
        ' True means only that the file existed. No range is compared against data.Length here.
        Return loaded
    End Function
End Class
