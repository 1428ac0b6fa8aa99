''' <summary>船長と船員の名簿</summary>
Public Class PartyRoster
    ''' <summary>船員の能力</summary>
    Private stats As New Collection
    ''' <summary>船員のスキル習得状況</summary>
    Private skills As New Collection
    ''' <summary>船員の加入状況</summary>
    Private crew As New Collection
    ''' <summary>特技</summary>
    Private perks As New Collection

    ''' <summary>船長</summary>
    Private captain As StatBlock
    ''' <summary>船長の習得スキル</summary>
    Private captainSkills() As Counter
    ''' <summary>船長の経験値</summary>
    Private captainEntry As CrewEntry

    Private Const MaxPartySize As Integer = 11
    Private Const MaxReserveSize As Integer = 5

    ''' <summary>役職</summary>
    Public Enum ShipRole
        ''' <summary>副官</summary>
        Deputy = 1
        ''' <summary>参謀</summary>
        Strategist
        ''' <summary>測量士</summary>
        Surveyor
        ''' <summary>砲撃手</summary>
        Gunner
        ''' <summary>見張り</summary>
        Lookout
        ''' <summary>操舵手</summary>
        Helmsman
        ''' <summary>切込隊長</summary>
        Swordsman
        ''' <summary>料理長</summary>
        Cook
        ''' <summary>船大工</summary>
        Shipwright
        ''' <summary>船医</summary>
        Doctor
    End Enum

    ''' <summary>
    ''' ResourceKind starts at 0 with Weapon. GetEquipableCategory uses it only to choose which
    ''' equipment category field to read from a race record. ShipRole starts at 1 because crew
    ''' entries use 0 to mean no role.
    ''' </summary>
    Public Enum ResourceKind
        Weapon = 0
        Armor
        Helmet
        Shield
    End Enum

    ''' <summary>特技</summary>
    Public Enum CombatPerk
        ''' <summary>精神統一</summary>
        Focus = 1
        ''' <summary>無詠唱</summary>
        Silentcast
        ''' <summary>魔法ブースト</summary>
        MagicBoost
        ''' <summary>高速ダンス</summary>
        QuickDance
        ''' <summary>リジェネ</summary>
        Regen
        ''' <summary>見切る</summary>
        Dodge
        ''' <summary>見よう見真似</summary>
        Mimic
        ''' <summary>観察眼</summary>
        Observe
    End Enum

    ''' <summary>性格</summary>
    Public Enum Trait
        ''' <summary>
        ''' Trait values form three contiguous ranges that BuildRoster rolls separately: Glutton to
        ''' Unlucky (1 to 7) for DietTrait, Sturdy to Nearsighted (8 to 17) for CombatTrait, and
        ''' Talkative to Expert (18 to 27) for RoleTrait. The rolls take the first and last member
        ''' of each range as bounds, so a value added inside a range joins that range's rolls.
        ''' </summary>
        Glutton = 1
        LightEater
        Carnivore
        Vegetarian
        Strong
        Lucky
        Unlucky
        Sturdy
        Frail
        Swift
        Lonely
        Gambler
        LikesMen
        LikesWomen
        Practical
        KeenEyed
        Nearsighted
        ''' <summary>
        ''' Talkative through Expert are the role traits. CalculateRoleBonus pairs each of these ten
        ''' with exactly one ShipRole for its 1.5 multiplier: Talkative with Deputy, Meticulous with
        ''' Surveyor, MindsEye with Strategist, BattleMad with Swordsman, Domestic with Cook,
        ''' Dexterous with Helmsman, SpatialSense with Gunner, Concentration with Lookout, Erudite
        ''' with Doctor and Expert with Shipwright.
        ''' </summary>
        Talkative
        Meticulous
        MindsEye
        BattleMad
        Domestic
        Dexterous
        SpatialSense
        Concentration
        Erudite
        Expert
    End Enum

    ''' <summary>
    ''' `ReDim` leaves two skill slots, indexes 0 and 1, both Nothing. ParseRoster or BuildRoster
    ''' has to fill them before any method calls GetValue on them, or that call fails on Nothing.
    ''' </summary>
    Public Sub New()
        ReDim Me.captainSkills(1)
    End Sub

    ''' <summary>船長, 船員の情報を初期化</summary>
    Private Sub ClearAll()
        ' ClearAll empties the four collections and drops the captain objects. It keeps
        ' captainSkills at two slots, so ParseRoster and BuildRoster can refill indexes 0 and 1
        ' without another `ReDim`.
        Me.stats.Clear()
        Me.skills.Clear()
        Me.crew.Clear()
        Me.perks.Clear()
        Me.captain = Nothing
        Me.captainSkills(0) = Nothing
        Me.captainSkills(1) = Nothing
        Me.captainEntry = Nothing

    End Sub

    ''' <summary>
    ''' 名簿の情報を格納
    ''' </summary>
    ''' <param name="rosterText">名簿の情報を格納したstring
    ''' "船長/船長の経験値/習得スキル1/習得スキル2/船員/スキル/加入状況/特技"
    ''' </param>
    Public Sub ParseRoster(ByVal rosterText As String)
        ' The text is split on '/' into sections in the same order ToSaveString writes them. At
        ' least seven sections are needed, or reading sections(4) to sections(6) throws
        ' IndexOutOfRangeException; an eighth perk section is optional. A '/' inside any record
        ' would shift every later section by one.
        Dim sections() As String = rosterText.Split("/"c) '船長/船長の経験値/習得スキル/船員/スキル/加入状況/特技を取得
        Dim records() As String
        Dim perkEntry As PerkEntry
        Dim member As StatBlock
        Dim entry As CrewEntry
        Dim skillEntry As LearnedSkill
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        ' Clearing first makes a parse replace the roster already held instead of merging into it.
        ' Duplicate keys from an earlier load would otherwise make the keyed Add calls below
        ' throw.
        Call Me.ClearAll()
        '-船長情報
        Me.captain = New StatBlock(GameData.Text.PlayerName, sections(0))
        '-船長の経験値
        Me.captainEntry = New CrewEntry(GameData.Text.PlayerName, sections(1))
        '-船長の習得スキル
        Me.captainSkills(0) = New Counter(GameData.Text.PlayerName, CInt(sections(2)), "")
        ' CInt throws on empty or non-numeric text, so an empty captain slot has to be written as
        ' a number. BuildRoster starts both slots at 0, and ToSaveString writes GetValue back into
        ' these two sections.
        Me.captainSkills(1) = New Counter(GameData.Text.PlayerName, CInt(sections(3)), "")
        '-船員情報
        records = sections(4).Split(":"c)
        ' Each ':'-separated record becomes one StatBlock keyed "ID" & CrewId. Empty records, such
        ' as those from a doubled or trailing ':', are skipped. A repeated CrewId makes
        ' Collection.Add throw ArgumentException because the key already exists.
        For i = 0 To records.Length - 1
            If records(i) <> "" Then
                member = New StatBlock("", records(i))
                Me.stats.Add(member, "ID" & member.CrewId,)
            End If
        Next
        '-スキル情報
        records = sections(5).Split(":"c)
        ' Skill records are added without a key, so duplicates survive. The collection order
        ' becomes the per-crew order that GetLearnedSkillIdAt counts by and GetSkillNames fills
        ' names from.
        For j = 0 To records.Length - 1
            If records(j) <> "" Then
                skillEntry = New LearnedSkill("", records(j))
                Me.skills.Add(skillEntry)
            End If
        Next
        '-加入状況
        records = sections(6).Split(":"c)
        ' Crew entries share the "ID" & CrewId key with stats. Many methods fetch the stats record
        ' by key for a crew entry, so each crew record needs a matching stats record or those
        ' lookups throw.
        For k = 0 To records.Length - 1
            If records(k) <> "" Then
                entry = New CrewEntry("", records(k))
                Me.crew.Add(entry, "ID" & entry.CrewId)
            End If
        Next
        '-特技情報
        If sections.Length >= 8 Then
            ' The perk section is read only when it exists and is non-empty, so a seven-section
            ' string loads with an empty perk list instead of failing.
            If sections(7) <> "" Then
                records = sections(7).Split(":"c)
                For m = 0 To records.Length - 1
                    If records(m) <> "" Then
                        perkEntry = New PerkEntry("", records(m))
                        Me.perks.Add(perkEntry)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' 船長, 船員の情報を[/]で区切った文字列で返す
    ''' </summary>
    ''' <returns>名簿の文字列</returns>
    Public Function ToSaveString() As String
        ' Eight slots, indexes 0 to 7, mirror the sections ParseRoster reads. A slot never
        ' assigned stays Nothing and is joined as empty text.
        Dim sections(7) As String '名簿の情報を格納する
        ' The captain, captainEntry and both skill slots must already be set. Calling this right
        ' after ClearAll, or before any load, fails on Nothing.
        sections(0) = Me.captain.Serialize()   '船長情報
        sections(1) = Me.captainEntry.Serialize()   '船長の経験値
        sections(2) = Me.captainSkills(0).GetValue() '習得スキル1
        sections(3) = Me.captainSkills(1).GetValue() '習得スキル2
        Dim rosterText As String
        ' Every record is followed by ':'. ParseRoster skips empty records, so the section reads
        ' back the same whether or not a trailing ':' remains after Calc.TrimLastChar.
        For Each member As StatBlock In Me.stats '船員情報
            sections(4) += member.Serialize() & ":"
        Next
        sections(4) = Calc.TrimLastChar(sections(4))
        Dim skillEntry As LearnedSkill         'スキル情報
        ' Skills and perks are written in collection order. ParseRoster adds them back in the same
        ' order, so the per-crew ordering used by the skill lookups survives a save and load.
        For Each skillEntry In Me.skills
            sections(5) = sections(5) & skillEntry.Serialize() & ":"
        Next
        sections(5) = Calc.TrimLastChar(sections(5))
        Dim entry As CrewEntry         '加入状況
        For Each entry In Me.crew
            sections(6) = sections(6) & entry.Serialize() & ":"
        Next
        sections(6) = Calc.TrimLastChar(sections(6))
        Dim perkEntry As PerkEntry         '特技情報
        For Each perkEntry In Me.perks
            sections(7) = sections(7) & perkEntry.Serialize() & ":"
        Next
        sections(7) = Calc.TrimLastChar(sections(7))
        ' String.Join puts '/' between all eight slots even when some are empty. The output
        ' therefore always has eight sections, and ParseRoster always sees a perk section.
        rosterText = String.Join("/", sections) '各部分を"/"で結合する
        Return rosterText
    End Function

    ''' <summary>役職を解除し、同行中の船員を離脱させる</summary>
    Public Sub EndCrewMission()
        ' Every crew entry loses its role, and every joined member is marked as left. Only the
        ' members who were joined are passed to GameData.Player.ClearOwner, once each.
        Dim entry As CrewEntry
        For Each entry In Me.crew
            With entry
                If .Role > 0 Then
                    .Role = 0
                End If
                If .Joined = True Then
                    .Joined = False
                    ' ClearOwner is called after Joined is already False, with the same CrewId, so
                    ' each member is released exactly once per call of this method.
                    GameData.Player.ClearOwner(.CrewId)
                End If
            End With
        Next
    End Sub

    ''' <summary>経験値ゲージを返す(最大レベルなら100)</summary>
    ''' <param name="crewId">100:船長 / その他:キャラクターID</param>
    Public Function GetExperienceGauge(ByVal crewId As Integer) As Integer
        ' Nothing assigned to an Integer gives 0. That is also the result when crewId matches no
        ' crew entry. ID 100 stands for the captain throughout this class.
        Dim rtn As Integer = Nothing
        If crewId = 100 Then
            rtn = Me.captainEntry.Experience
            ' At level 99 the gauge reads 100 whatever experience is stored. GainExperience stops
            ' adding experience at that level, so the stored value would not move again.
            If Me.captain.Level = 99 Then
                rtn = 100
            End If
            Return rtn
        End If
        Dim entry As CrewEntry
        For Each entry In Me.crew
            With entry       '加入状況
                If .CrewId = crewId Then
                    rtn = .Experience
                    ' The key lookup throws if this crew entry has no stats record with the same
                    ' ID.
                    Dim member As StatBlock = Me.stats.Item("ID" & .CrewId)
                    If member.Level = 99 Then
                        rtn = 100
                    End If
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>船長と同行中の船員に経験値を与え、結果の文を返す</summary>
    Public Function GetExperienceText() As String
        Dim rtn As String = ""
        ' Base experience is 2 + (10 − PlayType × 2). PlayType 0 gives 12, 1 gives 10 and 2 gives
        ' 8. PlayType 6 gives 0, and larger values give a negative amount.
        Dim experience As Integer = 2 + (10 - GameData.Text.PlayType * 2)
        ' The captain is given the base amount first, so the captain's result comes first in the
        ' text. GainExperience returns an empty string when nobody levels up, and Calc.AppendLine
        ' joins the pieces.
        rtn = Me.GainExperience(100, experience)
        Dim bonus As Integer = Nothing
        Dim entry As CrewEntry
        For Each entry In Me.crew
            With entry
                If .Joined = True Then
                    ' Only joined members gain experience here. Those holding a role get a
                    ' separate Calc.RandomBetween(1, 3) bonus drawn for each member; members
                    ' without a role get the base amount.
                    If .Role > 0 Then
                        bonus = Calc.RandomBetween(1, 3)
                    Else
                        bonus = 0
                    End If
                    rtn = Calc.AppendLine(rtn, Me.GainExperience(.CrewId, experience + bonus))
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>船長と仲間にできる船員の情報を取得</summary>
    ''' <returns></returns>
    Public Function BuildPartyRows() As ArrayList
        ' Each Row holds cells 0 to 13: name, race, gender, wage, level, the six stats, home,
        ' joined mark and ID. Callers read cell 13 to map a row back to a member, where 100 means
        ' the captain.
        Dim rtn As New ArrayList
        Dim listRow As Row
        '-船長情報
        listRow = New Row(13)
        ' The captain row uses fixed text for gender, wage and home, and is always shown as
        ' joined.
        Dim captainStats As StatBlock = Me.captain
        listRow.SetCell(0, GameData.Text.PlayerName)
        listRow.SetCell(1, GameData.Index.GetJob(captainStats.RaceId).Name)
        listRow.SetCell(2, "男")
        listRow.SetCell(3, "0")
        listRow.SetCell(4, captainStats.Level)
        listRow.SetCell(5, captainStats.Vitality)
        listRow.SetCell(6, captainStats.Strength)
        listRow.SetCell(7, captainStats.Agility)
        listRow.SetCell(8, captainStats.Intelligence)
        listRow.SetCell(9, captainStats.Spirit)
        listRow.SetCell(10, captainStats.Charm)
        listRow.SetCell(11, "ロンデール王国")
        listRow.SetCell(12, "○")
        listRow.SetCell(13, 100)
        rtn.Add(listRow)
        '-仲間にできる船員情報
        Dim entry As CrewEntry
        Dim member As StatBlock
        Dim profile As IslandRecord
        For Each entry In Me.crew
            ' Only recruitable crew are listed. Cell 12 shows ○ once the member has joined and ×
            ' while they are recruitable but still waiting.
            If entry.Recruitable = True Then
                member = Me.stats.Item("ID" & entry.CrewId)
                ' Name and gender come from the profile index and the race name from the job
                ' index. Level, stats and wage come from this roster's stats record, which the key
                ' lookup above requires.
                profile = GameData.Index.GetCrewProfile(entry.CrewId)
                Dim race As StatBlock3
                race = GameData.Index.GetJob(member.RaceId)
                listRow = New Row(13)
                listRow.SetCell(0, profile.Name)
                listRow.SetCell(1, race.Name)
                listRow.SetCell(2, Me.GetGenderName(profile.Gender))
                listRow.SetCell(3, member.Wage)
                listRow.SetCell(4, member.Level)
                listRow.SetCell(5, member.Vitality)
                listRow.SetCell(6, member.Strength)
                listRow.SetCell(7, member.Agility)
                listRow.SetCell(8, member.Intelligence)
                listRow.SetCell(9, member.Spirit)
                listRow.SetCell(10, member.Charm)
                ' Cell 11 turns the member's HomeIslandId into a name through GameData.Master.
                listRow.SetCell(11, GameData.Master.GetIslandName(member.HomeIslandId))
                If entry.Joined = True Then
                    listRow.SetCell(12, "○")
                Else
                    listRow.SetCell(12, "×")
                End If
                listRow.SetCell(13, entry.CrewId)
                rtn.Add(listRow)
            End If
        Next
        Return rtn
    End Function

    ''' <summary>性格を文字に変換する</summary>
    Public Function GetTraitName(ByVal traitId As Trait) As String
        ' Every enum member has its own text. Any value outside the enum, including 0, falls to
        ' Case Else and gives an empty string.
        Dim rtn As String = ""
        Select Case traitId
            Case Trait.Glutton
                rtn = "大食い"
            Case Trait.LightEater
                rtn = "小食"
            Case Trait.Carnivore
                rtn = "肉食"
            Case Trait.Vegetarian
                rtn = "菜食"
            Case Trait.Strong
                rtn = "力持ち"
            Case Trait.Lucky
                rtn = "強運"
            Case Trait.Unlucky
                rtn = "不運"
            Case Trait.Sturdy
                rtn = "頑丈"
            Case Trait.Frail
                rtn = "貧弱"
            Case Trait.Swift
                rtn = "すばやい"
            Case Trait.Lonely
                rtn = "寂しがり"
            Case Trait.Gambler
                rtn = "博打打ち"
            Case Trait.LikesMen
                rtn = "男好き"
            Case Trait.LikesWomen
                rtn = "女好き"
            Case Trait.Practical
                rtn = "実践派"
            Case Trait.KeenEyed
                rtn = "目が良い"
            Case Trait.Nearsighted
                rtn = "目が悪い"
            Case Trait.Talkative
                rtn = "饒舌"
            Case Trait.Meticulous
                rtn = "几帳面"
            Case Trait.MindsEye
                rtn = "心眼"
            Case Trait.BattleMad
                rtn = "戦闘狂"
            Case Trait.Domestic
                rtn = "家庭的"
            Case Trait.Dexterous
                rtn = "器用"
            Case Trait.SpatialSense
                rtn = "空間認識"
            Case Trait.Concentration
                rtn = "精神集中"
            Case Trait.Erudite
                rtn = "博識"
            Case Trait.Expert
                rtn = "腕利き"
            Case Else
                rtn = ""
        End Select
        Return rtn
    End Function

    ''' <summary>特技の一覧</summary>
    Public Function GetPerkRows(ByVal ownerId As Integer) As ArrayList
        ' Each row has only cell 0, holding the perk name. Perks appear in the order they were
        ' loaded or learned, and an ID with no perks gives an empty list.
        Dim rtn As New ArrayList
        Dim listRow As Row
        Dim entry As PerkEntry
        For Each entry In Me.perks
            If entry.OwnerId = ownerId Then
                listRow = New Row(0)
                listRow.SetCell(0, Me.GetPerkName(entry.Perk))
                rtn.Add(listRow)
            End If
        Next
        Return rtn
    End Function

    ''' <summary>キャラクターの説明を返す</summary>
    ''' <param name="charaID">100:船長 / その他:キャラクターID</param>
    Public Function GetImageKey(ByVal charaID As Integer) As String
        Dim rtn As String = ""
        ' The captain gets a fixed key. A crew member gets the ImageKey of its race record, and an
        ' ID with no stats record makes Collection.Item throw.
        If charaID = 100 Then
            rtn = "プレイヤー"
        Else
            Dim member As StatBlock = Me.stats.Item("ID" & charaID)
            Dim race As StatBlock3 = GameData.Index.GetJob(member.RaceId)
            rtn = race.ImageKey
        End If
        Return rtn
    End Function

    ''' <summary>キャラクターの種族名を返す</summary>
    ''' <param name="charaId">100:船長 / その他:キャラクターID</param>
    Public Function GetRaceName(ByVal charaId As Integer, Optional ByVal shortName As Boolean = False) As String
        Dim rtn As String = ""
        If charaId = 100 Then
            ' shortName changes only the captain's text. Crew members always get the full race
            ' name from their job record.
            If shortName = False Then
                Dim captainRace As StatBlock3 = GameData.Index.GetJob(Me.captain.RaceId)
                rtn = captainRace.Name
            Else
                rtn = "プレイヤー"
            End If
            Return rtn
        End If
        Dim member As StatBlock = Me.stats.Item("ID" & charaId)
        Dim race As StatBlock3 = GameData.Index.GetJob(member.RaceId)
        rtn = race.Name
        Return rtn
    End Function

    ''' <summary>キャラクターIDの名前を返す</summary>
    Public Function GetCrewName(ByVal crewId As Integer) As String
        Dim rtn As String = ""
        ' The captain's name comes from GameData.Text.PlayerName. Every other ID is looked up in
        ' the profile index, whether or not it has an entry in this roster.
        If crewId = 100 Then
            rtn = GameData.Text.PlayerName
        Else
            Dim profile As IslandRecord = GameData.Index.GetCrewProfile(crewId)
            rtn = profile.Name
        End If
        Return rtn
    End Function

    ''' <summary>スキルを習得済みか調べる</summary>
    ''' <returns>習得済みならTrue</returns>
    Public Function HasLearnedSkill(ByVal crewId As Integer, ByVal skillId As Integer) As Boolean
        Dim rtn As Boolean = False
        ' Both captain slots are compared with skillId. An empty slot holds 0, so asking about
        ' skill 0 for the captain returns True whenever a slot is still empty.
        If crewId = 100 Then
            Dim i As Integer = 0
            Do
                If Me.captainSkills(i).GetValue() = skillId Then
                    rtn = True
                    Exit Do
                End If
                i += 1
            Loop While i <= 1
        Else
            Dim skillEntry As LearnedSkill
            For Each skillEntry In Me.skills
                ' For crew, the first record matching both owner and skill decides the answer. A
                ' matching record that is not yet learned returns False at once, even if a later
                ' duplicate record is learned.
                If skillEntry.OwnerId = crewId AndAlso skillEntry.SkillId = skillId Then
                    If skillEntry.Learned = True Then
                        rtn = True
                    End If
                    Exit For
                End If
            Next
        End If
        Return rtn
    End Function

    ''' <summary>指定番目の習得済みスキルIDを返す</summary>
    ''' <param name="ID">100:船長 / その他:キャラクターID</param>
    ''' <param name="index">何番目を探すのか</param>
    Public Function GetLearnedSkillIdAt(ByVal ID As Integer, ByVal index As Integer) As Integer
        Dim rtn As Integer = 0
        ' index is 1-based: 1 reads slot 0 and 2 reads slot 1. Any other index throws
        ' IndexOutOfRangeException for the captain.
        If ID = 100 Then
            rtn = CInt(Me.captainSkills(index - 1).GetValue())
        Else
            ' For crew, i counts only that member's records, in collection order. Example: member
            ' 5's records are skill 10 (unlearned) then skill 11 (learned). Index 2 returns 11,
            ' index 1 returns 0 because that record is unlearned, and index 3 returns 0 because
            ' the loop runs out.
            Dim i As Integer = 1
            Dim skillEntry As LearnedSkill
            For Each skillEntry In Me.skills
                Dim f As LearnedSkill = skillEntry 'スキル情報
                If f.OwnerId = ID Then
                    If i = index Then
                        If f.Learned = True Then
                            rtn = f.SkillId
                        End If
                        Exit For
                    Else
                        i += 1
                    End If
                End If
            Next
        End If
        Return rtn
    End Function

    ''' <summary>スキル名を取得する</summary>
    ''' <param name="crewId">100:船長 / その他:キャラクターID</param>
    Public Sub GetSkillNames(ByVal crewId As Integer, ByRef firstName As String, ByRef secondName As String)
        firstName = ""
        secondName = ""
        Dim i As Integer
        '-船長
        If crewId = 100 Then
            ' Captain slots fill firstName first, then secondName. An empty slot (0) gives the
            ' not-learned text instead of a lookup. With slot 0 empty and slot 1 set, firstName
            ' gets that text and secondName gets the skill name.
            For i = 0 To 1
                If Me.captainSkills(i).GetValue() > 0 Then
                    Dim skillRecord As Section12Record
                    skillRecord = GameData.Index.GetSkill(CInt(Me.captainSkills(i).GetValue()))
                    If firstName = "" Then
                        firstName = skillRecord.Name
                    Else
                        secondName = skillRecord.Name
                    End If
                ElseIf firstName = "" Then
                    firstName = "未修得"
                Else
                    secondName = "未修得"
                End If
            Next
            Return
        End If
        Dim entry As LearnedSkill
        Dim skill As Section12Record
        ' For crew, the first matching record fills firstName. Any later record overwrites
        ' secondName, so with more than two records the last one wins. Each name gets a learned or
        ' not-learned suffix, and a member with no records leaves both names empty.
        For Each entry In Me.skills
            If entry.OwnerId = crewId Then
                skill = GameData.Index.GetSkill(entry.SkillId)
                If firstName = "" Then
                    firstName = skill.Name
                    If entry.Learned = True Then
                        firstName &= "(済)"
                    Else
                        firstName &= "(未)"
                    End If
                Else
                    secondName = skill.Name
                    If entry.Learned = True Then
                        secondName &= "(済)"
                    Else
                        secondName &= "(未)"
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>スキル・特技の消費ポイントを取得する</summary>
    Public Function GetLearnCost(ByVal optionId As Integer) As Integer
        ' Option IDs follow the encoding in BuildSkillRows cell 4. 10000 is the extra row costing
        ' 1, values above 1000 are perks offset by 1000, and everything else is a skill ID.
        ' Example: 1003 gives perk 3, MagicBoost, costing 6. 1000 itself is looked up as a skill.
        Dim rtn As Integer
        If optionId = 10000 Then
            rtn = 1
        Else
            If optionId > 1000 Then
                rtn = Me.GetPerkCost(optionId - 1000)
            Else
                Dim skill As Section12Record
                skill = GameData.Index.GetSkill(optionId)
                rtn = skill.Cost
            End If
        End If
        Return rtn
    End Function

    ''' <summary>戦闘回数を加算する</summary>
    ''' <param name="crewId">100:船長 / その他:キャラクターID</param>
    Public Sub IncreaseMaxSp(ByVal crewId As Integer)
        ' The captain's MaxSp is raised directly. For crew, the first stats record with that
        ' CrewId is raised, and an unknown ID changes nothing.
        If crewId = 100 Then
            With Me.captain
                .MaxSp += 1
            End With
        Else
            Dim member As StatBlock
            For Each member In Me.stats
                With member
                    If .CrewId = crewId Then
                        .MaxSp += 1
                        Exit Sub
                    End If
                End With
            Next
        End If
    End Sub

    ''' <summary>特技を覚える（ポイントは呼び出し側で支払い済み）</summary>
    ''' <param name="ID">キャラクターID</param>
    ''' <param name="perk">特技</param>
    Public Sub LearnPerk(ByVal ID As Integer, ByVal perk As CombatPerk)
        ' A perk already held is ignored. Through this method each owner and perk pair is stored
        ' at most once, while ParseRoster adds whatever records the text holds.
        If Me.HasPerk(ID, perk) Then Exit Sub
        Dim perkEntry As New PerkEntry("ID" & ID)
        perkEntry.OwnerId = ID
        perkEntry.Perk = perk
        Me.perks.Add(perkEntry)
    End Sub

    ''' <summary>特技を持っているか知る</summary>
    ''' <param name="crewId">キャラクターID</param>
    Public Function HasPerk(ByVal crewId As Integer, ByVal perk As CombatPerk) As Boolean
        ' This is a linear scan over every perk record. It returns False for an empty list or for
        ' an ID with no perks, including the captain's 100 unless a perk was stored for it.
        Dim rtn As Boolean = False
        Dim perkEntry As PerkEntry
        For Each perkEntry In Me.perks
            With perkEntry
                If .OwnerId = crewId AndAlso .Perk = perk Then
                    rtn = True
                    Exit For
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>特技の消費ポイントを返す</summary>
    ''' <param name="perk"></param>
    Public Function GetPerkCost(ByVal perk As CombatPerk) As Integer
        ' These costs are what BuildSkillRows compares with GameData.Player.GetSecretBooks() and
        ' what GetLearnCost returns for option IDs above 1000. Values outside the eight perks cost
        ' 0.
        Dim rtn As Integer = 0
        Select Case perk
            Case CombatPerk.Focus
                rtn = 4
            Case CombatPerk.Mimic
                rtn = 3
            Case CombatPerk.MagicBoost
                rtn = 6
            Case CombatPerk.Silentcast
                rtn = 6
            Case CombatPerk.Observe
                rtn = 3
            Case CombatPerk.QuickDance
                rtn = 4
            Case CombatPerk.Regen
                rtn = 5
            Case CombatPerk.Dodge
                rtn = 2
            Case Else
                rtn = 0
        End Select
        Return rtn
    End Function

    ''' <summary>特技の説明を取得する</summary>
    ''' <param name="perk"></param>
    Public Function GetPerkDescription(ByVal perk As CombatPerk) As String
        ' Any value outside the eight perks gives an empty description.
        Dim rtn As String = ""
        Select Case perk
            Case CombatPerk.Focus
                rtn = "攻撃が必ずあたる"
            Case CombatPerk.Mimic
                rtn = "戦闘での経験値アップ"
            Case CombatPerk.MagicBoost
                rtn = "魔法威力アップ"
            Case CombatPerk.Silentcast
                rtn = "準備なしで魔法発動"
            Case CombatPerk.Observe
                rtn = "会心発生確率アップ"
            Case CombatPerk.QuickDance
                rtn = "準備なしで舞、ダンス発動"
            Case CombatPerk.Regen
                rtn = "毎ターン体力５％回復"
            Case CombatPerk.Dodge
                rtn = "回避アップ"
            Case Else
                rtn = ""
        End Select
        Return rtn
    End Function

    ''' <summary>特技名を取得する</summary>
    ''' <param name="perk"></param>
    Public Function GetPerkName(ByVal perk As CombatPerk) As String
        Dim rtn As String = ""
        Select Case perk
            Case CombatPerk.Focus
                rtn = "精神統一"
            Case CombatPerk.Mimic
                rtn = "見よう見真似"
            Case CombatPerk.MagicBoost
                rtn = "魔法ブースト"
            Case CombatPerk.Silentcast
                rtn = "無詠唱"
            Case CombatPerk.Observe
                rtn = "観察眼"
            Case CombatPerk.QuickDance
                rtn = "高速ダンス"
            Case CombatPerk.Regen
                rtn = "リジェネ"
            Case CombatPerk.Dodge
                rtn = "見切る"
            Case Else
                rtn = ""
        End Select
        Return rtn
    End Function

    ''' <summary>効果の種類を文字にする</summary>
    ''' <param name="effectKind"></param>
    Public Function GetEffectName(ByVal effectKind As Integer) As String
        ' Kinds 1 to 16 have text. Kind 17 and any other value give an empty string.
        Dim rtn As String = ""
        Select Case effectKind
            Case 1
                rtn = "攻撃"
            Case 2
                rtn = "防御"
            Case 3
                rtn = "速度"
            Case 4
                rtn = "命中"
            Case 5
                rtn = "回避"
            Case 6
                rtn = "魔防"
            Case 7
                rtn = "クリティカル"
            Case 8
                rtn = "ダメージ"
            Case 9
                rtn = "通常攻撃無効"
            Case 10
                rtn = "体力20％消費しSP1回復"
            Case 11
                rtn = "獣･獣人特効"
            Case 12
                rtn = "悪魔、亡霊、ゾンビ、骸骨に特効"
            Case 13
                rtn = "両棲、蛇特効"
            Case 14
                rtn = "植物、無機特効"
            Case 15
                rtn = "悪魔、亡霊、ゾンビ、骸骨に特効"
            Case 16
                rtn = "一撃必殺"
            Case 17
                rtn = ""
        End Select
        Return rtn
    End Function

    ''' <summary>魔法, スキルの内容を文字化する</summary>
    ''' <param name="skill">技能</param>
    Private Function DescribeSkill(ByVal skill As Section12Record) As String
        ' The text is built in three parts: a type phrase from Category, an SP phrase when SpCost
        ' is above 0, and a target phrase from TargetSide and TargetRange. Example: Category 1,
        ' SpCost 3, TargetSide 2 and TargetRange 1 give "火属性魔法。消費SP3。対象:敵全体".
        Dim rtn As String = ""
        Dim skn As Collection = GameData.Index.GetSkillEffects()
        Dim sk2 As Section12Record = skill

        '-タイプ
        Select Case sk2.Category
            ' Category 0 splits on Group and Ranged. Group 9 uses the skill name plus "する" and
            ' later gets no target phrase. A Category outside 0 to 6 gives no type phrase at all.
            Case 0
                If sk2.Group = 9 Then
                    rtn = sk2.Name & "する"
                ElseIf sk2.Ranged = 0 Then
                    rtn = "近距離攻撃技。"
                Else
                    rtn = "遠距離攻撃技。"
                End If
            Case 1
                rtn = "火属性魔法。"
            Case 2
                rtn = "水属性魔法。"
            Case 3
                rtn = "風属性魔法。"
            Case 4
                rtn = "土属性魔法。"
            Case 5
                rtn = "回復。"
            Case 6
                rtn = "補助技。"
        End Select

        '-消費sp
        If sk2.SpCost > 0 Then
            ' The SP phrase follows the type phrase directly with no separator.
            rtn &= "消費SP" & sk2.SpCost & "。"
        End If

        '-効果範囲

        If sk2.Group = 9 Then

        ElseIf sk2.TargetSide = 0 Then
            ' TargetSide 0 is self, 1 is allies, and any other value is enemies.
            rtn += "対象:自分"
        ElseIf sk2.TargetSide = 1 Then
            ' For allies only ranges 0 and 1 add text. Any other range leaves the target phrase
            ' empty.
            If sk2.TargetRange = 0 Then
                rtn += "対象:味方単体"
            ElseIf sk2.TargetRange = 1 Then
                rtn += "対象:味方全体"
            End If
        Else
            ' For enemies, range 0 is one enemy, 1 is all, 2 is the front row, and any other value
            ' is both rows. Ranged gives the same text in every branch.
            If sk2.TargetRange = 0 Then
                If sk2.Ranged = 0 Then
                    rtn += "対象:敵単体"
                Else
                    rtn += "対象:敵単体"
                End If
            ElseIf sk2.TargetRange = 1 Then
                If sk2.Ranged = 0 Then
                    rtn += "対象:敵全体"
                Else
                    rtn += "対象:敵全体"
                End If
            ElseIf sk2.TargetRange = 2 Then
                rtn += "対象:敵前列"
            Else
                If sk2.Ranged = 0 Then
                    rtn += "対象:敵前後列"
                Else
                    rtn += "対象:敵前後列"
                End If
            End If
        End If

        sk2 = Nothing

        Return rtn
    End Function

    ''' <summary>指定したスキルIDの効果を返す</summary>
    ''' <param name="skillId"></param>
    Public Function GetSkillEffects(ByVal skillId As Integer) As Collection
        ' The result is a new Collection holding every effect whose SkillId matches, in the order
        ' of the shared effect collection. A skill with no effects gives an empty collection,
        ' which BuildSkillDescriptions checks with Count.
        Dim rtn As New Collection
        Dim effects As Collection
        effects = GameData.Index.GetSkillEffects()
        Dim effect As StatsRecord
        For Each effect In effects
            With effect
                If .SkillId = skillId Then
                    ' Adding to rtn does not change the index's collection, so callers can remove
                    ' from or add to the result without affecting GameData.Index.
                    rtn.Add(effect,,,)
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>習得できるスキル・特技の一覧を返す</summary>
    ''' <param name="crewId">100:船長 / その他:キャラクターID</param>
    ''' <returns>スキル・特技の情報</returns>
    Public Function BuildSkillRows(ByVal crewId As Integer) As ArrayList
        Dim rtn As New ArrayList
        Dim listRow As Row
        Dim allSkills As Collection
        Dim record As Section12Record
        Dim f As Boolean
        Dim l As Integer
        Dim candidate As Section12Record
        Dim i As Integer
        Dim perk As CombatPerk
        Dim j As Integer
        Dim entry As LearnedSkill
        Dim slw3 As LearnedSkill
        Dim unlearnedSkill As Section12Record
        Dim skillEntry As LearnedSkill
        Dim slw6 As LearnedSkill
        '-船長
        If crewId = 100 Then
            ' The captain is offered skills only while at least one slot is empty. Once both slots
            ' are set, the list holds only perk rows and the final row.
            If Me.captainSkills(0).GetValue() = 0 OrElse Me.captainSkills(1).GetValue() = 0 Then
                allSkills = GameData.Index.GetSkills()
                For Each record In allSkills
                    candidate = record
                    ' Captain candidates are the skills whose Group equals the captain's RaceId. A
                    ' skill already in either slot is excluded by the loop below.
                    If candidate.Group = Me.captain.RaceId Then
                        f = False
                        For l = 0 To 1
                            If Me.captainSkills(l).GetValue() = candidate.Id Then
                                f = True
                                Exit For
                            End If
                        Next
                        ' For RaceId 22 the candidates are narrowed further. With slot 0 empty,
                        ' skills of Level 30 are hidden. With slot 0 set, only skills sharing that
                        ' first skill's Category remain.
                        If Me.captain.RaceId = 22 And Not f Then
                            If Me.captainSkills(0).GetValue() = 0 Then
                                If candidate.Level = 30 Then
                                    f = True
                                End If
                            Else
                                Dim firstSkill As Section12Record = GameData.Index.GetSkill(CInt(Me.captainSkills(0).GetValue()))
                                If candidate.Category <> firstSkill.Category Then
                                    f = True
                                End If
                            End If
                        End If
                        '-
                        If Not f Then
                            ' Cells are 0 (always 0), 1 name, 2 cost, 3 description and 4 option
                            ' ID. Cell 2 turns ff0000 when the player's secret books are fewer
                            ' than the cost. GetLearnCost decodes cell 4.
                            listRow = New Row(4)
                            listRow.SetCell(0, 0)
                            listRow.SetCell(1, candidate.Name)
                            listRow.SetCell(2, candidate.Cost)
                            If GameData.Player.GetSecretBooks() < candidate.Cost Then
                                listRow.SetColor(2, "ff0000")
                            End If
                            listRow.SetCell(3, Me.DescribeSkill(record))
                            listRow.SetCell(4, candidate.Id)
                            rtn.Add(listRow)
                        End If
                    End If
                Next
            End If
        Else
            ' Crew are offered only their own records that are not yet learned. A member is never
            ' offered a skill outside the records BuildRoster or ParseRoster gave them.
            For Each entry In Me.skills
                skillEntry = entry
                If skillEntry.OwnerId = crewId AndAlso skillEntry.Learned = False Then
                    unlearnedSkill = GameData.Index.GetSkill(skillEntry.SkillId)
                    listRow = New Row(4)
                    listRow.SetCell(0, 0)
                    listRow.SetCell(1, unlearnedSkill.Name)
                    listRow.SetCell(2, unlearnedSkill.Cost)
                    ' This uses the same comparison as the captain branch, written the other way
                    ' round: red when the cost exceeds the secret books.
                    If unlearnedSkill.Cost > GameData.Player.GetSecretBooks() Then
                        listRow.SetColor(2, "ff0000")
                    End If
                    listRow.SetCell(3, Me.DescribeSkill(unlearnedSkill))
                    listRow.SetCell(4, unlearnedSkill.Id)
                    rtn.Add(listRow)
                End If
            Next
        End If
        '-特技
        For i = CombatPerk.Focus To CombatPerk.Observe
            ' The loop covers perk values 1 to 8, Focus to Observe, and skips perks already held.
            ' Cell 4 becomes 1000 plus the perk value, so Regen is 1005 and GetLearnCost maps it
            ' back to Regen.
            perk = i
            If Not Me.HasPerk(crewId, perk) Then
                f = False
                perk = i
                Select Case perk
                    ' Silentcast and MagicBoost need a learned skill with ChargeTurns above 0. For
                    ' crew, skills of Group 24 or 25 do not count; for the captain, a skill in
                    ' either slot counts whatever its group.
                    Case CombatPerk.Silentcast, CombatPerk.MagicBoost
                        If crewId = 100 Then
                            For j = 0 To 1
                                If Me.captainSkills(j).GetValue() > 0 Then
                                    Dim knownSkill As Section12Record = GameData.Index.GetSkill(CInt(Me.captainSkills(j).GetValue()))
                                    If knownSkill.ChargeTurns > 0 Then
                                        f = True
                                    End If
                                End If
                            Next
                        Else
                            For Each entry In Me.skills
                                skillEntry = entry
                                If skillEntry.OwnerId = crewId AndAlso skillEntry.Learned = True Then
                                    Dim knownSkill As Section12Record = GameData.Index.GetSkill(skillEntry.SkillId)
                                    If knownSkill.ChargeTurns > 0 AndAlso knownSkill.Group <> 24 AndAlso knownSkill.Group <> 25 Then
                                        f = True
                                    End If
                                End If
                            Next
                        End If
                    ' QuickDance needs a learned skill with ChargeTurns above 0 in Group 24 or 25.
                    ' It reads only Me.skills, so the captain's two slots play no part in this
                    ' check.
                    Case CombatPerk.QuickDance
                        For Each slw3 In Me.skills
                            slw6 = slw3
                            If slw6.OwnerId = crewId AndAlso slw6.Learned = True Then
                                Dim knownSkill As Section12Record = GameData.Index.GetSkill(slw6.SkillId)
                                If knownSkill.ChargeTurns > 0 Then
                                    If knownSkill.Group = 24 OrElse knownSkill.Group = 25 Then
                                        f = True
                                    End If
                                End If
                            End If
                        Next
                    ' Every other perk is offered whenever it is not yet held.
                    Case Else
                        f = True
                End Select
                If f Then
                    listRow = New Row(4)
                    listRow.SetCell(0, 0)
                    listRow.SetCell(1, Me.GetPerkName(perk))
                    listRow.SetCell(2, Me.GetPerkCost(perk))
                    If GameData.Player.GetSecretBooks() < Me.GetPerkCost(perk) Then
                        listRow.SetColor(2, "ff0000")
                    End If
                    listRow.SetCell(3, Me.GetPerkDescription(perk))
                    listRow.SetCell(4, 1000 + i)
                    rtn.Add(listRow)
                End If
            End If
        Next
        ' One extra row always ends the list: option ID 10000, cost 1, empty name and description.
        listRow = New Row(4)
        With listRow
            .SetCell(0, 0)
            .SetCell(1, "")
            .SetCell(2, 1)
            ' The row turns red only at zero secret books, which is the same test as fewer books
            ' than its cost of 1.
            If GameData.Player.GetSecretBooks() = 0 Then
                .SetColor(2, "ff0000")
            End If
            .SetCell(3, "")
            .SetCell(4, 10000)
        End With
        rtn.Add(listRow)
        Return rtn
    End Function

    ''' <summary>役職の適性と効果の内容を返す</summary>
    ''' <param name="role">役職</param>
    ''' <returns>指定した役職の内容</returns>
    Public Function GetAptitudeDescription(ByVal role As ShipRole) As String
        ' Each text names the two stats that CalculateRoleBonus adds for that role, so the two
        ' methods describe the same pairs. Role 0 and any other value give "なし".
        Dim rtn As String = ""
        Select Case role
            Case ShipRole.Deputy '副官[精神+魅力]
                rtn = "適性(精神+魅力)　船員の不満を抑える"
            Case ShipRole.Gunner '砲撃手[筋力+精神]
                rtn = "適性(筋力+精神)　海戦で砲撃の威力に影響"
            Case ShipRole.Cook '料理長[体力+魅力]
                rtn = "適性(体力+魅力)　食料の消費を抑える"
            Case ShipRole.Swordsman '切込隊長[筋力+敏捷]
                rtn = "適性(筋力+敏捷)　海戦で白兵の威力に影響"
            Case ShipRole.Strategist '参謀[知力+魅力]
                rtn = "適性(知力+魅力)　海戦で計略の成功率に影響"
            Case ShipRole.Doctor    '船医[知力+精神]
                rtn = "適性(知力+精神)　航海、海戦で怪我人が回復する"
            Case ShipRole.Helmsman    '操舵手[体力+敏捷]
                rtn = "適性(体力+敏捷)　航行速度に影響、海戦で旋回に影響"
            Case ShipRole.Shipwright    '船大工[筋力+知力]
                rtn = "適性(筋力+知力)　航海、海戦で船の耐久を回復する"
            Case ShipRole.Surveyor    '測量士[敏捷+知力]
                rtn = "適性(敏捷+知力)　航行速度に影響"
            Case ShipRole.Lookout  '見張り[体力+精神]
                rtn = "適性(体力+精神)　大波や怪物との遭遇率に影響"
            Case Else
                rtn = "なし"
        End Select
        Return rtn
    End Function

    ''' <summary>役職名を返す</summary>
    ''' <param name="role">役職</param>
    ''' <returns>役職名</returns>
    Public Function GetRoleName(ByVal role As ShipRole) As String
        ' Role 0, which crew entries use for no role, maps to "なし" like any unknown value.
        Dim rtn As String = ""
        Select Case role
            Case ShipRole.Deputy
                rtn = "副官"
            Case ShipRole.Gunner
                rtn = "砲撃手"
            Case ShipRole.Cook
                rtn = "料理長"
            Case ShipRole.Swordsman
                rtn = "切込隊長"
            Case ShipRole.Strategist
                rtn = "参謀"
            Case ShipRole.Doctor
                rtn = "船医"
            Case ShipRole.Helmsman
                rtn = "操舵手"
            Case ShipRole.Shipwright
                rtn = "船大工"
            Case ShipRole.Surveyor
                rtn = "測量士"
            Case ShipRole.Lookout
                rtn = "見張り"
            Case Else
                rtn = "なし"
        End Select
        Return rtn
    End Function

    ''' <summary>役職に就いている船員の名前を返す</summary>
    ''' <param name="role">役職</param>
    ''' <returns>船員の名前</returns>
    Public Function GetRoleHolderName(ByVal role As ShipRole) As String
        ' The first crew entry holding the role wins. Passing 0 returns the name of the first
        ' member without a role, since 0 is the no-role value.
        Dim rtn As String = "なし"
        Dim entry As CrewEntry
        For Each entry In Me.crew
            Dim profile As IslandRecord
            If entry.Role = role Then
                profile = GameData.Index.GetCrewProfile(entry.CrewId)
                rtn = profile.Name
                Exit For
            End If
        Next
        Return rtn
    End Function

    ''' <summary>役職の効果値を算出する</summary>
    ''' <param name="ID">キャラクターID</param>
    ''' <param name="role">役職</param>
    Public Function CalculateRoleBonus(ByVal ID As Integer, ByVal role As ShipRole) As Integer
        Dim rtn As Integer = 0
        Dim member As StatBlock
        Dim traitMultiplier As Double
        Dim firstStat As StatBlock.SlotKey
        Dim secondStat As StatBlock.SlotKey
        ' Each role maps to the stat pair named in GetAptitudeDescription. For a value outside the
        ' ten roles, both keys keep their default value 0.
        Select Case role
            Case ShipRole.Deputy
                firstStat = StatBlock.SlotKey.Spirit
                secondStat = StatBlock.SlotKey.Charm
            Case ShipRole.Gunner
                firstStat = StatBlock.SlotKey.Strength
                secondStat = StatBlock.SlotKey.Spirit
            Case ShipRole.Cook
                firstStat = StatBlock.SlotKey.Vitality
                secondStat = StatBlock.SlotKey.Charm
            Case ShipRole.Swordsman
                firstStat = StatBlock.SlotKey.Strength
                secondStat = StatBlock.SlotKey.Agility
            Case ShipRole.Strategist
                firstStat = StatBlock.SlotKey.Intelligence
                secondStat = StatBlock.SlotKey.Charm
            Case ShipRole.Doctor
                firstStat = StatBlock.SlotKey.Intelligence
                secondStat = StatBlock.SlotKey.Spirit
            Case ShipRole.Helmsman
                firstStat = StatBlock.SlotKey.Vitality
                secondStat = StatBlock.SlotKey.Agility
            Case ShipRole.Shipwright
                firstStat = StatBlock.SlotKey.Strength
                secondStat = StatBlock.SlotKey.Intelligence
            Case ShipRole.Surveyor
                firstStat = StatBlock.SlotKey.Agility
                secondStat = StatBlock.SlotKey.Intelligence
            Case ShipRole.Lookout
                firstStat = StatBlock.SlotKey.Vitality
                secondStat = StatBlock.SlotKey.Spirit
        End Select
        ' statValues(0) carries the running total through every step below; statValues(1) holds
        ' only the second stat.
        Dim statValues(1) As Integer
        traitMultiplier = 1.5
        ' Only crew IDs work here. The captain (100) has no record in stats, so this lookup throws
        ' for 100 and for any unknown ID.
        member = Me.stats.Item("ID" & ID)
        With member
            statValues(0) = .GetSlotValue(firstStat)
            statValues(1) = .GetSlotValue(secondStat)
            ' When the first stat is Vitality it is divided by 4 first, offsetting the × 4 that
            ' BuildRoster and RollStatsForLevel apply when storing it. Vitality is never the
            ' second stat of any role.
            If firstStat = StatBlock.SlotKey.Vitality Then
                statValues(0) = statValues(0) \ 4
            End If
            statValues(0) += statValues(1)
            ' A matching role trait multiplies the sum by 1.5, and the result goes back into an
            ' Integer with banker's rounding. Example for Cook: Vitality 80 becomes 20, plus Charm
            ' 15 gives 35. With Domestic, 52.5 is stored as 52, and the final division gives 26.
            If role = ShipRole.Cook AndAlso .RoleTrait = Trait.Domestic Then
                statValues(0) = statValues(0) * traitMultiplier
            End If
            If role = ShipRole.Deputy AndAlso .RoleTrait = Trait.Talkative Then
                statValues(0) = statValues(0) * traitMultiplier
            End If
            If role = ShipRole.Surveyor AndAlso .RoleTrait = Trait.Meticulous Then
                statValues(0) = statValues(0) * traitMultiplier
            End If
            If role = ShipRole.Strategist AndAlso .RoleTrait = Trait.MindsEye Then
                statValues(0) = statValues(0) * traitMultiplier
            End If
            If role = ShipRole.Swordsman AndAlso .RoleTrait = Trait.BattleMad Then
                statValues(0) = statValues(0) * traitMultiplier
            End If
            If role = ShipRole.Helmsman AndAlso .RoleTrait = Trait.Dexterous Then
                statValues(0) = statValues(0) * traitMultiplier
            End If
            If role = ShipRole.Gunner AndAlso .RoleTrait = Trait.SpatialSense Then
                statValues(0) = statValues(0) * traitMultiplier
            End If
            If role = ShipRole.Lookout AndAlso .RoleTrait = Trait.Concentration Then
                statValues(0) = statValues(0) * traitMultiplier
            End If
            If role = ShipRole.Doctor AndAlso .RoleTrait = Trait.Erudite Then
                statValues(0) = statValues(0) * traitMultiplier
            End If
            If role = ShipRole.Shipwright AndAlso .RoleTrait = Trait.Expert Then
                statValues(0) = statValues(0) * traitMultiplier
            End If
        End With
        ' Integer division halves the total, and the result is capped at 999.
        rtn = statValues(0) \ 2
        If rtn > 999 Then
            rtn = 999
        End If
        Return rtn
    End Function

    ''' <summary>役職の効果値を取得。担当者がいなければ5を返す</summary>
    ''' <param name="role">役職</param>
    ''' <returns>効果値</returns>
    Public Function GetRoleBonus(ByVal role As ShipRole) As Integer
        ' With no holder the bonus is 5. Otherwise the first crew entry holding the role is scored
        ' by CalculateRoleBonus, whether or not that member is joined. Passing 0 scores the first
        ' member without a role.
        Dim rtn As Integer = 5
        Dim entry As CrewEntry
        Dim holderRole As ShipRole
        For Each entry In Me.crew
            Dim f As CrewEntry = entry  '加入状況
            holderRole = f.Role
            If holderRole = role Then
                ' Exit For below keeps only the first holder, consistent with AssignRole giving
                ' each role to one member.
                rtn = Me.CalculateRoleBonus(f.CrewId, role)
                Exit For
            End If
        Next
        Return rtn
    End Function

    ''' <summary>同行中の船員の役職適性を取得</summary>
    ''' <returns>船員の情報</returns>
    Public Function BuildRoleRows(ByVal role As ShipRole) As ArrayList
        Dim rtn As New ArrayList
        Dim listRow As Row
        '
        Dim entry As CrewEntry
        Dim member As StatBlock
        Dim profile As IslandRecord
        Dim comparer As RowComparer
        Dim keys As SortKeys
        '
        For Each entry In Me.crew '加入状況
            ' Only joined members are listed. Cell 2 is the role they hold now, cell 3 their score
            ' for the requested role, and cell 5 their CrewId.
            If entry.Joined = True Then
                profile = GameData.Index.GetCrewProfile(entry.CrewId)
                member = Me.stats.Item("ID" & entry.CrewId)
                listRow = New Row(5)
                With listRow
                    .SetCell(0, 0)
                    .SetCell(1, profile.Name)
                    .SetCell(2, Me.GetRoleName(entry.Role))
                    ' Scores go through CalculateRoleBonus, so each joined member needs a stats
                    ' record.
                    .SetCell(3, Me.CalculateRoleBonus(entry.CrewId, role))
                    .SetCell(4, Me.GetTraitName(member.RoleTrait))
                    .SetCell(5, entry.CrewId)
                End With
                rtn.Add(listRow)
            End If
        Next
        ' With two or more rows, the list is sorted by a RowComparer built on cell 3, the score.
        If rtn.Count > 1 Then
            keys = New SortKeys()
            keys.AddKey(3)
            keys.AddKey(3)
            comparer = New RowComparer(keys)
            rtn.Sort(comparer)
        End If
        Return rtn
    End Function

    ''' <summary>指定した能力の数値</summary>
    ''' <param name="charaID">100:船長/その他:キャラクターID</param>
    ''' <param name="stat">指定したい能力</param>
    Public Function GetStatValue(ByVal charaID As Integer, ByVal stat As StatBlock.SlotKey) As Integer
        Dim rtn As Integer = 0
        ' The captain is read directly. Crew are found by linear scan rather than by key, so an
        ' unknown ID returns 0 instead of throwing.
        If charaID = 100 Then
            rtn = Me.captain.GetSlotValue(stat)
            Return rtn
        End If
        Dim member As StatBlock
        For Each member In Me.stats
            If member.CrewId = charaID Then
                rtn = member.GetSlotValue(stat)
                Exit For
            End If
        Next
        Return rtn
    End Function

    ''' <summary>種族の値を返す</summary>
    ''' <param name="charaID">100:船長/その他:キャラクターID</param>
    ''' <param name="slot">取得したい項目</param>
    Public Function GetEquipableCategory(ByVal charaID As Integer, ByVal slot As ResourceKind) As Integer
        Dim rtn As Integer = 0
        Dim race As StatBlock3
        ' Unlike GetStatValue, the crew branch looks up by key, so an unknown ID throws here. A
        ' ResourceKind outside the four members returns 0.
        If charaID = 100 Then '船長
            race = GameData.Index.GetJob(captain.RaceId)
        Else
            Dim member As StatBlock = stats.Item("ID" & charaID)
            race = GameData.Index.GetJob(member.RaceId)
        End If
        Select Case slot
            Case ResourceKind.Armor
                rtn = race.ArmorCategory
            Case ResourceKind.Helmet
                rtn = race.HelmetCategory
            Case ResourceKind.Shield
                rtn = race.ShieldCategory
            Case ResourceKind.Weapon
                rtn = race.WeaponCategory
        End Select
        Return rtn
    End Function

    ''' <summary>性別を返す</summary>
    ''' <param name="gender">1:男 2:女</param>
    Public Function GetGenderName(ByVal gender As Integer) As String
        ' Any value other than 2, including 0, reads as male.
        Dim rtn As String = "男"
        If gender = 2 Then
            rtn = "女"
        End If
        Return rtn
    End Function

    ''' <summary>役職を任命する(同じ役職の前任者は解任)</summary>
    ''' <param name="charaID">キャラクターID</param>
    ''' <param name="role">役職</param>
    Public Sub AssignRole(ByVal charaID As Integer, ByVal role As ShipRole)
        ' The current holder of the role, if any, is cleared first. Then the role is written onto
        ' charaID's entry, replacing that member's old role and leaving it vacant. If charaID
        ' already held this role, it is cleared and set again.
        Dim entry As CrewEntry
        For Each entry In Me.crew
            Dim f As CrewEntry = entry       '加入状況
            If f.Role = role Then
                f.Role = 0
                Exit For
            End If
        Next
        For Each entry In Me.crew
            Dim f As CrewEntry = entry       '加入状況
            ' An unknown charaID matches nothing here, so the role ends up vacant after the first
            ' loop.
            If f.CrewId = charaID Then
                f.Role = role
                Exit For
            End If
        Next
    End Sub

    ''' <summary>役職を空席にする</summary>
    ''' <param name="role"></param>
    Public Sub ClearRole(ByVal role As ShipRole)
        ' Only the first holder is cleared, which is enough while AssignRole keeps one holder per
        ' role.
        Dim entry As CrewEntry
        For Each entry In Me.crew
            Dim f As CrewEntry = entry       '加入状況
            If f.Role = role Then
                f.Role = 0
                Exit For
            End If
        Next
    End Sub

    ''' <summary>船員の役職を解除する</summary>
    Public Sub ClearCrewRole(ByVal charaID As Integer)
        ' The member's role becomes 0. An unknown ID changes nothing.
        Dim entry As CrewEntry
        For Each entry In Me.crew
            With entry
                If .CrewId = charaID Then
                    .Role = 0
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>船員を仲間にできる状態にする</summary>
    Public Sub MarkRecruitable(ByVal charaID As Integer)
        ' Nothing in this class sets Recruitable back to False. Only a new ParseRoster or
        ' BuildRoster resets it.
        Dim entry As CrewEntry
        For Each entry In Me.crew
            With entry
                If .CrewId = charaID Then
                    .Recruitable = True
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>船員を同行させる</summary>
    Public Sub MarkAsJoined(ByVal charaID As Integer)
        ' Only the crew entry changes. The member keeps any role, and unlike EndCrewMission
        ' neither this method nor MarkAsLeft calls GameData.Player.
        Dim entry As CrewEntry
        '-船員
        For Each entry In Me.crew
            With entry
                If .CrewId = charaID Then
                    .Joined = True
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>船員を離脱させる</summary>
    Public Sub MarkAsLeft(ByVal charaID As Integer)
        ' The role is kept on leaving, so GetRoleBonus and GetRoleHolderName still see it until
        ' ClearCrewRole or ClearRole runs.
        Dim entry As CrewEntry
        For Each entry In Me.crew
            With entry
                If .CrewId = charaID Then
                    .Joined = False
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>船員の所属を取得する</summary>
    ''' <param name="ID">キャラクターID</param>
    ''' <returns>0ならなし</returns>
    Public Function GetHomeIslandId(ByVal ID As Integer) As Integer
        ' Stats are scanned in order. An unknown ID returns 0, the value the summary documents as
        ' none.
        Dim rtn As Integer = 0
        Dim member As StatBlock
        For Each member In Me.stats
            If member.CrewId = ID Then
                rtn = member.HomeIslandId
                Exit For
            End If
        Next
        Return rtn
    End Function

    ''' <summary>船員の加入条件の値を返す</summary>
    ''' <param name="ID">キャラクターID</param>
    Public Function GetRecruitConditionValue(ByVal ID As Integer) As Integer
        ' The member's RecruitConditionId selects a recruit condition record, and its Value is
        ' returned. What Value holds depends on the condition's Kind, as GetRecruitDialog shows:
        ' an item ID, an amount of money, a sea monster ID or a pirate ship ID.
        Dim member As StatBlock
        Dim rtn As Integer = 0
        For Each member In Me.stats
            With member
                If .CrewId = ID Then
                    Dim condition As Section20Record
                    condition = GameData.Index.GetRecruitCondition(.RecruitConditionId)
                    rtn = condition.Value
                    Exit For
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>船員の加入条件の値を返す</summary>
    ''' <param name="IDX">キャラクターID</param>
    Public Function GetShipCapacity(ByVal IDX As Integer) As Integer
        ' Computes the same value as GetRecruitConditionValue: the Value of the member's recruit
        ' condition, or 0 for an unknown ID.
        Dim rtn As Integer = 0
        Dim emp As StatBlock
        For Each emp In Me.stats
            With emp
                If .CrewId = IDX Then
                    Dim lst As Section20Record
                    lst = GameData.Index.GetRecruitCondition(.RecruitConditionId)
                    rtn = lst.Value
                    Exit For
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>加入条件のアイテムがある場所を返す</summary>
    ''' <param name="crewId">キャラクターID</param>
    Public Function GetRecruitItemCaveId(ByVal crewId As Integer) As Integer
        Dim rtn As Integer = 0
        Dim member As StatBlock
        ' The key lookup throws for an unknown ID.
        member = Me.stats.Item("ID" & crewId)
        Dim condition As Section20Record
        condition = GameData.Index.GetRecruitCondition(member.RecruitConditionId)
        ' Only an exploration condition has an item cave. Every other kind returns 0.
        If condition.Kind = GameState.QuestKind.Exploration Then
            rtn = GameData.Master.GetItemCaveId(condition.Value)
        End If
        Return rtn
    End Function

    ''' <summary>指定した場所にある加入条件のアイテムIDを返す</summary>
    ''' <param name="caveId">場所のID</param>
    Public Function FindRecruitItemIdInCave(ByVal caveId As Integer) As Integer
        Dim rtn As Integer = 0
        Dim member As StatBlock
        Dim condition As Section20Record
        Dim item As ShipRecord
        ' Members are checked in stats order. The first exploration condition whose item lies in
        ' caveId wins, whether or not that member has already joined; 0 means no match.
        For Each member In Me.stats
            With member
                condition = GameData.Index.GetRecruitCondition(.RecruitConditionId)
                If condition.Kind = GameState.QuestKind.Exploration Then
                    item = GameData.Index.GetItem(condition.Value)
                    If GameData.Master.GetItemCaveId(item.Id) = caveId Then
                        rtn = item.Id
                        Exit For
                    End If
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>勧誘の条件を調べる</summary>
    ''' <param name="charaID">キャラクターID</param>
    ''' <param name="canAccept">依頼を請けられるか</param>
    ''' <param name="message">表示する文字列</param>
    ''' <param name="questKind">条件の種類</param>
    ''' <param name="value">条件の値</param>
    Public Sub GetRecruitDialog(ByVal charaID As Integer, ByRef canAccept As Boolean, ByRef message As String, ByRef questKind As GameState.QuestKind, ByRef value As Integer)
        ' The ByRef outputs are written only when charaID is found and its RecruitConditionId is
        ' above 0. Otherwise the caller's values are left as they were, so callers should set
        ' their own defaults first.
        Dim member As StatBlock
        Dim condition As Section20Record
        Dim cave As CaveDefinition
        Dim island As ExtendedRecord
        Dim item As ShipRecord
        Dim monster As RecordLine
        Dim fleet As ElevenFieldRecord
        For Each member In Me.stats
            With member
                If .CrewId = charaID Then
                    If .RecruitConditionId > 0 Then
                        condition = GameData.Index.GetRecruitCondition(.RecruitConditionId)
                        questKind = condition.Kind
                        ' canAccept starts True, and each branch turns it off when the player
                        ' cannot act now.
                        canAccept = True
                        Select Case questKind
                            ' Exploration has three states. With no pending quest, the player is
                            ' offered the quest. With a pending quest and the item in hand, the
                            ' player is offered to hand it over. With a pending quest but no item,
                            ' progress is only reported and canAccept is False. value holds the
                            ' item ID in every state.
                            Case GameState.QuestKind.Exploration
                                item = GameData.Index.GetItem(condition.Value)
                                cave = GameData.Index.GetCave(GameData.Master.GetItemCaveId(item.Id))
                                island = GameData.Index.GetIsland(cave.RegionId)
                                value = item.Id
                                ' The pending-quest check runs before the item check, so holding
                                ' the item before taking the quest still shows the quest offer.
                                If GameData.Text.HasPendingEntry(questKind, charaID, item.Id) = False Then
                                    message = island.Name & "の" & cave.Name & "にあるという" & vbCrLf
                                    message = message & item.Name & "をくれるなら仲間になるそうです" & vbCrLf & "依頼を請けますか?"
                                Else
                                    If GameData.Player.HasItemEntry(item.Id) = True Then
                                        message = island.Name & "の" & cave.Name & "にあるという" & vbCrLf
                                        message = message & item.Name & "をくれるなら仲間になるそうです" & vbCrLf & "アイテムを渡しますか？"
                                    Else
                                        canAccept = False
                                        message = island.Name & "の" & cave.Name & "にあるという" & vbCrLf
                                        message = message & item.Name & "を探す依頼を請けています"
                                    End If
                                End If
                            Case GameState.QuestKind.Payment
                                ' Payment compares the condition's Value with GameData.Text.Money,
                                ' and money equal to the price is enough. value carries the
                                ' amount, and both messages show the money held.
                                message = condition.Value & "エニス払うなら仲間になるそうです"
                                value = condition.Value
                                If condition.Value <= GameData.Text.Money Then
                                    message = message & vbCrLf & "支払いますか?(" & GameData.Text.Money & "エニス所持)"
                                Else
                                    canAccept = False
                                    message = message & vbCrLf & "お金が足りません(" & GameData.Text.Money & "エニス所持)"
                                End If
                            ' Monster and pirate hunts check completion first. A completed hunt
                            ' calls MarkRecruitable as a side effect of building the dialog and
                            ' returns canAccept False. Otherwise the pending check decides between
                            ' offering the quest and reporting it.
                            Case GameState.QuestKind.MonsterHunt
                                monster = GameData.Index.GetSeaMonster(condition.Value)
                                value = monster.Id
                                If GameData.Text.HasCompletedEntry(questKind, charaID, monster.Id) = True Then
                                    canAccept = False
                                    message = monster.Name & "を倒したことを報告しました"
                                    Call Me.MarkRecruitable(charaID)
                                Else
                                    If GameData.Text.HasPendingEntry(questKind, charaID, monster.Id) = False Then
                                        message = monster.Name & "を倒したら仲間になるそうです" & vbCrLf & "依頼を請けますか?"
                                    Else
                                        canAccept = False
                                        message = monster.Name & "を倒す依頼を請けています"
                                    End If
                                End If
                            Case GameState.QuestKind.PirateHunt
                                fleet = GameData.Index.GetPirateShip(condition.Value)
                                value = fleet.Id
                                If GameData.Text.HasCompletedEntry(questKind, charaID, fleet.Id) = True Then
                                    canAccept = False
                                    message = fleet.Name & "を倒したことを報告しました"
                                    Call Me.MarkRecruitable(charaID)
                                Else
                                    If GameData.Text.HasPendingEntry(questKind, charaID, fleet.Id) = False Then
                                        message = fleet.Name & "を倒したら仲間になるそうです" & vbCrLf & "依頼を請けますか?"
                                    Else
                                        canAccept = False
                                        message = fleet.Name & "を倒す依頼を請けています"
                                    End If
                                End If
                        End Select
                    End If
                    ' Exit Sub stops after the first member whose CrewId matches, whether or not
                    ' it had a condition.
                    Exit Sub
                End If
            End With
        Next
    End Sub

    ''' <summary>指定した所属の、まだ仲間にできない船員の一覧</summary>
    ''' <param name="islandId">所属</param>
    Public Function BuildAvailableRows(ByVal islandId As Integer) As ArrayList
        Dim rtn As New ArrayList
        Dim listRow As Row
        '
        Dim entry As CrewEntry
        Dim member As StatBlock
        Dim race As StatBlock3
        Dim profile As IslandRecord
        For Each entry In Me.crew
            With entry
                ' Lists members who have not joined and are not yet recruitable, and whose home
                ' island equals islandId. BuildWaitingRows uses the same layout for members who
                ' are already recruitable.
                If .Joined = False AndAlso .Recruitable = False Then
                    member = Me.stats.Item("ID" & .CrewId)
                    If member.HomeIslandId = islandId Then
                        profile = GameData.Index.GetCrewProfile(.CrewId)
                        race = GameData.Index.GetJob(member.RaceId)
                        ' Cells are 0 (always 0), 1 name, 2 race, 3 role, 4 gender, 5 wage, 6
                        ' level, 7 to 12 the six stats, and 13 CrewId.
                        listRow = New Row(13)
                        listRow.SetCell(0, 0)
                        listRow.SetCell(1, profile.Name)
                        listRow.SetCell(2, race.Name)
                        listRow.SetCell(3, Me.GetRoleName(entry.Role))
                        listRow.SetCell(4, Me.GetGenderName(profile.Gender))
                        listRow.SetCell(5, member.Wage)
                        listRow.SetCell(6, member.Level)
                        listRow.SetCell(7, member.Vitality)
                        listRow.SetCell(8, member.Strength)
                        listRow.SetCell(9, member.Agility)
                        listRow.SetCell(10, member.Intelligence)
                        listRow.SetCell(11, member.Spirit)
                        listRow.SetCell(12, member.Charm)
                        listRow.SetCell(13, entry.CrewId)
                        rtn.Add(listRow)
                    End If
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>指定した所属の、仲間にできる待機中の船員の一覧</summary>
    ''' <param name="islandId">所属</param>
    Public Function BuildWaitingRows(ByVal islandId As Integer) As ArrayList
        Dim rtn As New ArrayList
        Dim listRow As Row
        '
        Dim entry As CrewEntry
        Dim member As StatBlock
        Dim race As StatBlock3
        Dim profile As IslandRecord
        For Each entry In Me.crew
            With entry
                ' Same layout as BuildAvailableRows, but limited to members who are recruitable
                ' and have not joined.
                If .Joined = False AndAlso .Recruitable = True Then
                    member = Me.stats.Item("ID" & .CrewId)
                    If member.HomeIslandId = islandId Then
                        profile = GameData.Index.GetCrewProfile(.CrewId)
                        race = GameData.Index.GetJob(member.RaceId)
                        listRow = New Row(13)
                        listRow.SetCell(0, 0)
                        listRow.SetCell(1, profile.Name)
                        listRow.SetCell(2, race.Name)
                        listRow.SetCell(3, Me.GetRoleName(entry.Role))
                        listRow.SetCell(4, Me.GetGenderName(profile.Gender))
                        listRow.SetCell(5, member.Wage)
                        listRow.SetCell(6, member.Level)
                        listRow.SetCell(7, member.Vitality)
                        listRow.SetCell(8, member.Strength)
                        listRow.SetCell(9, member.Agility)
                        listRow.SetCell(10, member.Intelligence)
                        listRow.SetCell(11, member.Spirit)
                        listRow.SetCell(12, member.Charm)
                        listRow.SetCell(13, entry.CrewId)
                        rtn.Add(listRow)
                    End If
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>船長と、同行中または対象の船員の能力一覧を返す</summary>
    ''' <param name="listJoined">同行中の船員を取得するならtrue</param>
    Public Function BuildCrewRows(Optional listJoined As Boolean = True) As ArrayList
        Dim rtn As New ArrayList
        Dim listRow As Row
        ' Rows have cells 0 to 10: 0, name, level, the six stats, MaxSp and ID. The captain row
        ' always comes first, with ID 100.
        listRow = New Row(10)
        Dim captainStats As StatBlock = Me.captain
        listRow.SetCell(0, 0)
        listRow.SetCell(1, GameData.Text.PlayerName)
        listRow.SetCell(2, captainStats.Level)
        listRow.SetCell(3, captainStats.Vitality)
        listRow.SetCell(4, captainStats.Strength)
        listRow.SetCell(5, captainStats.Agility)
        listRow.SetCell(6, captainStats.Intelligence)
        listRow.SetCell(7, captainStats.Spirit)
        listRow.SetCell(8, captainStats.Charm)
        listRow.SetCell(9, captainStats.MaxSp)
        listRow.SetCell(10, 100)
        rtn.Add(listRow)
        Dim entry As CrewEntry
        Dim included As Boolean
        Dim member As StatBlock
        Dim profile As IslandRecord
        For Each entry In Me.crew
            With entry
                included = False
                ' With listJoined True, only joined members are added. With False, a member is
                ' included when GameData.Text.HasEntryFromSource returns True for its CrewId,
                ' whether joined or not.
                If listJoined = True AndAlso .Joined = True Then
                    included = True
                ElseIf listJoined = False AndAlso GameData.Text.HasEntryFromSource(.CrewId) Then
                    included = True
                End If
                If included = True Then
                    ' The stats lookup by key throws if an included member has no stats record.
                    member = Me.stats.Item("ID" & .CrewId)
                    profile = GameData.Index.GetCrewProfile(.CrewId)
                    listRow = New Row(10)
                    With member
                        listRow.SetCell(0, 0)
                        listRow.SetCell(1, profile.Name)
                        listRow.SetCell(2, .Level)
                        listRow.SetCell(3, .Vitality)
                        listRow.SetCell(4, .Strength)
                        listRow.SetCell(5, .Agility)
                        listRow.SetCell(6, .Intelligence)
                        listRow.SetCell(7, .Spirit)
                        listRow.SetCell(8, .Charm)
                        listRow.SetCell(9, .MaxSp)
                        listRow.SetCell(10, .CrewId)
                    End With
                    rtn.Add(listRow)
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>船長と同行中の船員の名前とIDを返す</summary>
    Public Function BuildTargetRows() As ArrayList
        Dim rtn As New ArrayList
        Dim listRow As Row
        ' Cells are name, race and ID. The captain row uses the full race name because GetRaceName
        ' is called without shortName.
        listRow = New Row(2)
        listRow.SetCell(0, GameData.Text.PlayerName)
        listRow.SetCell(1, Me.GetRaceName(100))
        listRow.SetCell(2, 100)
        rtn.Add(listRow)
        Dim entry As CrewEntry
        Dim member As StatBlock
        For Each entry In Me.crew
            With entry
                If .Joined = True Then
                    member = Me.stats.Item("ID" & .CrewId)
                    listRow = New Row(2)
                    With member
                        listRow.SetCell(0, Me.GetCrewName(.CrewId))
                        listRow.SetCell(1, Me.GetRaceName(.CrewId))
                        listRow.SetCell(2, .CrewId)
                    End With
                    rtn.Add(listRow)
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>同行中の船員の詳細を返す</summary>
    ''' <param name="excludeCaptain">Falseなら船長も含める</param>
    ''' <remarks>名前, 種族, 役職, 性別, 能力を格納する</remarks>
    Public Function BuildMemberRows(Optional ByVal excludeCaptain As Boolean = True) As ArrayList
        Dim rtn As New ArrayList
        Dim listRow As Row
        Dim captainStats As StatBlock
        Dim captainRace As StatBlock3
        ' The captain row is added only when excludeCaptain is False, with empty role and gender
        ' cells. Crew rows use the layout of BuildAvailableRows.
        If excludeCaptain = False Then
            captainStats = Me.captain
            captainRace = GameData.Index.GetJob(Me.captain.RaceId)
            listRow = New Row(13)
            listRow.SetCell(0, 0)
            listRow.SetCell(1, GameData.Text.PlayerName)
            listRow.SetCell(2, captainRace.Name)
            listRow.SetCell(3, "")
            listRow.SetCell(4, "")
            ' The captain's wage is read from its stats, which BuildRoster never assigns, so it
            ' shows whatever ParseRoster or the StatBlock default provides.
            listRow.SetCell(5, captainStats.Wage)
            listRow.SetCell(6, captainStats.Level)
            listRow.SetCell(7, captainStats.Vitality)
            listRow.SetCell(8, captainStats.Strength)
            listRow.SetCell(9, captainStats.Agility)
            listRow.SetCell(10, captainStats.Intelligence)
            listRow.SetCell(11, captainStats.Spirit)
            listRow.SetCell(12, captainStats.Charm)
            listRow.SetCell(13, 100)
            rtn.Add(listRow)
        End If
        '船員
        Dim entry As CrewEntry
        Dim member As StatBlock
        Dim race As StatBlock3
        Dim profile As IslandRecord
        For Each entry In Me.crew
            Dim f As CrewEntry = entry       '加入状況
            If f.Joined = True Then '同行中
                member = Me.stats.Item("ID" & f.CrewId)
                profile = GameData.Index.GetCrewProfile(f.CrewId)
                race = GameData.Index.GetJob(member.RaceId)
                listRow = New Row(13)
                listRow.SetCell(0, 0)
                listRow.SetCell(1, profile.Name)
                listRow.SetCell(2, race.Name)
                listRow.SetCell(3, Me.GetRoleName(f.Role))
                listRow.SetCell(4, Me.GetGenderName(profile.Gender))
                listRow.SetCell(5, member.Wage)
                listRow.SetCell(6, member.Level)
                listRow.SetCell(7, member.Vitality)
                listRow.SetCell(8, member.Strength)
                listRow.SetCell(9, member.Agility)
                listRow.SetCell(10, member.Intelligence)
                listRow.SetCell(11, member.Spirit)
                listRow.SetCell(12, member.Charm)
                listRow.SetCell(13, f.CrewId)
                rtn.Add(listRow)
            End If
        Next
        Return rtn
    End Function

    ''' <summary>指定したキャラクターIDの能力を取得</summary>
    ''' <param name="charaID">100:船長 / その他:キャラクターID</param>
    Public Function GetSailor(ByVal charaID As Integer) As StatBlock
        Dim rtn As StatBlock
        ' ID 100 returns the captain's StatBlock. Any other ID is looked up by key, and an unknown
        ' crew ID makes Collection.Item throw.
        If charaID = 100 Then
            rtn = Me.captain
        Else
            rtn = CType(Me.stats.Item("ID" & charaID), StatBlock)
        End If
        Return rtn
    End Function

    ''' <summary>指定したキャラクターが同行中か取得する</summary>
    ''' <param name="charaID">キャラクターID</param>
    Public Function IsJoined(ByVal charaID As Integer) As Boolean
        Dim rtn As Boolean = False
        ' The captain always counts as joined. An unknown crew ID returns False.
        If charaID = 100 Then
            rtn = True
        Else
            Dim entry As CrewEntry
            For Each entry In Me.crew
                Dim f As CrewEntry = entry '加入状況
                If f.CrewId = charaID Then
                    rtn = f.Joined
                    Exit For
                End If
            Next
        End If
        Return rtn
    End Function

    ''' <summary>同行中の人数を取得する</summary>
    Public Function CountJoined() As Integer
        ' The count covers crew entries only; the captain is not included.
        Dim rtn As Integer = 0
        Dim entry As CrewEntry
        For Each entry In Me.crew
            Dim f As CrewEntry = entry  '加入状況
            If f.Joined = True Then
                rtn += 1
            End If
        Next
        Return rtn
    End Function

    ''' <summary>同行中の船員の戦力の合計</summary>
    Public Function SumJoinedWages() As Integer
        ' Adds the Wage of each joined member, without the captain. A joined member with no stats
        ' record makes the key lookup throw.
        Dim rtn As Integer = 0
        Dim entry As CrewEntry
        Dim member As StatBlock
        For Each entry In Me.crew
            With entry
                If .Joined = True Then
                    member = Me.stats.Item("ID" & .CrewId)
                    rtn += member.Wage
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>スキルを習得する</summary>
    ''' <param name="ID">100:船長 / その他:キャラクターID</param>
    ''' <param name="skillId">スキルID</param>
    Public Sub LearnSkill(ByVal ID As Integer, ByVal skillId As Integer)
        Dim skillEntry As LearnedSkill
        ' For the captain, the skill goes into slot 0 if it is empty, otherwise into slot 1,
        ' replacing whatever slot 1 held. The skill ID is not checked against the slots already
        ' set.
        If ID = 100 Then
            '-空いている枠に登録
            If Me.captainSkills(0).GetValue() = 0 Then
                Me.captainSkills(0).SetValue(skillId)
            Else
                Me.captainSkills(1).SetValue(skillId)
            End If
        Else
            '-船員
            For Each skillEntry In Me.skills
                ' For crew, only an existing record for that skill is marked learned. A skill not
                ' among the member's records is ignored.
                With skillEntry     'スキル情報
                    If .OwnerId = ID Then
                        If .SkillId = skillId Then
                            .Learned = True
                            Exit For
                        End If
                    End If
                End With
            Next
        End If
    End Sub

    ''' <summary>能力の名称を返す</summary>
    ''' <param name="statIndex">能力の番号</param>
    Public Function GetStatLabel(ByVal statIndex As Integer) As String
        ' Indexes 0 to 5 follow the order Vitality, Strength, Agility, Intelligence, Spirit,
        ' Charm, the order of the statGains and newStats arrays in GainExperience.
        Dim rtn As String = ""
        Select Case statIndex
            Case 0
                rtn = "体力"
            Case 1
                rtn = "筋力"
            Case 2
                rtn = "敏捷"
            Case 3
                rtn = "知性"
            Case 4
                rtn = "精神"
            Case 5
                rtn = "魅力"
            Case Else
                rtn = ""
        End Select
        Return rtn
    End Function

    ''' <summary>キャラクターに経験値を与える</summary>
    ''' <param name="ID">100:船長 / その他:キャラクターID</param>
    ''' <param name="Experience">経験値</param>
    ''' <returns>レベルアップの結果</returns>
    Public Function GainExperience(ByVal ID As Integer, ByVal Experience As Integer) As String
        Dim rtn As String = ""
        Dim vitalityFactor As Double
        Dim race As StatBlock3
        Dim gainText As String
        Dim levelsGained As Integer
        Dim j As Integer
        ' The captain's experience and growth counters live on captainEntry, while level and stats
        ' live on captain. Crew use the same split between CrewEntry and StatBlock.
        If ID = 100 Then
            With Me.captainEntry
                ' At level 99 nothing is added and the result stays empty.
                If Me.captain.Level < 99 Then
                    .Experience += Experience
                    If .Experience >= 100 Then
                        ' Every full 100 experience is one level. Example: 90 stored plus 25
                        ' gained is 115, giving one level with 15 left over.
                        levelsGained = .Experience \ 100
                        .Experience -= (100 * levelsGained)
                        ' The cap clips levelsGained at 99, but experience has already been
                        ' reduced by the unclipped count. A level 98 captain holding 50 who gains
                        ' 250 has 300, reaches 99 and keeps 0.
                        If Me.captain.Level + levelsGained > 99 Then
                            levelsGained = 99 - Me.captain.Level
                        End If
                        Me.captain.Level += levelsGained
                        ' rtn starts with the level message, and the stat line is appended to it
                        ' below.
                        rtn = GameData.Text.PlayerName & "はLv" & Me.captain.Level & "になった"
                        '-上昇値
                        Dim newStats(5) As Integer
                        Dim statsBefore(5) As Integer
                        statsBefore(0) = Me.captain.Vitality
                        statsBefore(1) = Me.captain.Strength
                        statsBefore(2) = Me.captain.Agility
                        statsBefore(3) = Me.captain.Intelligence
                        statsBefore(4) = Me.captain.Spirit
                        statsBefore(5) = Me.captain.Charm
                        race = GameData.Index.GetJob(Me.captain.RaceId)
                        ' Each level gained adds race stat × 3, a Calc.RandomBetween(0, 5) roll
                        ' and GrowthBonus to that stat's growth counter. Example: race Strength 3,
                        ' roll 2 and GrowthBonus 8 add 19 for that level.
                        For j = 1 To levelsGained
                            .VitalityGrowth += (race.Vitality * 3 + Calc.RandomBetween(0, 5) + Me.captain.GrowthBonus)
                            .StrengthGrowth += (race.Strength * 3 + Calc.RandomBetween(0, 5) + Me.captain.GrowthBonus)
                            .AgilityGrowth += (race.Agility * 3 + Calc.RandomBetween(0, 5) + Me.captain.GrowthBonus)
                            .IntelligenceGrowth += (race.Intelligence * 3 + Calc.RandomBetween(0, 5) + Me.captain.GrowthBonus)
                            .SpiritGrowth += (race.Spirit * 3 + Calc.RandomBetween(0, 5) + Me.captain.GrowthBonus)
                            .CharmGrowth += (race.Charm * 3 + Calc.RandomBetween(0, 5) + Me.captain.GrowthBonus)
                        Next
                        '-
                        Dim statGains(5) As Integer
                        ' vitalityFactor is 2 + race Vitality × 2 / 10 as a Double, so race
                        ' Vitality 5 gives 3.0 and race Vitality 4 gives 2.8.
                        vitalityFactor = 2 + (race.Vitality * 2 / 10)
                        ' In Visual Basic `*` binds tighter than `\`, so this divides
                        ' VitalityGrowth by 11 × vitalityFactor, converted to a whole number. The
                        ' subtraction below removes statGains(0) × 11. Example: growth 70 with
                        ' factor 3.0 gives 70 \ 33 = 2, and 22 is subtracted, leaving 48.
                        statGains(0) = CInt(Fix(.VitalityGrowth \ 11 * vitalityFactor))
                        ' The other stats gain one point per full 11 of growth, and the remainder
                        ' stays in the counter. Example: Strength growth 24 gives 2 points and
                        ' leaves 2.
                        statGains(1) = .StrengthGrowth \ 11
                        statGains(2) = .AgilityGrowth \ 11
                        statGains(3) = .IntelligenceGrowth \ 11
                        statGains(4) = .SpiritGrowth \ 11
                        statGains(5) = .CharmGrowth \ 11
                        ' Subtracting the spent growth keeps the leftover for the next level-up,
                        ' so no partial progress is lost.
                        .VitalityGrowth -= (statGains(0) * 11)
                        .StrengthGrowth -= (statGains(1) * 11)
                        .AgilityGrowth -= (statGains(2) * 11)
                        .IntelligenceGrowth -= (statGains(3) * 11)
                        .SpiritGrowth -= (statGains(4) * 11)
                        .CharmGrowth -= (statGains(5) * 11)
                        Me.captain.Vitality += statGains(0)
                        Me.captain.Strength += statGains(1)
                        Me.captain.Agility += statGains(2)
                        Me.captain.Intelligence += statGains(3)
                        Me.captain.Spirit += statGains(4)
                        Me.captain.Charm += statGains(5)
                        '-
                        newStats(0) = Me.captain.Vitality
                        newStats(1) = Me.captain.Strength
                        newStats(2) = Me.captain.Agility
                        newStats(3) = Me.captain.Intelligence
                        newStats(4) = Me.captain.Spirit
                        newStats(5) = Me.captain.Charm
                        gainText = ""
                        '-前の文字に追加
                        For j = 0 To 5
                            ' Only stats that rose are listed, each as label, new value and gain
                            ' followed by "、". The last "、" is cut off by Left, "になった" is added,
                            ' and the line goes after the level message.
                            If statGains(j) > 0 Then
                                gainText &= Me.GetStatLabel(j) & "が" & newStats(j) & "(+" & statGains(j) & ")、"
                            End If
                        Next
                        If gainText <> "" Then
                            gainText = Left(gainText, gainText.Length - 1) & "になった"
                            rtn = Calc.AppendLine(rtn, gainText)
                        End If
                    End If
                End If
            End With
            Return rtn
        End If
        Dim entry As CrewEntry
        For Each entry In Me.crew
            With entry        '加入状況
                If .CrewId = ID Then
                    ' The member's level is read from stats by key, so both collections must hold
                    ' this ID. An ID with no crew entry matches nothing and returns empty text.
                    Dim member As StatBlock = Me.stats.Item("ID" & ID)
                    If member.Level < 99 Then
                        .Experience += Experience
                        If .Experience >= 100 Then
                            levelsGained = .Experience \ 100
                            .Experience -= (100 * levelsGained)
                            Dim profile As IslandRecord = GameData.Index.GetCrewProfile(.CrewId)
                            If member.Level + levelsGained > 99 Then
                                levelsGained = 99 - member.Level
                            End If
                            member.Level += levelsGained
                            ' The message uses the profile name. The steps below repeat the
                            ' captain's growth, gain and message logic on this member's CrewEntry
                            ' and StatBlock.
                            rtn = profile.Name & "はLv" & member.Level & "になった"
                            '-上昇値
                            Dim newStats(5) As Integer
                            Dim statsBefore(5) As Integer
                            statsBefore(0) = member.Vitality
                            statsBefore(1) = member.Strength
                            statsBefore(2) = member.Agility
                            statsBefore(3) = member.Intelligence
                            statsBefore(4) = member.Spirit
                            statsBefore(5) = member.Charm
                            race = GameData.Index.GetJob(member.RaceId)
                            For j = 1 To levelsGained
                                .VitalityGrowth += (race.Vitality * 3 + Calc.RandomBetween(0, 5) + member.GrowthBonus)
                                .StrengthGrowth += (race.Strength * 3 + Calc.RandomBetween(0, 5) + member.GrowthBonus)
                                .AgilityGrowth += (race.Agility * 3 + Calc.RandomBetween(0, 5) + member.GrowthBonus)
                                .IntelligenceGrowth += (race.Intelligence * 3 + Calc.RandomBetween(0, 5) + member.GrowthBonus)
                                .SpiritGrowth += (race.Spirit * 3 + Calc.RandomBetween(0, 5) + member.GrowthBonus)
                                .CharmGrowth += (race.Charm * 3 + Calc.RandomBetween(0, 5) + member.GrowthBonus)
                            Next
                            '-
                            Dim statGains(5) As Integer
                            vitalityFactor = 2 + (race.Vitality * 2 / 10)
                            statGains(0) = CInt(Fix(.VitalityGrowth \ 11 * vitalityFactor))
                            statGains(1) = .StrengthGrowth \ 11
                            statGains(2) = .AgilityGrowth \ 11
                            statGains(3) = .IntelligenceGrowth \ 11
                            statGains(4) = .SpiritGrowth \ 11
                            statGains(5) = .CharmGrowth \ 11
                            .VitalityGrowth -= (statGains(0) * 11)
                            .StrengthGrowth -= (statGains(1) * 11)
                            .AgilityGrowth -= (statGains(2) * 11)
                            .IntelligenceGrowth -= (statGains(3) * 11)
                            .SpiritGrowth -= (statGains(4) * 11)
                            .CharmGrowth -= (statGains(5) * 11)
                            member.Vitality += statGains(0)
                            member.Strength += statGains(1)
                            member.Agility += statGains(2)
                            member.Intelligence += statGains(3)
                            member.Spirit += statGains(4)
                            member.Charm += statGains(5)
                            '-
                            newStats(0) = member.Vitality
                            newStats(1) = member.Strength
                            newStats(2) = member.Agility
                            newStats(3) = member.Intelligence
                            newStats(4) = member.Spirit
                            newStats(5) = member.Charm
                            gainText = ""
                            '-前の文字に追加
                            For j = 0 To 5
                                If statGains(j) > 0 Then
                                    gainText &= Me.GetStatLabel(j) & "が" & newStats(j) & "(+" & statGains(j) & ")、"
                                End If
                            Next
                            If gainText <> "" Then
                                gainText = Left(gainText, gainText.Length - 1) & "になった"
                                rtn = Calc.AppendLine(rtn, gainText)
                            End If
                        End If
                    End If
                    ' The loop stops after the first matching entry, whether or not the member
                    ' levelled.
                    Exit For
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>レベルと能力から戦力を算出する(50単位)</summary>
    ''' <param name="level">レベル</param>
    ''' <param name="hp">体力</param>
    ''' <param name="power">筋力</param>
    Private Function CalculateWage(ByVal level As Integer, ByVal hp As Integer, ByVal power As Integer) As Integer
        ' Wage is level² × 10 + hp × 5 + power × 10. Example: level 3, hp 44 and power 15 give 90
        ' + 220 + 150 = 460.
        Dim rtn As Integer = CInt(Math.Pow(level, 2) * 10 + hp * 5 + power * 10)
        ' Integer division then multiplication rounds a non-negative total down to a multiple of
        ' 50, so 460 becomes 450.
        rtn = (rtn \ 50) * 50
        Return rtn
    End Function

    ''' <summary>レベルに応じた能力値を算出する</summary>
    Private Sub RollStatsForLevel(ByRef member As StatBlock, ByVal seed As Integer)
        ' Every draw comes from one seeds array derived from seed, with a separate seed for the
        ' base rolls and for each stat's growth rolls.
        Dim race As StatBlock3 = GameData.Index.GetJob(member.RaceId)
        Dim i As Integer
        Dim seeds As Integer()

        Dim baseRolls As Integer()
        '-
        seeds = Calc.RandomInts(10, 1, 100000000, seed)
        ' Level 1 stats come from six draws with bounds 6 and 18. Vitality takes race Vitality
        ' plus half its draw, times 4, so race 5 with draw 13 gives (5 + 6) × 4 = 44. The other
        ' stats add their full draw to the race value.
        baseRolls = Calc.RandomInts(6, 6, 18, seeds(0))
        With member
            .Vitality = (race.Vitality + baseRolls(0) \ 2) * 4
            .Strength = race.Strength + baseRolls(1)
            .Agility = race.Agility + baseRolls(2)
            .Intelligence = race.Intelligence + baseRolls(3)
            .Spirit = race.Spirit + baseRolls(4)
            .Charm = race.Charm + baseRolls(5)
        End With
        ' A level 1 member keeps the base values, and the growth arrays below would hold no
        ' entries.
        If member.Level <= 1 Then
            Exit Sub
        End If
        Dim lzg As StatBlock3 = race
        Dim vitalityRolls() As Integer
        ' Each stat gets Level − 1 draws with bounds 0 and 5, one per level after the first, each
        ' from its own seed.
        vitalityRolls = Calc.RandomInts(member.Level - 1, 0, 5, seeds(1))
        Dim strengthRolls() As Integer
        strengthRolls = Calc.RandomInts(member.Level - 1, 0, 5, seeds(2))
        Dim agilityRolls() As Integer
        agilityRolls = Calc.RandomInts(member.Level - 1, 0, 5, seeds(3))
        Dim intelligenceRolls() As Integer
        intelligenceRolls = Calc.RandomInts(member.Level - 1, 0, 5, seeds(4))
        Dim spiritRolls() As Integer
        spiritRolls = Calc.RandomInts(member.Level - 1, 0, 5, seeds(5))
        Dim charmRolls() As Integer
        charmRolls = Calc.RandomInts(member.Level - 1, 0, 5, seeds(6))
        Dim total(5) As Integer
        ' Growth per level matches GainExperience: race stat × 3, plus the roll, plus GrowthBonus,
        ' summed over every level after the first.
        For i = 0 To member.Level - 2
            total(0) += (lzg.Vitality * 3 + vitalityRolls(i) + member.GrowthBonus)
            total(1) += (lzg.Strength * 3 + strengthRolls(i) + member.GrowthBonus)
            total(2) += (lzg.Agility * 3 + agilityRolls(i) + member.GrowthBonus)
            total(3) += (lzg.Intelligence * 3 + intelligenceRolls(i) + member.GrowthBonus)
            total(4) += (lzg.Spirit * 3 + spiritRolls(i) + member.GrowthBonus)
            total(5) += (lzg.Charm * 3 + charmRolls(i) + member.GrowthBonus)
        Next
        With member
            ' Each stat then rises by 1 plus total \ 11, with Vitality's rise times 4. Example:
            ' level 3, race Vitality 5, rolls 2 and 4, and GrowthBonus 8 give 25 + 27 = 52, so
            ' Vitality rises by (1 + 4) × 4 = 20. The remainder is not stored on the member.
            .Vitality += (1 + total(0) \ 11) * 4
            .Strength += 1 + total(1) \ 11
            .Agility += 1 + total(2) \ 11
            .Intelligence += 1 + total(3) \ 11
            .Spirit += 1 + total(4) \ 11
            .Charm += 1 + total(5) \ 11
        End With
        lzg = Nothing
    End Sub

    ''' <summary>船長と船員の名簿を作成する</summary>
    ''' <param name="seed">0より大きければ乱数の種として船員を生成、それ以外は既定の船員データから作成</param>
    ''' <param name="captainChoice">船長の種族の番号</param>
    Public Sub BuildRoster(ByVal seed As Integer, ByVal captainChoice As Integer)
        Dim profiles As Collection
        profiles = GameData.Index.GetCrewProfiles()
        Me.ClearAll()
        Dim entry As CrewEntry
        Dim member As StatBlock
        Dim raceId As Integer
        ' captainChoice 0 to 11 picks a race ID from this table. Any other value leaves raceId at
        ' 0, which is then passed to GameData.Index.GetJob.
        Select Case captainChoice
            Case 0
                raceId = 9
            Case 1
                raceId = 20
            Case 2
                raceId = 22
            Case 3
                raceId = 4
            Case 4
                raceId = 13
            Case 5
                raceId = 26
            Case 6
                raceId = 3
            Case 7
                raceId = 7
            Case 8
                raceId = 11
            Case 9
                raceId = 15
            Case 10
                raceId = 16
            Case 11
                raceId = 18
        End Select
        Dim i As Integer = 0
        Dim low As Integer
        Dim high As Integer
        Dim race As StatBlock3
        ' Both captain slots start at 0, the empty value that LearnSkill, BuildSkillRows and
        ' GetSkillNames test for.
        For i = 0 To 1
            Me.captainSkills(i) = New Counter(GameData.Text.PlayerName, 0, "")
        Next
        Me.captain = New StatBlock(GameData.Text.PlayerName)
        With Me.captain
            .CrewId = 100
            .RaceId = raceId
            .Level = 1
            ' The captain rolls one trait from each of the three Trait ranges, and a GrowthBonus
            ' between 8 and 10.
            .DietTrait = Calc.RandomBetween(Trait.Glutton, Trait.Unlucky)
            .CombatTrait = Calc.RandomBetween(Trait.Sturdy, Trait.Nearsighted)
            .RoleTrait = Calc.RandomBetween(Trait.Talkative, Trait.Expert)
            .GrowthBonus = Calc.RandomBetween(8, 10)
            race = GameData.Index.GetJob(.RaceId)
            low = 6
            high = 16
            ' Captain Vitality is race Vitality plus a roll between 5 and 10, times 4. The other
            ' stats add a roll between 6 and 16 to the race value.
            .Vitality = Calc.RandomBetween(race.Vitality + 5, race.Vitality + 10) * 4
            .Strength = Calc.RandomBetween(race.Strength + low, race.Strength + high)
            .Agility = Calc.RandomBetween(race.Agility + low, race.Agility + high)
            .Intelligence = Calc.RandomBetween(race.Intelligence + low, race.Intelligence + high)
            .Spirit = Calc.RandomBetween(race.Spirit + low, race.Spirit + high)
            .Charm = Calc.RandomBetween(race.Charm + low, race.Charm + high)
            Me.captainEntry = New CrewEntry("ID" & .CrewId)
            Me.captainEntry.CrewId = .CrewId
            ' The captain's entry is marked recruitable but is kept in captainEntry, outside the
            ' crew collection, so crew loops never visit it.
            Me.captainEntry.Recruitable = True
        End With
        ' A positive seed generates 52 crew with IDs 1 to 52; zero or a negative seed builds crew
        ' from the stored profiles. In the generated path each ID from 1 to 52 needs a profile,
        ' because GetCrewProfile supplies its gender.
        If seed > 0 Then
            Dim seeds As Integer()
            Dim statSeeds As Integer()
            Dim levels As Integer()
            Dim malePool(23) As Integer
            Dim maleCount As Integer = 0
            Dim femalePool(27) As Integer
            Dim femaleCount As Integer = 0
            Dim maleRaces As Integer()
            Dim femaleRaces As Integer()
            Dim growthLow As Integer()
            Dim growthMid As Integer()
            Dim growthHigh As Integer()
            Dim growthTop As Integer()
            Dim conditions As Integer()
            Dim maxSpLow As Integer()
            Dim maxSpMid As Integer()
            Dim maxSpHigh As Integer()
            Dim maxSpTop As Integer()
            Dim homeIslands As Integer()
            Dim dietTraits As Integer()
            Dim combatTraits As Integer()
            Dim roleTraits As Integer()
            Dim learnedMid As Integer()
            Dim learnedHigh As Integer()
            Dim learnedTop As Integer()
            Dim idxLow As Integer
            Dim idxMid As Integer
            Dim idxHigh As Integer
            Dim idxTop As Integer
            Dim skillTable(,) As Integer
            Dim skillCount() As Integer
            Dim shuffleSeeds As Integer()
            Dim list() As Integer
            Dim shuffled As Integer()
            Dim count As Integer
            Dim k As Integer
            Dim g As Integer
            Dim n As Integer
            Dim idx As Integer
            Dim groupNo As Integer
            Dim profile As IslandRecord
            ' The 21 sub-seeds each drive one table below, so changing the order or count of these
            ' draws changes every generated crew member. ReassignTraits repeats the seeds(16) step
            ' of this scheme.
            seeds = Calc.RandomInts(21, 1, 10000000, seed)
            statSeeds = Calc.RandomInts(52, 1, 10000000, seeds(0))
            ' Each crew member gets one level drawn with bounds 1 and 30.
            levels = Calc.RandomInts(52, 1, 30, seeds(1))
            ' Every race goes into its gender's pool twice, so a race is used by at most two crew
            ' of that gender. The pools hold 24 and 28 slots, so at most 12 races with Gender 1
            ' and 14 others fit. Slots left unfilled stay 0 and are shuffled in with the rest.
            For Each r As StatBlock3 In GameData.Index.GetJobs()
                If r.Gender = 1 Then
                    malePool(maleCount) = r.Id
                    malePool(maleCount + 1) = r.Id
                    maleCount += 2
                Else
                    femalePool(femaleCount) = r.Id
                    femalePool(femaleCount + 1) = r.Id
                    femaleCount += 2
                End If
            Next
            maleRaces = Calc.Shuffle(malePool, seeds(2))
            femaleRaces = Calc.Shuffle(femalePool, seeds(3))
            ' Four growth tables and four MaxSp tables, one per level band, are read at the same
            ' band index. A member's GrowthBonus and MaxSp therefore come from the same position.
            growthLow = Calc.RandomInts(52, 7, 10, seeds(4))
            growthMid = Calc.RandomInts(52, 6, 9, seeds(5))
            growthHigh = Calc.RandomInts(52, 5, 8, seeds(6))
            growthTop = Calc.RandomInts(52, 4, 7, seeds(7))
            ' Each crew member takes one entry of a shuffled Calc.Sequence(1, 52) as its recruit
            ' condition ID.
            conditions = Calc.Shuffle(Calc.Sequence(1, 52), seeds(8))
            maxSpLow = Calc.RandomInts(52, 0, 2, seeds(9))
            maxSpMid = Calc.RandomInts(52, 1, 5, seeds(10))
            maxSpHigh = Calc.RandomInts(52, 3, 6, seeds(11))
            maxSpTop = Calc.RandomInts(52, 4, 8, seeds(12))
            ' Home islands, traits and learned counts come from Calc.RandomSpread over the given
            ' ranges, one value per crew member. Islands and traits are read by crew index;
            ' learned counts are read by the band indexes.
            homeIslands = Calc.RandomSpread(52, 1, 20, seeds(13))
            dietTraits = Calc.RandomSpread(52, Trait.Glutton, Trait.Unlucky, seeds(14))
            combatTraits = Calc.RandomSpread(52, Trait.Sturdy, Trait.Nearsighted, seeds(15))
            roleTraits = Calc.RandomSpread(52, Trait.Talkative, Trait.Expert, seeds(16))
            learnedMid = Calc.RandomSpread(52, 0, 1, seeds(17))
            learnedHigh = Calc.RandomSpread(52, 0, 2, seeds(18))
            learnedTop = Calc.RandomSpread(52, 1, 2, seeds(19))
            idxLow = 0
            idxMid = 0
            idxHigh = 0
            idxTop = 0
            ' skillTable holds up to nine skill IDs for each group 0 to 26, and skillCount counts
            ' entries per group while filling. A group with more than nine qualifying skills would
            ' pass index 8 and throw.
            ReDim skillTable(26, 8)
            ReDim skillCount(26)
            shuffleSeeds = Calc.RandomInts(26, 1, 10000000, seeds(20))
            For Each sk As Section12Record In GameData.Index.GetSkills()
                Dim skillId As Integer = sk.Id
                ' Skill IDs 61 to 65 and 82 to 89 are left out of the table because the race cases
                ' below hand them out directly.
                If skillId < 61 OrElse skillId > 65 Then
                    If skillId < 82 OrElse skillId > 89 Then
                        skillTable(sk.Group, skillCount(sk.Group)) = sk.Id
                        skillCount(sk.Group) += 1
                    End If
                End If
            Next
            ' Rows 22 and 16 are then overwritten. Row 22 holds the tokens 1 to 4, each later
            ' turned into a fixed skill pair, and row 16 holds skills 62 to 65.
            skillTable(22, 0) = 1
            skillTable(22, 1) = 2
            skillTable(22, 2) = 3
            skillTable(22, 3) = 4
            skillTable(16, 0) = 62
            skillTable(16, 1) = 63
            skillTable(16, 2) = 64
            skillTable(16, 3) = 65
            ' Each group row is cut at its first entry of 0 or less, shuffled with its own seed
            ' and written back. skillCount is then reset so it serves as a per-group cursor for
            ' handing out skills.
            For g = 1 To 26
                count = 0
                k = 0
                Do
                    If skillTable(g, k) <= 0 Then
                        Exit Do
                    End If
                    count += 1
                    k += 1
                Loop While k <= 8
                ReDim list(count - 1)
                For n = 0 To count - 1
                    list(n) = skillTable(g, n)
                Next
                shuffled = Calc.Shuffle(list, shuffleSeeds(g - 1))
                For n = 0 To count - 1
                    skillTable(g, n) = shuffled(n)
                Next
                skillCount(g) = 0
            Next
            '-
            maleCount = 0
            ' The race pool cursors restart at 0 and advance once per crew member of that gender.
            ' More than 24 crew with Gender 1, or more than 28 others, would run past the pools.
            femaleCount = 0
            For idx = 0 To 51
                member = New StatBlock("ID" & idx + 1)
                '-IDの代入
                member.CrewId = idx + 1
                ' The profile for each ID supplies only the gender here. Any Gender other than 1
                ' draws from the female pool.
                profile = GameData.Index.GetCrewProfile(member.CrewId)
                member.Level = levels(idx)
                If profile.Gender = 1 Then
                    member.RaceId = maleRaces(maleCount)
                    maleCount += 1
                Else
                    member.RaceId = femaleRaces(femaleCount)
                    femaleCount += 1
                End If
                ' The level bands are 1 to 5, 6 to 12, 13 to 20 and above 20. Each band draws
                ' GrowthBonus and MaxSp from its own table and advances its own index.
                Select Case member.Level
                    Case 1 To 5
                        member.GrowthBonus = growthLow(idxLow)
                        member.MaxSp = maxSpLow(idxLow)
                        idxLow += 1
                    Case 6 To 12
                        member.GrowthBonus = growthMid(idxMid)
                        member.MaxSp = maxSpMid(idxMid)
                        idxMid += 1
                    Case 13 To 20
                        member.GrowthBonus = growthHigh(idxHigh)
                        member.MaxSp = maxSpHigh(idxHigh)
                        idxHigh += 1
                    Case Else
                        member.GrowthBonus = growthTop(idxTop)
                        member.MaxSp = maxSpTop(idxTop)
                        idxTop += 1
                End Select
                ' Stats are rolled after Level and GrowthBonus are set, because RollStatsForLevel
                ' reads both. Wage is computed afterwards because it uses the rolled Vitality and
                ' Strength.
                Me.RollStatsForLevel(member, statSeeds(idx))         '-レベルからその時点での能力を算出
                member.RecruitConditionId = conditions(idx)
                member.HomeIslandId = homeIslands(idx)
                member.DietTrait = dietTraits(idx)
                member.CombatTrait = combatTraits(idx)
                member.RoleTrait = roleTraits(idx)
                ' Wage here receives Vitality after the × 4 scaling. The profile path below passes
                ' the unscaled profile Vitality instead.
                member.Wage = Me.CalculateWage(member.Level, member.Vitality, member.Strength)
                Me.stats.Add(member, "ID" & member.CrewId,)
                '-スキル情報
                Dim firstSkill As New LearnedSkill("ID" & member.CrewId)
                Dim secondSkill As New LearnedSkill("ID" & member.CrewId)
                firstSkill.OwnerId = member.CrewId
                secondSkill.OwnerId = member.CrewId
                ' Races 16 and 17 get skill 61 plus the next entry of row 16. The race pairs 7/8,
                ' 9/10, 11/12, 13/14, 18/19 and 20/21 share one row and take two consecutive
                ' entries per member. Example: with row 7 shuffled to a, b, c, d, the first member
                ' of race 7 or 8 gets a and b, and the next gets c and d. Because cursor × 2 + 1
                ' must stay within index 8, each row can serve four members.
                Select Case member.RaceId
                    Case 16, 17
                        firstSkill.SkillId = 61
                        secondSkill.SkillId = skillTable(16, skillCount(16))
                        skillCount(16) += 1
                    Case 7, 8
                        groupNo = 7
                        firstSkill.SkillId = skillTable(groupNo, skillCount(groupNo) * 2)
                        secondSkill.SkillId = skillTable(groupNo, skillCount(groupNo) * 2 + 1)
                        skillCount(groupNo) += 1
                    Case 9, 10
                        groupNo = 9
                        firstSkill.SkillId = skillTable(groupNo, skillCount(groupNo) * 2)
                        secondSkill.SkillId = skillTable(groupNo, skillCount(groupNo) * 2 + 1)
                        skillCount(groupNo) += 1
                    Case 11, 12
                        groupNo = 11
                        firstSkill.SkillId = skillTable(groupNo, skillCount(groupNo) * 2)
                        secondSkill.SkillId = skillTable(groupNo, skillCount(groupNo) * 2 + 1)
                        skillCount(groupNo) += 1
                    Case 13, 14
                        groupNo = 13
                        firstSkill.SkillId = skillTable(groupNo, skillCount(groupNo) * 2)
                        secondSkill.SkillId = skillTable(groupNo, skillCount(groupNo) * 2 + 1)
                        skillCount(groupNo) += 1
                    Case 18, 19
                        groupNo = 18
                        firstSkill.SkillId = skillTable(groupNo, skillCount(groupNo) * 2)
                        secondSkill.SkillId = skillTable(groupNo, skillCount(groupNo) * 2 + 1)
                        skillCount(groupNo) += 1
                    Case 20, 21
                        groupNo = 20
                        firstSkill.SkillId = skillTable(groupNo, skillCount(groupNo) * 2)
                        secondSkill.SkillId = skillTable(groupNo, skillCount(groupNo) * 2 + 1)
                        skillCount(groupNo) += 1
                    Case 22, 23
                        groupNo = 22
                        ' Races 22 and 23 take the next token from row 22 and turn it into a fixed
                        ' pair: 1 gives 82 and 83, 2 gives 84 and 85, 3 gives 86 and 87, 4 gives
                        ' 88 and 89. If the token matches none of these, both skill IDs keep their
                        ' default.
                        If skillTable(groupNo, skillCount(groupNo)) = 1 Then
                            firstSkill.SkillId = 82
                            secondSkill.SkillId = 83
                        ElseIf skillTable(groupNo, skillCount(groupNo)) = 2 Then
                            firstSkill.SkillId = 84
                            secondSkill.SkillId = 85
                        ElseIf skillTable(groupNo, skillCount(groupNo)) = 3 Then
                            firstSkill.SkillId = 86
                            secondSkill.SkillId = 87
                        ElseIf skillTable(groupNo, skillCount(groupNo)) = 4 Then
                            firstSkill.SkillId = 88
                            secondSkill.SkillId = 89
                        End If
                        skillCount(groupNo) += 1
                    Case Else
                        ' Any other race uses the row numbered by its own RaceId, two entries per
                        ' member.
                        firstSkill.SkillId = skillTable(member.RaceId, skillCount(member.RaceId) * 2)
                        secondSkill.SkillId = skillTable(member.RaceId, skillCount(member.RaceId) * 2 + 1)
                        skillCount(member.RaceId) += 1
                End Select
                ' idxMid − 1 and the matching band indexes point at the entry consumed for this
                ' member in the first Select. A learned count of 1 marks the first skill learned,
                ' 2 marks both, and the 1 to 5 band learns none.
                Select Case member.Level
                    Case 1 To 5
                    Case 6 To 12
                        If learnedMid(idxMid - 1) > 0 Then
                            firstSkill.Learned = True
                        End If
                        If learnedMid(idxMid - 1) > 1 Then
                            secondSkill.Learned = True
                        End If
                    Case 13 To 20
                        If learnedHigh(idxHigh - 1) > 0 Then
                            firstSkill.Learned = True
                        End If
                        If learnedHigh(idxHigh - 1) > 1 Then
                            secondSkill.Learned = True
                        End If
                    Case Else
                        If learnedTop(idxTop - 1) > 0 Then
                            firstSkill.Learned = True
                        End If
                        If learnedTop(idxTop - 1) > 1 Then
                            secondSkill.Learned = True
                        End If
                End Select
                ' The two records are added first then second, the order GetSkillNames and
                ' GetLearnedSkillIdAt rely on.
                Me.skills.Add(firstSkill,,,)
                Me.skills.Add(secondSkill,,,)
                entry = New CrewEntry("ID" & member.CrewId)
                entry.CrewId = member.CrewId
                ' A member is recruitable from the start only when its recruit condition ID is 0.
                If member.RecruitConditionId = 0 Then
                    entry.Recruitable = True
                End If
                Me.crew.Add(entry, "ID" & member.CrewId,)
            Next
        Else
            ' Each profile yields one stats record, two skill records and one crew entry, all
            ' under its profile Id.
            For Each record As IslandRecord In profiles
                Dim profile As IslandRecord = record
                member = New StatBlock("ID" & profile.Id)
                member.CrewId = profile.Id
                member.Slot3 = profile.Wealth
                member.Charm = profile.Charm
                member.RecruitConditionId = profile.RecruitConditionId
                member.Intelligence = profile.Intelligence
                member.HomeIslandId = profile.HomeIslandId
                ' Level is Wealth − 14 with a floor of 1. Wealth 20 gives level 6, and Wealth 10
                ' gives level 1.
                member.Level = profile.Wealth - 14
                If member.Level <= 0 Then
                    member.Level = 1
                End If
                member.Spirit = profile.Spirit
                member.RaceId = profile.RaceId
                ' Vitality is stored × 4 as in the generated path, but Wage below uses the
                ' unscaled profile Vitality.
                member.Vitality = profile.Vitality * 4
                member.Strength = profile.Strength
                member.GrowthBonus = profile.GrowthBonus
                member.Agility = profile.Agility
                member.MaxSp = profile.MaxSp
                member.Wage = Me.CalculateWage(member.Level, profile.Vitality, profile.Strength)
                member.DietTrait = profile.BodyTrait
                member.CombatTrait = profile.BattleTrait
                member.RoleTrait = profile.RoleTrait
                Dim firstSkill As New LearnedSkill("ID" & profile.Id)
                firstSkill.OwnerId = profile.Id
                firstSkill.SkillId = profile.FirstSkillId
                ' LearnedSkillCount works like the generated learned counts: above 0 marks the
                ' first skill learned, and above 1 marks both.
                If profile.LearnedSkillCount > 0 Then
                    firstSkill.Learned = True
                End If
                Me.skills.Add(firstSkill,,,)
                Dim secondSkill As New LearnedSkill("ID" & profile.Id)
                secondSkill.OwnerId = profile.Id
                secondSkill.SkillId = profile.SecondSkillId
                If profile.LearnedSkillCount > 1 Then
                    secondSkill.Learned = True
                End If
                Me.skills.Add(secondSkill,,,)
                entry = New CrewEntry("ID" & profile.Id)
                entry.CrewId = profile.Id
                If profile.RecruitConditionId = 0 Then
                    entry.Recruitable = True
                End If
                Me.crew.Add(entry, "ID" & profile.Id,)
                ' The crew entry is added before stats, so a repeated profile Id throws at the
                ' crew Add with that profile's stats not yet stored.
                Me.stats.Add(member, "ID" & profile.Id,)
            Next
        End If
    End Sub

    ''' <summary>船員の性格を振り直す</summary>
    Private Sub ReassignTraits()
        Dim seeds As Integer()
        ' The fixed seed 1 and index 16 repeat the arguments the seeded BuildRoster path uses for
        ' its role-trait table. Role traits are therefore redrawn from the table a seeded build
        ' with seed 1 would use, not from a fresh roll.
        seeds = Calc.RandomInts(21, 1, 10000000, 1)
        Dim roleTraits As Integer()
        roleTraits = Calc.RandomSpread(52, Trait.Talkative, Trait.Expert, seeds(16))
        Dim i As Integer
        ' Crew ID i takes entry i − 1. Only IDs 1 to 52 are touched, and diet and combat traits
        ' stay as they are.
        For i = 1 To 52
            For Each member As StatBlock In Me.stats
                With member
                    If .CrewId = i Then
                        .RoleTrait = roleTraits(i - 1)
                        Exit For
                    End If
                End With
            Next
        Next
    End Sub

    ''' <summary>スキルの説明文を組み立てる</summary>
    Private Sub BuildSkillDescriptions()
        ' Walks every skill and builds the same type, SP and target text as DescribeSkill into
        ' description. It then builds text for each of the skill's effects from GetSkillEffects.
        Dim skillRecords As Collection = GameData.Index.GetSkills()
        Dim effects As Collection
        Dim effectText As String
        For Each record As Section12Record In skillRecords
            Dim s As Section12Record = record
            Dim description As String = ""
            '-タイプ
            Select Case s.Category
                Case 0
                    If s.Group = 9 Then
                        description = s.Name & "する"
                    ElseIf s.Ranged = 0 Then
                        description = "近距離攻撃技。"
                    Else
                        description = "遠距離攻撃技。"
                    End If
                Case 1
                    description = "火属性魔法。"
                Case 2
                    description = "水属性魔法。"
                Case 3
                    description = "風属性魔法。"
                Case 4
                    description = "土属性魔法。"
                Case 5
                    description = "回復。"
                Case 6
                    description = "補助技。"
            End Select
            '-消費sp
            If s.SpCost > 0 Then
                description &= "消費SP" & s.SpCost & "。"
            End If
            '-効果範囲
            If s.Group = 9 Then
            ElseIf s.TargetSide = 0 Then
                description += "対象:自分"
            ElseIf s.TargetSide = 1 Then
                If s.TargetRange = 0 Then
                    description += "対象:味方単体"
                ElseIf s.TargetRange = 1 Then
                    description += "対象:味方全体"
                End If
            Else
                If s.TargetRange = 0 Then
                    If s.Ranged = 0 Then
                        description += "対象:敵単体"
                    Else
                        description += "対象:敵単体"
                    End If
                ElseIf s.TargetRange = 1 Then
                    If s.Ranged = 0 Then
                        description += "対象:敵全体"
                    Else
                        description += "対象:敵全体"
                    End If
                ElseIf s.TargetRange = 2 Then
                    description += "対象:敵前列"
                Else
                    If s.Ranged = 0 Then
                        description += "対象:敵前後列"
                    Else
                        description += "対象:敵前後列"
                    End If
                End If
            End If
            s = Nothing
            effects = Me.GetSkillEffects(record.Id)
            If effects.Count > 0 Then
                For Each effectRecord As StatsRecord In effects
                    Dim effect As StatsRecord = effectRecord
                    ' Effect names come from GameData.Progress.GetEffectName, not from this
                    ' class's GetEffectName.
                    effectText = GameData.Progress.GetEffectName(effect.EffectKind)
                    Select Case effect.EffectKind
                        ' Kind 17 gets its own text only for skills 44 and 81. Kind 16 appends the
                        ' success rate from Amount.
                        Case 17
                            If effect.SkillId = 44 Then
                                effectText = "全体に65％で命中"
                            ElseIf effect.SkillId = 81 Then
                                effectText = "何かが起こる"
                            End If
                        Case 16
                            effectText &= "(成功率" & effect.Amount & "％)"
                        ' For kinds 1 to 9, an effect's TargetSide of 0 means allies and any other
                        ' value means enemies; for the skill itself, 0 means self. Range 0 is a
                        ' single target, 1 is the whole side, and any other value is the same row.
                        ' Example: kind 1 against enemies with range 1, Amount 20 and Turns 3
                        ' gives "敵全体", then the effect name, then "20％(3ターン継続)".
                        Case 1 To 9
                            '効果範囲
                            If effect.TargetSide = 0 Then
                                '味方
                                If effect.TargetRange = 0 Then
                                    effectText = "単体" & effectText & effect.Amount & "％"
                                ElseIf effect.TargetRange = 1 Then
                                    effectText = "味方全体" & effectText & effect.Amount & "％"
                                Else
                                    effectText = "味方同列" & effectText & effect.Amount & "％"
                                End If
                            Else
                                '敵
                                If effect.TargetRange = 0 Then
                                    effectText = "単体" & effectText & effect.Amount & "％"
                                ElseIf effect.TargetRange = 1 Then
                                    effectText = "敵全体" & effectText & effect.Amount & "％"
                                Else
                                    effectText = "敵同列" & effectText & effect.Amount & "％"
                                End If
                            End If
                            ' The duration is appended only for kinds 1 to 9. Kinds 16 and 17 and
                            ' kinds outside these cases keep their text without a turn count.
                            effectText &= "(" & effect.Turns & "ターン継続)"
                    End Select
                Next
            End If
        Next
    End Sub

End Class
