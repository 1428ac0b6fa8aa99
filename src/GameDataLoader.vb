''' <summary>
''' Loads one encrypted game-data file from the Data folder beside the executable, decrypts it with
''' a key the caller supplies, and turns the text into twenty-two record collections plus one
''' counter value. LoadGameData splits the decoded text on semicolons into exactly 23 sections,
''' which are read by position. Sections 0 to 21 each go to a private reader that parses one record
''' per non-empty line into the matching collection field, and section 22 goes to the counter. The
''' plural Get functions return those collections, the singular ones look up one record by the key
''' "ID" plus a number, and GetStoredCount reads the counter. Until LoadGameData has returned True
''' the collections are empty, so every single lookup falls back to a blank record.
''' </summary>
Public Class GameDataLoader

    ''' <summary>
    ''' Each collection holds the parsed records of one section. Twenty of them use the string key
    ''' "ID" followed by a number from the record, and 足ID and 場所ID are filled without keys. A
    ''' Microsoft.VisualBasic.Collection rejects a second Add with a key it already holds. Nothing
    ''' here clears these fields, so LoadGameData is meant to run once per instance; a second call
    ''' that reads keyed records would throw on the first repeated key.
    ''' </summary>
    Dim 冒険者ID As Collection = New Microsoft.VisualBasic.Collection
    Dim 職業ID As Collection = New Microsoft.VisualBasic.Collection
    Dim 戦闘スキルID As Collection = New Microsoft.VisualBasic.Collection
    Dim 補助スキルID As Collection = New Microsoft.VisualBasic.Collection
    Dim 特質ID As Collection = New Microsoft.VisualBasic.Collection
    Dim エンブレムID As Collection = New Microsoft.VisualBasic.Collection
    Dim 武器カテゴリID As Collection = New Microsoft.VisualBasic.Collection
    Dim 防具カテゴリID As Collection = New Microsoft.VisualBasic.Collection
    Dim 消耗品カテゴリID As Collection = New Microsoft.VisualBasic.Collection
    Dim あいてむID As Collection = New Microsoft.VisualBasic.Collection
    Dim 武器ID As Collection = New Microsoft.VisualBasic.Collection
    Dim 鎧ID As Collection = New Microsoft.VisualBasic.Collection
    Dim 盾ID As Collection = New Microsoft.VisualBasic.Collection
    Dim 頭ID As Collection = New Microsoft.VisualBasic.Collection
    Dim 腕ID As Collection = New Microsoft.VisualBasic.Collection
    Dim 足ID As Collection = New Microsoft.VisualBasic.Collection
    Dim 指ID As Collection = New Microsoft.VisualBasic.Collection
    Dim 消耗品ID As Collection = New Microsoft.VisualBasic.Collection
    Dim 戦闘効果ID As Collection = New Microsoft.VisualBasic.Collection
    Dim 地域ID As Collection = New Microsoft.VisualBasic.Collection
    Dim 国ID As Collection = New Microsoft.VisualBasic.Collection
    Dim 場所ID As Collection = New Microsoft.VisualBasic.Collection

    ''' <summary>
    ''' Holds the value read from the last section (index 22). Only LoadGameData sets it and only
    ''' GetStoredCount reads it.
    ''' </summary>
    Dim 時間 As Counter = New Counter("王国見聞録", 0, "")

    ''' <summary>
    ''' Returns True only when the file exists and its decrypted text splits into exactly 23
    ''' sections. A missing file returns False with no message, and a wrong section count shows a
    ''' message box before returning False. Exceptions from reading, decryption or any record's
    ''' Parse are not caught here and reach the caller, possibly after some collections have already
    ''' been filled.
    ''' </summary>
    Public Function LoadGameData(ByVal 復号ID As String) As Boolean

        ' The path is built from the executable's startup folder, not the current working
        ' directory, so the Data folder must sit beside the program.
        Dim GameDataPath As String = System.Windows.Forms.Application.StartupPath & "\Data\krpegamedatatrial.yrt"
        ' FileIn also serves as the return value: it starts as the existence result and later can
        ' only be lowered to False, never raised.
        Dim FileIn As Boolean = GameData.Resources.FileExists(GameDataPath)

        If FileIn = True Then

            ' The whole file is read into memory at once before decryption.
            Dim iByte As Byte() = GameData.Resources.ReadAllBytes(GameDataPath)

            Dim iString() As String

            ' The key comes straight from the caller. A wrong key is not detected here; it shows
            ' up later as text that does not split into 23 parts.
            Dim uByte As Byte() = Calc.Decrypt(iByte, 復号ID)
            ' Encoding.Unicode reads the bytes as UTF-16 little-endian, two bytes per character,
            ' so the file's plain content must use that encoding for the ';' separators and line
            ' breaks to match.
            Dim oString As String = System.Text.Encoding.Unicode.GetString(uByte, 0, uByte.Length)
            ' No record line may contain a semicolon, because one stray ';' inside a record raises
            ' the part count to 24 and fails the whole load. Example: 22 separators give the
            ' required 23 parts.
            iString = oString.Split(";"c)

            ' Indexes 0 to 21 are record sections and index 22 is the counter's value. This count
            ' is the only check that decryption produced meaningful text.
            If iString.Length = 23 Then


                ' The order is fixed by position. Each index must go to the reader that knows that
                ' section's record type, so reordering the sections in the file or these calls
                ' would hand lines to the wrong Parse.
                Me.冒険者ID時の文字列読み込み(iString(0))
                Me.職業ID時の文字列読み込み(iString(1))
                Me.戦闘スキルID時の文字列読み込み(iString(2))
                Me.補助スキルID時の文字列読み込み(iString(3))
                Me.特質ID時の文字列読み込み(iString(4))
                Me.エンブレムID時の文字列読み込み(iString(5))
                Me.武器カテゴリID時の文字列読み込み(iString(6))
                Me.防具カテゴリID時の文字列読み込み(iString(7))
                Me.消耗品カテゴリID時の文字列読み込み(iString(8))
                Me.あいてむID時の文字列読み込み(iString(9))
                Me.武器ID時の文字列読み込み(iString(10))
                Me.鎧ID時の文字列読み込み(iString(11))
                Me.盾ID時の文字列読み込み(iString(12))
                Me.頭ID時の文字列読み込み(iString(13))
                Me.腕ID時の文字列読み込み(iString(14))
                Me.足ID時の文字列読み込み(iString(15))
                Me.指ID時の文字列読み込み(iString(16))
                Me.消耗品ID時の文字列読み込み(iString(17))
                Me.戦闘効果ID時の文字列読み込み(iString(18))
                Me.地域ID時の文字列読み込み(iString(19))
                Me.国ID時の文字列読み込み(iString(20))
                Me.場所ID時の文字列読み込み(iString(21))

                時間.SetValue(iString(22))


            Else

                ' Reached when the file exists but its text split into some other number of parts.
                ' The message tells the user that the game data could not be decrypted correctly,
                ' and the False return lets the caller stop.
                MsgBox("ゲームデータを正常に復号できませんでした")
                FileIn = False

            End If

        End If

        ' Callers should check this result before relying on any getter, because a False return
        ' leaves the collections empty or partly filled.
        Return FileIn

    End Function

    ''' <summary>
    ''' All twenty-two readers follow this pattern. CRLF pairs become a single CR, the text is split
    ''' on CR, and each non-empty line becomes a new record that Parse fills before it is stored.
    ''' Example: "a" CRLF "b" CRLF becomes "a" CR "b" CR, which splits into "a", "b" and a trailing
    ''' "", and the empty last piece is skipped.
    ''' </summary>
    Private Sub 冒険者ID時の文字列読み込み(ByVal 読み込む文字列 As String)

        ' Normalizing first lets both Windows line endings and lone CR endings work. A lone LF is
        ' not a separator and stays inside the line passed to Parse.
        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        ' The variable is declared outside the loop but gets a new instance for each line, so
        ' every stored entry is a distinct object; setting it to Nothing afterwards does not
        ' affect the stored reference.
        Dim 宣言用Class As ItemRecord2

        ' マジックナンバー is only the line index, and it runs over every piece, including empty ones.
        For マジックナンバー As Integer = 0 To lines.Count - 1
            ' This test drops blank lines and the trailing piece after a final line break. A line
            ' of only spaces is not empty and still goes to Parse.
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New ItemRecord2
                宣言用Class.Parse(lines(マジックナンバー))
                冒険者ID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' This reader uses FlagRecord and builds the key from Number rather than Id, so
    ''' GetDiskStoneEffect must be called with that Number value. Two lines with the same Number
    ''' make Add throw.
    ''' </summary>
    Private Sub 職業ID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As FlagRecord

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New FlagRecord
                宣言用Class.Parse(lines(マジックナンバー))
                職業ID.Add(宣言用Class, "ID" & 宣言用Class.Number, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' ShortRecord entries are also keyed by Number, which matches the lookup in GetDiskStoneName.
    ''' </summary>
    Private Sub 戦闘スキルID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As ShortRecord

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New ShortRecord
                宣言用Class.Parse(lines(マジックナンバー))
                戦闘スキルID.Add(宣言用Class, "ID" & 宣言用Class.Number, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' ProfileRecord entries are keyed by Id. The key exists only after Parse has run, so Parse has
    ''' to come before Add.
    ''' </summary>
    Private Sub 補助スキルID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As ProfileRecord

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New ProfileRecord
                宣言用Class.Parse(lines(マジックナンバー))
                補助スキルID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' StatBlock3 records from section 4 are keyed "ID" &amp; Id and served by GetJobs and GetJob.
    ''' </summary>
    Private Sub 特質ID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As StatBlock3

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New StatBlock3
                宣言用Class.Parse(lines(マジックナンバー))
                特質ID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' Territory records from section 5 are keyed by Id. An Id repeated within this section makes
    ''' Collection.Add throw, which ends the whole load with an exception.
    ''' </summary>
    Private Sub エンブレムID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As Territory

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New Territory
                宣言用Class.Parse(lines(マジックナンバー))
                エンブレムID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' TextRecord is the third type keyed by Number instead of Id. GetTradeGoodCategory builds its
    ''' key with the same "ID" prefix, so the two stay in step.
    ''' </summary>
    Private Sub 武器カテゴリID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As TextRecord

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New TextRecord
                宣言用Class.Parse(lines(マジックナンバー))
                武器カテゴリID.Add(宣言用Class, "ID" & 宣言用Class.Number, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' IdLabelPair records from section 7 are keyed by Id.
    ''' </summary>
    Private Sub 防具カテゴリID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As IdLabelPair

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New IdLabelPair
                宣言用Class.Parse(lines(マジックナンバー))
                防具カテゴリID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' ExtendedRecord records from section 8 are read by GetIslands and GetIsland.
    ''' </summary>
    Private Sub 消耗品カテゴリID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As ExtendedRecord

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New ExtendedRecord
                宣言用Class.Parse(lines(マジックナンバー))
                消耗品カテゴリID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' IslandRecord records from section 9 are stored in あいてむID, which GetCrewProfile reads by Id.
    ''' </summary>
    Private Sub あいてむID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As IslandRecord

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New IslandRecord
                宣言用Class.Parse(lines(マジックナンバー))
                あいてむID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' CaveDefinition records from section 10 are keyed by Id and read by GetCave.
    ''' </summary>
    Private Sub 武器ID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As CaveDefinition

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New CaveDefinition
                宣言用Class.Parse(lines(マジックナンバー))
                武器ID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' ShipRecord records from section 11 are keyed by Id and read by GetItem.
    ''' </summary>
    Private Sub 鎧ID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As ShipRecord

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New ShipRecord
                宣言用Class.Parse(lines(マジックナンバー))
                鎧ID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' Section12Record records are keyed by Id and read by GetSkill.
    ''' </summary>
    Private Sub 盾ID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As Section12Record

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New Section12Record
                宣言用Class.Parse(lines(マジックナンバー))
                盾ID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' WideRecord records from section 13 are looked up by Id in GetCaveMonster.
    ''' </summary>
    Private Sub 頭ID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As WideRecord

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New WideRecord
                宣言用Class.Parse(lines(マジックナンバー))
                頭ID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' ElevenFieldRecord records from section 14 are looked up by Id in GetPirateShip.
    ''' </summary>
    Private Sub 腕ID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As ElevenFieldRecord

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New ElevenFieldRecord
                宣言用Class.Parse(lines(マジックナンバー))
                腕ID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' Unlike the keyed readers, this one adds MetricSet records with no key, so repeated values
    ''' never clash. They can be reached only by 1-based position or by enumeration through
    ''' GetRouteWaypoints, in the order of the non-empty lines in section 15.
    ''' </summary>
    Private Sub 足ID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As MetricSet

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New MetricSet
                宣言用Class.Parse(lines(マジックナンバー))
                足ID.Add(宣言用Class, , , )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' RecordLine records from section 16 are keyed by Id.
    ''' </summary>
    Private Sub 指ID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As RecordLine

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New RecordLine
                宣言用Class.Parse(lines(マジックナンバー))
                指ID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' Section17Record records are keyed by Id and read by GetSection17Record.
    ''' </summary>
    Private Sub 消耗品ID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As Section17Record

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New Section17Record
                宣言用Class.Parse(lines(マジックナンバー))
                消耗品ID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' ItemRecord records from section 18 are keyed by Id for GetEnemySkill.
    ''' </summary>
    Private Sub 戦闘効果ID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As ItemRecord

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New ItemRecord
                宣言用Class.Parse(lines(マジックナンバー))
                戦闘効果ID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' HeaderRecord records from section 19 are keyed by Id for GetAnimation.
    ''' </summary>
    Private Sub 地域ID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As HeaderRecord

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New HeaderRecord
                宣言用Class.Parse(lines(マジックナンバー))
                地域ID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' Section20Record records are keyed by Id for GetRecruitCondition.
    ''' </summary>
    Private Sub 国ID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As Section20Record

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New Section20Record
                宣言用Class.Parse(lines(マジックナンバー))
                国ID.Add(宣言用Class, "ID" & 宣言用Class.Id, )
                宣言用Class = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' Like 足ID, StatsRecord records from section 21 are stored without keys. GetSkillEffects is
    ''' the only way to reach them, in line order starting at position 1.
    ''' </summary>
    Private Sub 場所ID時の文字列読み込み(ByVal 読み込む文字列 As String)

        Dim CrText As String = 読み込む文字列.Replace(vbCrLf, vbCr)
        Dim lines() As String = CrText.Split(vbCr)

        Dim 宣言用Class As StatsRecord

        For マジックナンバー As Integer = 0 To lines.Count - 1
            If lines(マジックナンバー) <> "" Then
                宣言用Class = New StatsRecord
                宣言用Class.Parse(lines(マジックナンバー))
                場所ID.Add(宣言用Class, , , )
                宣言用Class = Nothing
            End If
        Next

    End Sub

    ''' <summary>
    ''' Each getter returns the field itself, so anything a caller adds or removes changes what the
    ''' single lookups below see. Before a successful load each returns an empty collection.
    ''' </summary>
    Public Function GetTradeGoods() As Collection
        Return Me.冒険者ID
    End Function
    Public Function GetDiskStoneEffects() As Collection
        Return Me.職業ID
    End Function
    Public Function GetDiskStoneNames() As Collection
        Return Me.戦闘スキルID
    End Function
    Public Function GetShipTypes() As Collection
        Return Me.補助スキルID
    End Function
    Public Function GetJobs() As Collection
        Return Me.特質ID
    End Function
    Public Function GetCannons() As Collection
        Return Me.エンブレムID
    End Function
    Public Function GetTradeGoodCategories() As Collection
        Return Me.武器カテゴリID
    End Function
    Public Function GetEquipmentCategories() As Collection
        Return Me.防具カテゴリID
    End Function
    Public Function GetIslands() As Collection
        Return Me.消耗品カテゴリID
    End Function
    Public Function GetCrewProfiles() As Collection
        Return Me.あいてむID
    End Function
    Public Function GetCaves() As Collection
        Return Me.武器ID
    End Function
    Public Function GetItems() As Collection
        Return Me.鎧ID
    End Function
    Public Function GetSkills() As Collection
        Return Me.盾ID
    End Function
    Public Function GetCaveMonsters() As Collection
        Return Me.頭ID
    End Function
    Public Function GetPirateShips() As Collection
        Return Me.腕ID
    End Function
    ''' <summary>
    ''' This collection has no keys, so callers must index it by 1-based position or enumerate it
    ''' instead of using "ID" keys.
    ''' </summary>
    Public Function GetRouteWaypoints() As Collection
        Return Me.足ID
    End Function
    Public Function GetSeaMonsters() As Collection
        Return Me.指ID
    End Function
    Public Function GetSection17Records() As Collection
        Return Me.消耗品ID
    End Function
    Public Function GetEnemySkills() As Collection
        Return Me.戦闘効果ID
    End Function
    Public Function GetAnimations() As Collection
        Return Me.地域ID
    End Function
    Public Function GetRecruitConditions() As Collection
        Return Me.国ID
    End Function
    ''' <summary>
    ''' Like GetRouteWaypoints, this returns an unkeyed collection and has no single-record lookup
    ''' to go with it.
    ''' </summary>
    Public Function GetSkillEffects() As Collection
        Return Me.場所ID
    End Function

    ''' <summary>
    ''' Builds the key the same way the loader does, so GetTradeGood(7) looks up "ID7". Any
    ''' exception, such as a missing key or a stored object that cannot be converted, gives a new
    ''' blank record instead. That blank record is not stored, so changes to it are lost.
    ''' </summary>
    Public Function GetTradeGood(ByVal ID番号 As Integer) As ItemRecord2

        Dim 所持アイテム As ItemRecord2
        Try
            所持アイテム = Me.冒険者ID("ID" & ID番号)
        Catch
            所持アイテム = New ItemRecord2
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' Looks up the Number-based key built by the loader. An unknown number gives a new FlagRecord
    ''' that is not stored.
    ''' </summary>
    Public Function GetDiskStoneEffect(ByVal ID番号 As Integer) As FlagRecord

        Dim 所持アイテム As FlagRecord
        Try
            所持アイテム = Me.職業ID("ID" & ID番号)
        Catch
            所持アイテム = New FlagRecord
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' Example: 3 looks up "ID3". If no line had Number 3, a blank ShortRecord comes back instead
    ''' of an error.
    ''' </summary>
    Public Function GetDiskStoneName(ByVal ID番号 As Integer) As ShortRecord

        Dim 所持アイテム As ShortRecord
        Try
            所持アイテム = Me.戦闘スキルID("ID" & ID番号)
        Catch
            所持アイテム = New ShortRecord
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' Keys here come from Id. An unknown id gives a new, unstored blank record.
    ''' </summary>
    Public Function GetShipType(ByVal ID番号 As Integer) As ProfileRecord

        Dim 所持アイテム As ProfileRecord
        Try
            所持アイテム = Me.補助スキルID("ID" & ID番号)
        Catch
            所持アイテム = New ProfileRecord
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' On a hit this returns the stored StatBlock3 object itself, so changes to it persist for
    ''' later callers; only the fallback is thrown away.
    ''' </summary>
    Public Function GetJob(ByVal ID番号 As Integer) As StatBlock3

        Dim 所持アイテム As StatBlock3
        Try
            所持アイテム = Me.特質ID("ID" & ID番号)
        Catch
            所持アイテム = New StatBlock3
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' The lookup uses Id-based keys, and the caller gets no sign of whether the id existed.
    ''' </summary>
    Public Function GetCannon(ByVal ID番号 As Integer) As Territory

        Dim 所持アイテム As Territory
        Try
            所持アイテム = Me.エンブレムID("ID" & ID番号)
        Catch
            所持アイテム = New Territory
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' The key is built from Number, as the loader did for this section.
    ''' </summary>
    Public Function GetTradeGoodCategory(ByVal ID番号 As Integer) As TextRecord

        Dim 所持アイテム As TextRecord
        Try
            所持アイテム = Me.武器カテゴリID("ID" & ID番号)
        Catch
            所持アイテム = New TextRecord
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' The bare Catch hides every failure during the lookup, so a caller cannot tell a missing
    ''' entry from one that failed to come back as an IdLabelPair.
    ''' </summary>
    Public Function GetEquipmentCategory(ByVal ID番号 As Integer) As IdLabelPair

        Dim 所持アイテム As IdLabelPair
        Try
            所持アイテム = Me.防具カテゴリID("ID" & ID番号)
        Catch
            所持アイテム = New IdLabelPair
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' This lookup uses the Id-based key for ExtendedRecord and falls back to a new blank record
    ''' that is not stored.
    ''' </summary>
    Public Function GetIsland(ByVal ID番号 As Integer) As ExtendedRecord

        Dim 所持アイテム As ExtendedRecord
        Try
            所持アイテム = Me.消耗品カテゴリID("ID" & ID番号)
        Catch
            所持アイテム = New ExtendedRecord
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' This reads あいてむID by Id and returns a new IslandRecord when the key is absent.
    ''' </summary>
    Public Function GetCrewProfile(ByVal ID番号 As Integer) As IslandRecord

        Dim 所持アイテム As IslandRecord
        Try
            所持アイテム = Me.あいてむID("ID" & ID番号)
        Catch
            所持アイテム = New IslandRecord
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' A miss gives a blank CaveDefinition that is not stored, so later calls for the same id get
    ''' another new instance.
    ''' </summary>
    Public Function GetCave(ByVal ID番号 As Integer) As CaveDefinition

        Dim 所持アイテム As CaveDefinition
        Try
            所持アイテム = Me.武器ID("ID" & ID番号)
        Catch
            所持アイテム = New CaveDefinition
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' This reads 鎧ID by Id and returns a new ShipRecord when the key is absent.
    ''' </summary>
    Public Function GetItem(ByVal ID番号 As Integer) As ShipRecord

        Dim 所持アイテム As ShipRecord
        Try
            所持アイテム = Me.鎧ID("ID" & ID番号)
        Catch
            所持アイテム = New ShipRecord
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' A hit returns the shared stored object, and a miss returns a new blank Section12Record.
    ''' </summary>
    Public Function GetSkill(ByVal ID番号 As Integer) As Section12Record

        Dim 所持アイテム As Section12Record
        Try
            所持アイテム = Me.盾ID("ID" & ID番号)
        Catch
            所持アイテム = New Section12Record
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' The key is "ID" plus the number passed in, matching the Id-based key from the loader.
    ''' </summary>
    Public Function GetCaveMonster(ByVal ID番号 As Integer) As WideRecord

        Dim 所持アイテム As WideRecord
        Try
            所持アイテム = Me.頭ID("ID" & ID番号)
        Catch
            所持アイテム = New WideRecord
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' This reads 腕ID by Id and returns a new ElevenFieldRecord when the key is absent.
    ''' </summary>
    Public Function GetPirateShip(ByVal ID番号 As Integer) As ElevenFieldRecord

        Dim 所持アイテム As ElevenFieldRecord
        Try
            所持アイテム = Me.腕ID("ID" & ID番号)
        Catch
            所持アイテム = New ElevenFieldRecord
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' This collection was keyed by the record's Id value. An unknown id gives a new, unstored
    ''' blank record.
    ''' </summary>
    Public Function GetSeaMonster(ByVal ID番号 As Integer) As RecordLine

        Dim 所持アイテム As RecordLine
        Try
            所持アイテム = Me.指ID("ID" & ID番号)
        Catch
            所持アイテム = New RecordLine
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' On a miss the bare Catch returns a new Section17Record that is not added to 消耗品ID.
    ''' </summary>
    Public Function GetSection17Record(ByVal ID番号 As Integer) As Section17Record

        Dim 所持アイテム As Section17Record
        Try
            所持アイテム = Me.消耗品ID("ID" & ID番号)
        Catch
            所持アイテム = New Section17Record
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' Keys here come from the record's Id value. An unknown level gives a new, unstored blank
    ''' record.
    ''' </summary>
    Public Function GetEnemySkill(ByVal ID番号 As Integer) As ItemRecord

        Dim 所持アイテム As ItemRecord
        Try
            所持アイテム = Me.戦闘効果ID("ID" & ID番号)
        Catch
            所持アイテム = New ItemRecord
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' Keys here come from the record's Id value. An unknown value gives a new, unstored blank
    ''' record.
    ''' </summary>
    Public Function GetAnimation(ByVal ID番号 As Integer) As HeaderRecord

        Dim 所持アイテム As HeaderRecord
        Try
            所持アイテム = Me.地域ID("ID" & ID番号)
        Catch
            所持アイテム = New HeaderRecord
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' This reads 国ID by Id and returns a new blank Section20Record when the key is absent.
    ''' </summary>
    Public Function GetRecruitCondition(ByVal ID番号 As Integer) As Section20Record

        Dim 所持アイテム As Section20Record
        Try
            所持アイテム = Me.国ID("ID" & ID番号)
        Catch
            所持アイテム = New Section20Record
        End Try

        Return 所持アイテム

    End Function
    ''' <summary>
    ''' Reads back the counter that LoadGameData set from section 22. Before a successful load it
    ''' holds whatever the Counter constructor gave it.
    ''' </summary>
    Public Function GetStoredCount() As Integer
        Dim cn As Integer = Me.時間.GetValue
        Return cn
    End Function
End Class
