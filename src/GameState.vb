''' <summary>
''' Holds one playthrough's core values and the list of accepted quests, and converts them to and
''' from the '/'-separated save string. The core values are money, turn, play type, player name,
''' current island, seed, ending flag, two extra counters and a play timer. Quests are added with
''' AddEntry, stamped complete with a turn number by the CompleteEntry overloads or
''' CompleteGuildEntries, and read back by Id or by a kind/source/target triple. The report and
''' description builders turn each quest's source and target ids into names through GameData.Master,
''' GameData.Progress and GameData.Index. StartNewGame or LoadState must run before play; both call
''' ResetState, which empties the quest list and restarts the time base that BuildStatusLine
''' measures from.
''' </summary>
Public Class GameState

    ''' <summary>
    ''' New gives this counter a Maximum of 99999999. AddMoney, SubtractMoney, StartNewGame and
    ''' LoadState are the only places in this class that change it.
    ''' </summary>
    Private moneyCounter As Counter
    Private turnCounter As Counter
    Private playTypeCounter As Counter
    ''' <summary>
    ''' Stays Nothing from construction until StartNewGame or LoadState assigns it.
    ''' </summary>
    Private playerNameText As String

    Private currentIslandCounter As Counter
    Private seedCounter As Counter
    Private playClock As PlayTimer
    ''' <summary>
    ''' Base time for the seconds BuildStatusLine adds to playClock. ResetState sets it, and so does
    ''' each status line, so every interval is counted once.
    ''' </summary>
    Private lastSaveTime As Date
    Private endingFlagCounter As Counter

    ''' <summary>
    ''' Saved as fields 9 and 10 of the save string and set from the last two StartNewGame
    ''' arguments; unlike the other counters they get no key name.
    ''' </summary>
    Private extraCounter1 As Counter
    Private extraCounter2 As Counter

    ''' <summary>
    ''' Keyed by "ID" followed by the quest's Id, which GetEntryEnemyId uses for direct lookup.
    ''' Every other search walks the entries in insertion order and stops at the first match.
    ''' </summary>
    Private quests As New Collection

    ''' <summary>
    ''' Only the quest list and lastSaveTime are reset; the counters keep their values, so callers
    ''' must overwrite each one afterwards.
    ''' </summary>
    Private Sub ResetState()
        quests.Clear()

        lastSaveTime = Now
    End Sub
    ''' <summary>クエスト情報を格納します</summary>
    Public Function BuildReport() As ArrayList
        ' Builds one row per quest in list order, completed ones included. Cells are: 0 target
        ' name plus "の討伐" or "の探索", 1 requester, 2 accepted day, 3 completed day or blank, 4
        ' destination island, 5 quest Id.
        Dim rows As New ArrayList

        For Each quest As QuestEntry In quests
            With quest
                Dim reportRow As New Row(5)


                Dim kind As QuestKind = quest.Kind

                ' The meaning of tmp depends on the kind: an island id for the four hunt kinds, an
                ' item id for both exploration kinds. It feeds the item lookup in the second
                ' Select and the guild island name in the third.
                Dim tmp As Integer

                ' None and Payment match no case here or below, so such a row carries only cells
                ' 2, 3 and 5.
                Select Case kind
                    Case QuestKind.MonsterHunt : tmp = GameData.Progress.GetHomeIslandId(quest.SourceId)
                    Case QuestKind.PirateHunt : tmp = GameData.Progress.GetHomeIslandId(quest.SourceId)
                    Case QuestKind.GuildMonsterHunt : tmp = GameData.Master.GetMonsterHuntIslandId(quest.SourceId)
                    Case QuestKind.GuildPirateHunt : tmp = GameData.Master.GetPirateHuntIslandId(quest.SourceId)
                    Case QuestKind.GuildExploration : tmp = GameData.Master.GetItemSearchItemId(quest.SourceId)
                    Case QuestKind.Exploration : tmp = GameData.Progress.GetRecruitConditionValue(quest.SourceId)
                End Select

                ' Crew hunts take the enemy name straight from TargetId, while guild hunts get it
                ' from the guild's hunt definition through SourceId.
                Select Case kind

                    '討伐
                    Case QuestKind.MonsterHunt
                        Dim record As RecordLine = GameData.Index.GetSeaMonster(quest.TargetId)
                        reportRow.SetCell(0, record.Name & "の討伐")
                        Exit Select
                    Case QuestKind.PirateHunt
                        Dim record As ElevenFieldRecord = GameData.Index.GetPirateShip(quest.TargetId)
                        reportRow.SetCell(0, record.Name & "の討伐")
                        Exit Select
                        '依頼
                    Case QuestKind.GuildMonsterHunt
                        Dim record As RecordLine = GameData.Index.GetSeaMonster(GameData.Master.GetMonsterHuntMonsterId(quest.SourceId))
                        reportRow.SetCell(0, record.Name & "の討伐")
                        Exit Select
                    Case QuestKind.GuildPirateHunt
                        Dim record As ElevenFieldRecord = GameData.Index.GetPirateShip(GameData.Master.GetPirateHuntFleetId(quest.SourceId))
                        reportRow.SetCell(0, record.Name & "の討伐")
                        Exit Select
                        '救助
                    Case QuestKind.Exploration, QuestKind.GuildExploration
                        Dim record As ShipRecord = GameData.Index.GetItem(tmp)
                        reportRow.SetCell(0, record.Name & "の探索")
                        Exit Select

                End Select

                Select Case kind

                    '討伐目的地表示
                    Case QuestKind.GuildMonsterHunt, QuestKind.GuildPirateHunt

                        'ギルドの名前を表示
                        reportRow.SetCell(1, GameData.Master.GetIslandName(tmp) & "ギルド")

                        '目的地がギルドだけの場合表示したいので
                        reportRow.SetCell(4, GameData.Master.GetIslandName(tmp))

                        '大まかな場所を表示

                    Case QuestKind.Exploration, QuestKind.PirateHunt, QuestKind.MonsterHunt


                        ' For crew-requested quests the requester is the crew member named by
                        ' SourceId, and the destination is that member's home island.
                        reportRow.SetCell(1, GameData.Progress.GetCrewName(quest.SourceId))
                        '目的地を省略している場合の処理
                        If quest.SourceId = 100 Then
                            reportRow.SetCell(4, "")

                            'ギルドを表示
                        Else

                            Dim stats As StatBlock = GameData.Progress.GetSailor(quest.SourceId)
                            reportRow.SetCell(4, GameData.Master.GetIslandName(stats.HomeIslandId))
                        End If

                    Case QuestKind.GuildExploration
                        ' Guild exploration resolves the island from the same SourceId twice: once
                        ' as the guild name with "ギルド" and once as the plain destination.
                        reportRow.SetCell(1, GameData.Master.GetIslandName(GameData.Master.GetItemSearchIslandId(quest.SourceId)) & "ギルド")
                        reportRow.SetCell(4, GameData.Master.GetIslandName(GameData.Master.GetItemSearchIslandId(quest.SourceId)))

                End Select
                '期日
                reportRow.SetCell(2, quest.AcceptedTurn & "日")
                '期限
                If quest.CompletedTurn = 0 Then
                    reportRow.SetCell(3, "")
                Else
                    reportRow.SetCell(3, quest.CompletedTurn & "日")
                End If
                reportRow.SetCell(5, quest.Id)
                rows.Add(reportRow)
            End With
        Next

        Return rows
    End Function
    Public Function DescribeEntry(ByVal entryId As Integer) As String
        ' Returns "" when no quest has this Id, when the quest is not an exploration kind, or when
        ' its item id is 0 or less.
        Dim description As String = ""
        For Each quest As QuestEntry In quests
            With quest
                If .Id = entryId Then

                    Dim kind As QuestKind = .Kind

                    '領域名
                    Dim targetId As Integer = 0
                    Dim areaId As Integer = 0
                    Dim record As ShipRecord


                    ' Only the two exploration kinds have an item and a cave. For other kinds
                    ' targetId stays 0, and the check below leaves the loop with the description
                    ' still empty.
                    If kind = QuestKind.Exploration Then
                        '施設のID
                        targetId = GameData.Progress.GetRecruitConditionValue(.SourceId)
                        record = GameData.Index.GetItem(targetId)
                        ' Crew exploration takes its cave from the crew member's recruit data,
                        ' while guild exploration takes the item's own cave through
                        ' GameData.Master.GetItemCaveId.
                        areaId = GameData.Progress.GetRecruitItemCaveId(.SourceId)
                    ElseIf kind = QuestKind.GuildExploration Then
                        '動物のID
                        targetId = GameData.Master.GetItemSearchItemId(.SourceId)
                        record = GameData.Index.GetItem(targetId)
                        'エリアのID
                        areaId = GameData.Master.GetItemCaveId(targetId)
                    End If
                    If targetId <= 0 Then Exit For
                    Dim cave As CaveDefinition = GameData.Index.GetCave(areaId)

                    Dim place As String = ""
                    'エリアの場所
                    place = GameData.Master.GetIslandName(cave.RegionId) & "の" & cave.Name

                    ' Pending quests get a second line through Calc.AppendLine: "(残)" when
                    ' GameData.Player.HasItemEntry is true for the item, otherwise "(追加)".
                    ' Completed quests show only the place.
                    If .CompletedTurn = 0 Then
                        If GameData.Player.HasItemEntry(targetId) Then
                            place = Calc.AppendLine(place, "　(残)")
                        Else
                            place = Calc.AppendLine(place, "　(追加)")
                        End If
                    End If
                    description = place
                    Exit For
                End If
            End With
        Next
        Return description
    End Function

    Public Sub AdvanceTurns(ByVal turns As Integer)

        ' The seed is rerolled once per call, while ProduceGoods runs once per turn. For example,
        ' AdvanceTurns(3) adds 3 to the turn, draws one new seed and runs ProduceGoods three
        ' times. With 0 or fewer turns the loop is skipped, but the counter and the seed still
        ' change.
        turnCounter.AddValue(turns)
        seedCounter.SetValue(Calc.RandomBetween(1, 100))
        For i As Integer = 1 To turns

            '各ギルドのターン
            GameData.Master.ProduceGoods()
        Next
    End Sub

    Public Sub AddMoney(ByVal amount As Integer)
        ' Zero and negative amounts are ignored entirely, so neither GameData.Books.Play nor the
        ' counter change happens; use SubtractMoney to lower the balance.
        If amount > 0 Then
            GameData.Books.Play("お金")
            moneyCounter.AddValue(amount)
        End If
    End Sub
    ''' <summary>
    ''' Mirrors AddMoney: only a positive amount calls GameData.Books.Play and reduces the counter.
    ''' </summary>
    Public Sub SubtractMoney(ByVal amount As Integer)
        If amount > 0 Then
            GameData.Books.Play("お金")
            moneyCounter.Subtract(amount)
        End If
    End Sub
    Public ReadOnly Property Money As Integer
        Get
            Dim result As Integer = moneyCounter.GetValue
            Return result
        End Get
    End Property
    Public ReadOnly Property Turn As Integer
        Get
            Dim result As Integer = turnCounter.GetValue
            Return result
        End Get
    End Property
    Public ReadOnly Property PlayType As Integer
        Get
            Dim result As Integer = playTypeCounter.GetValue
            Return result
        End Get
    End Property
    Public ReadOnly Property PlayerName As String
        Get
            Dim result As String = playerNameText
            Return result
        End Get
    End Property

    ''' <summary>
    ''' StartNewGame sets this to 17 and LoadState sets it from save field 4; the setter writes
    ''' straight to the counter.
    ''' </summary>
    Public Property CurrentIsland As Integer
        Get
            Dim result As Integer = currentIslandCounter.GetValue
            Return result
        End Get
        Set(ByVal value As Integer)

            currentIslandCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' AdvanceTurns and StartNewGame reroll this; the setter lets callers set it directly.
    ''' </summary>
    Public Property Seed As Integer
        Get
            Dim result As Integer = seedCounter.GetValue
            Return result
        End Get
        Set(ByVal value As Integer)

            seedCounter.SetValue(value)
        End Set
    End Property

    ''' <summary>ゲームクリアフラグ</summary>
    Public Property EndingFlag As Boolean
        Get
            ' Only a stored 1 reads as True; any other value, including one loaded from field 7 of
            ' a save, reads as False.
            If endingFlagCounter.GetValue = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)

            If value = True Then
                endingFlagCounter.SetValue(1)
            Else
                endingFlagCounter.SetValue(0)
            End If
        End Set
    End Property

    ''' <summary>指定したエリアで進行中のクエストがあればTrueを返します</summary>
    Public Function HasTargetInArea(ByVal areaToFind As Integer) As Boolean
        ' Looks only at pending quests. For kinds other than the two exploration kinds areaId
        ' stays 0, so asking for area 0 returns True whenever any such pending quest exists.
        Dim found As Boolean = False
        For Each quest As QuestEntry In quests
            With quest
                If .CompletedTurn = 0 Then

                    Dim kind As QuestKind = .Kind

                    '領域名
                    Dim targetId As Integer = 0
                    Dim areaId As Integer = 0


                    If kind = QuestKind.Exploration Then
                        '施設のID
                        areaId = GameData.Progress.GetRecruitItemCaveId(.SourceId)
                    ElseIf kind = QuestKind.GuildExploration Then
                        '動物のID
                        targetId = GameData.Master.GetItemSearchItemId(.SourceId)
                        'エリアのID
                        areaId = GameData.Master.GetItemCaveId(targetId)
                    End If
                    If areaId = areaToFind Then
                        found = True
                        Exit For
                    End If
                End If
            End With
        Next
        Return found
    End Function

    ''' <summary>指定したエリアの討伐or救助クエストのIDを返します > 無ければ0を返します</summary>
    Public Function GetTargetItemInArea(ByVal areaToFind As Integer) As Integer
        ' Returns the item id being searched for, taken from the crew's recruit condition or the
        ' guild's item search, not the quest Id. Returns 0 when no pending exploration quest is in
        ' the area.
        Dim result As Integer = 0
        For Each quest As QuestEntry In quests
            With quest
                If .CompletedTurn = 0 Then

                    Dim kind As QuestKind = .Kind

                    '領域名
                    Dim targetId As Integer = 0
                    Dim areaId As Integer = 0


                    If kind = QuestKind.Exploration Then
                        '施設のID
                        areaId = GameData.Progress.GetRecruitItemCaveId(.SourceId)
                    ElseIf kind = QuestKind.GuildExploration Then
                        '動物のID
                        targetId = GameData.Master.GetItemSearchItemId(.SourceId)
                        'エリアのID
                        areaId = GameData.Master.GetItemCaveId(targetId)
                    End If
                    ' A non-exploration quest can only match here when area 0 is asked for. In
                    ' that case neither branch sets result, but the loop still ends, so 0 is
                    ' returned even if a later exploration quest lies in area 0.
                    If areaId = areaToFind Then
                        If kind = QuestKind.Exploration Then
                            result = GameData.Progress.GetRecruitConditionValue(.SourceId)
                            Exit For
                        ElseIf kind = QuestKind.GuildExploration Then
                            result = GameData.Master.GetItemSearchItemId(.SourceId)
                            Exit For
                        End If
                        Exit For
                    End If
                End If
            End With
        Next
        Return result
    End Function


    Public Function GetEntryKind(ByVal entryId As Integer) As QuestKind
        ' Nothing converts to QuestKind.None (0), which is what callers get for an unknown Id.
        Dim result As QuestKind = Nothing
        For Each quest As QuestEntry In quests
            With quest
                If .Id = entryId Then
                    result = .Kind
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    Public Function GetEntrySourceId(ByVal entryId As Integer) As Integer
        ' Stays 0 when no quest has this Id.
        Dim result As Integer
        For Each quest As QuestEntry In quests
            With quest
                If .Id = entryId Then
                    result = .SourceId
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    Public Function GetEntryEnemyId(ByVal entryId As Integer) As Integer
        Dim enemyId As Integer = 0
        Try
            ' Looks the quest up directly by key instead of scanning. A missing key throws, and
            ' the empty Catch turns that into the default of 0.
            Dim quest As QuestEntry = quests("ID" & entryId)
            With quest
                Dim kind As QuestKind = .Kind

                ' Exploration kinds match no case and keep 0, just as unknown Ids do.
                Select Case kind
                    Case QuestKind.MonsterHunt
                        enemyId = .TargetId
                    Case QuestKind.PirateHunt
                        enemyId = .TargetId
                    Case QuestKind.GuildMonsterHunt
                        enemyId = GameData.Master.GetMonsterHuntMonsterId(.SourceId)

                    Case QuestKind.GuildPirateHunt
                        enemyId = GameData.Master.GetPirateHuntFleetId(.SourceId)
                End Select

            End With
            '存在しないIDはnothingだからエラーになる
        Catch ex As Exception
        End Try
        Return enemyId
    End Function


    ''' <summary>
    ''' Lists the pending hunt quests owned by one island's guild. Each row holds cell 0 fixed at 0,
    ''' cell 1 the enemy name with "の討伐", cell 2 the guild or crew requester, and cell 3 the quest
    ''' Id.
    ''' </summary>
    Public Function BuildGuildReport(ByVal guildId As Integer) As ArrayList
        Dim result As New ArrayList

        For Each quest As QuestEntry In quests
            With quest
                If .CompletedTurn = 0 Then
                    Dim kind As QuestKind = .Kind
                    ' A crew hunt belongs to the crew member's home island, and a guild hunt
                    ' belongs to the island in its hunt definition.
                    Dim ownerGuild As Integer
                    Select Case kind
                        Case QuestKind.MonsterHunt
                            ownerGuild = GameData.Progress.GetHomeIslandId(.SourceId)
                        Case QuestKind.PirateHunt
                            ownerGuild = GameData.Progress.GetHomeIslandId(.SourceId)
                        Case QuestKind.GuildMonsterHunt
                            ownerGuild = GameData.Master.GetMonsterHuntIslandId(.SourceId)
                        Case QuestKind.GuildPirateHunt
                            ownerGuild = GameData.Master.GetPirateHuntIslandId(.SourceId)
                    End Select
                    If ownerGuild = guildId Then
                        Dim reportRow As New Row(3)
                        reportRow.SetCell(0, 0)
                        Select Case kind
                            Case QuestKind.MonsterHunt
                                Dim record As RecordLine = GameData.Index.GetSeaMonster(.TargetId)
                                reportRow.SetCell(1, record.Name & "の討伐")
                                Exit Select
                            Case QuestKind.PirateHunt
                                Dim record As ElevenFieldRecord = GameData.Index.GetPirateShip(.TargetId)
                                reportRow.SetCell(1, record.Name & "の討伐")
                                Exit Select

                            Case QuestKind.GuildMonsterHunt
                                Dim record As RecordLine = GameData.Index.GetSeaMonster(GameData.Master.GetMonsterHuntMonsterId(.SourceId))
                                reportRow.SetCell(1, record.Name & "の討伐")
                                Exit Select
                            Case QuestKind.GuildPirateHunt
                                Dim record As ElevenFieldRecord = GameData.Index.GetPirateShip(GameData.Master.GetPirateHuntFleetId(.SourceId))
                                reportRow.SetCell(1, record.Name & "の討伐")
                                Exit Select
                        End Select

                        ' Only the four hunt kinds reach a Case that adds the row, so exploration
                        ' quests never appear even when ownerGuild matches.
                        Select Case kind
                            '目的地がギルドの場合ギルドの情報を渡す
                            Case QuestKind.GuildMonsterHunt, QuestKind.GuildPirateHunt


                                reportRow.SetCell(2, GameData.Master.GetIslandName(guildId) & "ギルド")

                                reportRow.SetCell(3, .Id)

                                result.Add(reportRow)

                            Case QuestKind.PirateHunt, QuestKind.MonsterHunt

                                reportRow.SetCell(2, GameData.Progress.GetCrewName(.SourceId))

                                reportRow.SetCell(3, .Id)

                                result.Add(reportRow)

                        End Select

                    End If

                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' Checks only the crew-requested kinds and ignores completion, so a finished quest from this
    ''' crew member still returns True.
    ''' </summary>
    Public Function HasEntryFromSource(ByVal sourceId As Integer) As Boolean
        Dim found As Boolean = False
        For Each quest As QuestEntry In quests
            With quest
                Select Case .Kind
                    Case QuestKind.Exploration, QuestKind.PirateHunt, QuestKind.MonsterHunt
                        If .SourceId = sourceId Then
                            found = True
                            Exit For
                        End If

                End Select

            End With
        Next
        Return found
    End Function

    ''' <summary>指定した情報が進行中のクエストにあればTrueを返します</summary>
    Public Function HasPendingEntry(ByVal kind As QuestKind, ByVal sourceId As Integer, ByVal targetId As Integer) As Boolean
        ' Needs an exact match on kind, source and target, plus CompletedTurn 0.
        Dim found As Boolean = False
        For Each quest As QuestEntry In quests
            With quest
                If .Kind = kind AndAlso .SourceId = sourceId AndAlso .TargetId = targetId AndAlso .CompletedTurn = 0 Then
                    found = True
                    Exit For
                End If

            End With
        Next
        Return found
    End Function

    Public Function HasCompletedEntry(ByVal kind As QuestKind, ByVal sourceId As Integer, ByVal targetId As Integer) As Boolean
        ' Only the first quest that matches the triple is examined. If that quest is pending, the
        ' loop exits with False even when a later duplicate is complete.
        Dim found As Boolean = False
        For Each quest As QuestEntry In quests
            With quest

                If .Kind = kind AndAlso .SourceId = sourceId AndAlso .TargetId = targetId Then
                    If .CompletedTurn > 0 Then
                        found = True
                        Exit For
                    Else
                        Exit For
                    End If
                End If

            End With
        Next
        Return found
    End Function


    Public Sub AddEntry(ByVal kind As QuestKind, ByVal sourceId As Integer, ByVal targetId As Integer)
        ' The Id is Count + 1, so quests added in order get 1, 2, 3 and the keys "ID1", "ID2",
        ' "ID3". The same "ID" string is passed to the QuestEntry constructor.
        Dim newEntry As QuestEntry = New QuestEntry("ID" & quests.Count + 1)

        With newEntry

            .Id = quests.Count + 1
            .Kind = kind
            .SourceId = sourceId
            .TargetId = targetId
            ' Records the current turn as the accepted day that BuildReport shows in cell 2.
            .AcceptedTurn = turnCounter.GetValue
        End With

        quests.Add(newEntry, "ID" & newEntry.Id)
    End Sub

    ''' <summary>iD指定</summary>
    Public Sub CompleteEntry(ByVal kind As QuestKind, ByVal sourceId As Integer, ByVal targetId As Integer)
        ' Completes only the first pending quest that matches the triple; calling again completes
        ' the next pending duplicate, if there is one.
        For Each quest As QuestEntry In quests
            With quest

                If .Kind = kind AndAlso .SourceId = sourceId AndAlso .TargetId = targetId AndAlso .CompletedTurn = 0 Then
                    .CompletedTurn = turnCounter.GetValue
                    Exit For
                End If
            End With
        Next


    End Sub

    ''' <summary>クエストのIDの形で指定</summary>
    Public Sub CompleteEntry(ByVal entryId As Integer)
        ' Unlike the triple overload, this does not check CompletedTurn, so it overwrites an
        ' earlier completion day with the current turn.
        For Each quest As QuestEntry In quests
            With quest
                If .Id = entryId Then
                    .CompletedTurn = turnCounter.GetValue
                    Exit For
                End If
            End With
        Next

    End Sub

    Public Sub StartNewGame(ByVal name As String, ByVal playMode As Integer, ByVal option1 As Integer, ByVal option2 As Integer)
        ' ResetState must come first. Every counter is then set explicitly because ResetState
        ' leaves them untouched; a fresh game starts with 3000 money on turn 1 at island 17.
        ResetState()
        playerNameText = name
        moneyCounter.SetValue(3000)
        turnCounter.SetValue(1)
        playTypeCounter.SetValue(playMode)
        currentIslandCounter.SetValue(17)
        seedCounter.SetValue(Calc.RandomBetween(1, 100))
        playClock.Reset()
        endingFlagCounter.SetValue(0)
        extraCounter1.SetValue(option1)
        extraCounter2.SetValue(option2)
    End Sub

    ''' <summary>終了されてないクエスト,を出来た順に終わらせるべし</summary>
    Public Sub CompleteGuildEntries()
        ' Only GuildExploration quests are touched. When the item record looked up for the quest
        ' has Id 342, the quest's CompletedTurn becomes the current turn, with no check of an
        ' earlier value.
        For Each quest As QuestEntry In quests
            With quest
                Dim kind As QuestKind = .Kind
                Dim targetId As Integer

                '領域名

                Select Case kind
                    Case QuestKind.GuildExploration
                        targetId = GameData.Master.GetItemSearchItemId(.SourceId)
                End Select
                '動物救助,指名手配
                Select Case kind
                    Case QuestKind.GuildExploration
                        Dim record As ShipRecord = GameData.Index.GetItem(targetId)

                        '前の部屋のキーが表示されている場合救助は終了している
                        If record.Id = 342 Then
                            '救助が終了している場合
                            .CompletedTurn = turnCounter.GetValue
                            Continue For

                        End If

                End Select

            End With
        Next
    End Sub
    Public Sub LoadState(ByVal data As String)
        ' The field order matches Serialize: 0 money, 1 turn, 2 play type, 3 name, 4 island, 5
        ' seed, 6 clock text, 7 ending flag, 8 quests joined by ":", 9 and 10 extra counters. With
        ' fewer than 8 fields, an index access throws.
        Dim parts() As String = data.Split("/")

        ' Emptying the quests before the saved ones are added back means loading over an existing
        ' game does not repeat keys.
        ResetState()

        moneyCounter.SetValue(CInt(parts(0)))
        turnCounter.SetValue(CInt(parts(1)))
        playTypeCounter.SetValue(CInt(parts(2)))
        playerNameText = parts(3)
        currentIslandCounter.SetValue(CInt(parts(4)))
        seedCounter.SetValue(CInt(parts(5)))
        playClock.Restore(parts(6))
        endingFlagCounter.SetValue(CInt(parts(7)))

        If parts.Length >= 9 Then

            Dim entries() As String = parts(8).Split(":")
            For i As Integer = 0 To entries.Length - 1
                ' Empty pieces are skipped, such as a blank field 8 from a save with no quests.
                If entries(i) = "" Then Continue For
                Dim handle As String = ""
                ' The Collection key is built from the Id the entry holds after being built from
                ' its text.
                Dim loadedEntry As QuestEntry = New QuestEntry(handle, entries(i))

                quests.Add(loadedEntry, "ID" & loadedEntry.Id)
            Next


        End If
        '修正でふえた
        '旧バージョンの場合はこれは実行されない
        If parts.Length > 9 Then
            ' A save with exactly 9 fields leaves both extra counters at the values they had
            ' before loading, since ResetState does not clear them.
            extraCounter1.SetValue(CInt(parts(9)))
            extraCounter2.SetValue(CInt(parts(10)))
        End If
    End Sub
    Public Function BuildStatusLine() As String
        ' Ten fields joined by a backslash: name, play type, turn, money, island,
        ' GameData.Progress.CountJoined, GameData.Player.GetEntryCount, current time, total play
        ' time, and the major.minor assembly version.
        Dim fields(9) As String

        Dim executingAssembly As System.Reflection.Assembly
        executingAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        '「aaa.exe」が生成されたバージョンを表示する
        Dim assemblyVersion As System.Version = executingAssembly.GetName().Version

        fields(0) = playerNameText
        fields(1) = playTypeCounter.GetValue
        fields(2) = turnCounter.GetValue
        fields(3) = moneyCounter.GetValue
        fields(4) = currentIslandCounter.GetValue
        fields(5) = GameData.Progress.CountJoined
        fields(6) = GameData.Player.GetEntryCount
        fields(7) = Now.ToString("yyyy/MM/dd HH:mm:ss")
        ' Adds the seconds since lastSaveTime to playClock. For example, a call 90 seconds after
        ' the last one adds 90, and a call 30 seconds later adds only 30.
        fields(8) = playClock.AddAndFormat(DateDiff(DateInterval.Second, lastSaveTime, Now))

        fields(9) = assemblyVersion.Major & "." & assemblyVersion.Minor

        Dim result As String = String.Join("\", fields)
        ' Resetting after the line is built keeps the next call from counting the same interval
        ' again.
        lastSaveTime = Now
        Return result
    End Function
    ''' <summary>クエストを文字列で返します</summary>
    Public Function Serialize() As String
        ' Always writes eleven fields, so LoadState's checks for at least 9 and for more than 9
        ' parts both pass on this output.
        Dim fields(10) As String
        fields(0) = moneyCounter.GetValue
        fields(1) = turnCounter.GetValue
        fields(2) = playTypeCounter.GetValue
        fields(3) = playerNameText
        fields(4) = currentIslandCounter.GetValue
        fields(5) = seedCounter.GetValue
        fields(6) = playClock.SaveText
        fields(7) = endingFlagCounter.GetValue
        ' Each quest adds its text plus ":", and Calc.TrimLastChar then removes the final
        ' character; for example, quests "a" and "b" build "a:b:", which becomes "a:b".
        For Each quest As QuestEntry In quests
            fields(8) = fields(8) & quest.Serialize & ":"
        Next
        fields(8) = Calc.TrimLastChar(fields(8))

        fields(9) = extraCounter1.GetValue
        fields(10) = extraCounter2.GetValue
        Dim result As String = Join(fields, "/")
        Return result
    End Function
    ''' <summary>
    ''' Every counter gets the same first argument and its own key name, except the two extra
    ''' counters, whose name is empty. Only money gets a Maximum.
    ''' </summary>
    Sub New()
        moneyCounter = New Counter("王国見聞録", 0, "money")
        turnCounter = New Counter("王国見聞録", 0, "Turn")
        playTypeCounter = New Counter("王国見聞録", 0, "PlayType")
        currentIslandCounter = New Counter("王国見聞録", 0, "CurrentIsland")
        seedCounter = New Counter("王国見聞録", 0, "Seed")
        moneyCounter.Maximum = 99999999
        playClock = New PlayTimer()
        endingFlagCounter = New Counter("王国見聞録", 0, "EndingFLG")
        extraCounter1 = New Counter("王国見聞録", 0, "")
        extraCounter2 = New Counter("王国見聞録", 0, "")
    End Sub

    ''' <summary>
    ''' None is what GetEntryKind returns for an unknown Id. No Select Case in this class has a case
    ''' for Payment.
    ''' </summary>
    Public Enum QuestKind As Integer
        None = 0
        Payment = 1
        Exploration = 2
        PirateHunt = 3
        MonsterHunt = 4
        GuildExploration = 5
        GuildMonsterHunt = 6
        GuildPirateHunt = 7
    End Enum
End Class
