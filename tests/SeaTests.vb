Imports System.Reflection

''' <summary>
''' The sea map from the town menu, the voyage, the quest battle from the port and the
''' naval battle, run through MainForm's and PortController's joining behind the trial check
''' (TestStart). The dice are fixed (Calc's shared Random) so each run takes the same course.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class SeaTests
    Private form As MainForm
    Private port As PortController
    Private WithEvents helper As Timer
    Private WithEvents player As Timer
    Private keepDice As Random

    ' What the player does in a naval battle: the command button to press (-1: none) and the
    ' stratagem to pick from the list; how the battles ended ("mode:won").
    Private command As Integer = -1
    Private tactic As Integer = 1
    Private pressing As Boolean
    Private trialEnded As Boolean
    Private ended As New List(Of String)

    ''' <summary>Dice that always roll the highest (or the lowest) value RandomBetween allows.</summary>
    Friend Class FixedDice
        Inherits Random
        Private ReadOnly high As Boolean
        Private ReadOnly lowAt As Integer
        Private rolls250 As Integer
        ''' <summary>lowAt &gt; 0: the lowAt-th roll of RandomBetween(1, 250) (the voyage's monster roll) is 1.</summary>
        Public Sub New(ByVal high As Boolean, Optional ByVal lowAt As Integer = 0)
            Me.high = high
            Me.lowAt = lowAt
        End Sub
        Public Overrides Function [Next](ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
            If minValue = 1 AndAlso maxValue = 251 Then
                rolls250 += 1
                If rolls250 = lowAt Then Return minValue
            End If
            Return If(high, maxValue - 1, minValue)
        End Function
    End Class

    Friend Shared ReadOnly DiceField As FieldInfo = GetType(Calc).GetField("shared乱数", BindingFlags.NonPublic Or BindingFlags.Static)

    <SetUp>
    Public Sub StartAtPort()
        keepDice = DirectCast(DiceField.GetValue(Nothing), Random)
        form = TestStart.Begin()
        TestStart.NewGame(form)
        port = DirectCast(TestStart.Field(form, "cCity"), PortController)
        ' Battles and voyages wait in DoEvents loops for dialogs and clicks: these timers answer
        ' the dialogs and press the battle's commands (two, as a busy timer does not tick again).
        helper = New Timer With {.Interval = 50}
        helper.Start()
        player = New Timer With {.Interval = 50}
        player.Start()
        command = -1 : tactic = 1 : ended.Clear() : trialEnded = False
        AddHandler Naval().BattleEnded, Sub(mode As Integer, won As Boolean) ended.Add(mode & ":" & won)
    End Sub

    <TearDown>
    Public Sub CloseForm()
        helper.Stop()
        helper.Dispose()
        player.Stop()
        player.Dispose()
        DiceField.SetValue(Nothing, keepDice)
        TestStart.Finish(form)
        form = Nothing
    End Sub

    ' ---- the player's hands ----

    Private Sub Dice(ByVal high As Boolean, Optional ByVal lowAt As Integer = 0)
        DiceField.SetValue(Nothing, New FixedDice(high, lowAt))
    End Sub

    Private Function Sea() As SeaMapPanel
        Return DirectCast(TestStart.Field(port, "cVoyage"), SeaMapPanel)
    End Function

    Private Function Naval() As NavalBattleScreen
        Return DirectCast(TestStart.Field(form, "cNavalBattle"), NavalBattleScreen)
    End Function

    Private Function Commands() As ActionButton()
        Return DirectCast(TestStart.Field(Naval(), "myCommandButtons"), ActionButton())
    End Function

    Private Sub OpenSeaMap()
        TestStart.CallPrivate(TestStart.Field(port, "cPort"), "TownMenu_CmdClick", "出航")
        Application.DoEvents()
    End Sub

    Private Shared Sub Press(ByVal button As Control)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, button.Width \ 2, button.Height \ 2, 0)
        TestStart.CallPrivate(button, "OnMouseDown", e)
        TestStart.CallPrivate(button, "OnMouseUp", e)
        Application.DoEvents()
    End Sub

    Private Shared Sub PickRow(ByVal lst As ItemListBox, ByVal i As Integer)
        For y As Integer = 0 To lst.Height - 1
            If CInt(TestStart.CallPrivate(lst, "RowAt", New Point(30, y))) = i Then
                Dim e As New MouseEventArgs(MouseButtons.Left, 1, 30, y, 0)
                TestStart.CallPrivate(lst, "OnMouseDown", e)
                TestStart.CallPrivate(lst, "OnMouseUp", e)
                Application.DoEvents()
                Exit Sub
            End If
        Next
        Assert.Fail("row " & i & " not shown")
    End Sub

    Private Function TownEnabled() As Boolean
        Return DirectCast(TestStart.Field(TestStart.Field(port, "cPort"), "Disp"), PictureBox).Enabled
    End Function

    ''' <summary>A crew member joins, so sailing costs wages.</summary>
    Private Shared Sub JoinPaidMember()
        For Each c As CrewEntry In DirectCast(TestStart.Field(GameData.Progress, "crew"), IEnumerable)
            GameData.Progress.MarkAsJoined(c.CrewId)
            If GameData.Progress.SumJoinedWages() > 0 Then Exit For
        Next
    End Sub

    ''' <summary>The island the current island has the shortest route to.</summary>
    Private Shared Function NearestIsland() As Integer
        Dim here As Integer = GameData.Text.CurrentIsland
        Dim best As Integer = 0, bestLength As Double = Double.MaxValue
        For Each isl As ExtendedRecord In GameData.Index.GetIslands()
            If isl.Id = here Then Continue For
            Dim a As Integer = Math.Min(here, isl.Id), b As Integer = Math.Max(here, isl.Id)
            Dim length As Double = 0, last As Point = Nothing, first As Boolean = True
            For Each m As MetricSet In GameData.Index.GetRouteWaypoints()
                If m.LowerIslandId = a AndAlso m.HigherIslandId = b Then
                    If Not first Then length += Math.Sqrt((m.MapX - last.X) ^ 2 + (m.MapY - last.Y) ^ 2)
                    last = New Point(m.MapX, m.MapY) : first = False
                End If
            Next
            If Not first AndAlso length < bestLength Then best = isl.Id : bestLength = length
        Next
        Return best
    End Function

    ''' <summary>The naval battle's dialogs: in the stratagem list the row of `tactic`, then はい.</summary>
    Private Sub helper_Tick(sender As Object, e As EventArgs) Handles helper.Tick
        If form Is Nothing Then Exit Sub
        For Each f As Form In Application.OpenForms
            If TypeOf f Is TrialEndForm Then
                trialEnded = True
                DirectCast(TestStart.Field(f, "Button1"), Button).PerformClick()
                Exit Sub
            End If
        Next
        Dim dialog As Object = TestStart.Field(Naval(), "cMSG")
        If dialog Is Nothing Then Exit Sub
        Dim view As PictureBox = DirectCast(TestStart.Field(dialog, "view"), PictureBox)
        If view Is Nothing OrElse Not view.Visible Then Exit Sub
        Dim rows As ItemListBox = DirectCast(TestStart.Field(dialog, "list"), ItemListBox)
        If rows IsNot Nothing AndAlso rows.SelectedRow < 0 Then
            For i As Integer = 0 To rows.LastIndex
                If rows.GetValue(i, "ID") = CStr(tactic) Then PickRow(rows, i) : Exit For
            Next
        End If
        Press(DirectCast(TestStart.Field(dialog, "okButton"), ActionButton))
    End Sub

    ''' <summary>While the naval battle waits for the player, presses `command`.</summary>
    Private Sub player_Tick(sender As Object, e As EventArgs) Handles player.Tick
        If form Is Nothing OrElse command < 0 OrElse pressing Then Exit Sub
        Dim disp As PictureBox = DirectCast(TestStart.Field(Naval(), "Disp"), PictureBox)
        If TestStart.Field(Naval(), "cMSG") IsNot Nothing OrElse Not disp.Enabled OrElse form.Controls.GetChildIndex(disp) <> 0 Then Exit Sub
        pressing = True
        Try
            Press(Commands()(command))
        Finally
            pressing = False
        End Try
    End Sub

    ''' <summary>Pumps messages until the naval battle has ended count times.</summary>
    Private Sub WaitForBattles(ByVal count As Integer)
        Dim until As Date = Now.AddSeconds(60)
        Do While ended.Count < count AndAlso Now < until
            Threading.Thread.Sleep(10)
            Application.DoEvents()
        Loop
        Assert.That(ended.Count, [Is].EqualTo(count), "the battle did not end")
        Application.DoEvents()
    End Sub

    ' ---- sea map ----
    <Test>
    Public Sub SailRefusedWithoutCrewOrWagesThenHoverAndClickSailToTheIsland()
        Dim stats As PlayerStats = GameData.CurrentVoyage.GetShipStats()
        Dim ship As ProfileRecord = GameData.Index.GetShipType(stats.ShipTypeId)
        Dim crew As Integer = stats.Crew
        Dim ports() As ActionButton = DirectCast(TestStart.Field(Sea(), "menuButtons"), ActionButton())
        Dim map As PictureBox = DirectCast(TestStart.Field(Sea(), "cMap"), PictureBox)

        ' Fewer sailors than the ship needs: 出航 stays a label and its click does nothing.
        stats.Crew = ship.RequiredCrew - 1
        OpenSeaMap()
        Assert.That(ports(0).Active, [Is].False)
        Press(ports(0))
        Assert.That(map.Visible, [Is].False)
        Press(DirectCast(TestStart.Field(Sea(), "cPort"), ActionButton))
        Assert.That(TownEnabled(), [Is].True)

        ' Enough sailors but one エニス short of the wages: refused the same way.
        stats.Crew = crew
        JoinPaidMember()
        Dim wages As Integer = GameData.Progress.SumJoinedWages()
        GameData.Text.SubtractMoney(GameData.Text.Money - wages + 1)
        OpenSeaMap()
        Assert.That(ports(0).Active, [Is].False)
        Press(DirectCast(TestStart.Field(Sea(), "cPort"), ActionButton))

        ' Sailors and the wages: the island map opens; 戻る closes it.
        GameData.Text.AddMoney(1)
        OpenSeaMap()
        Assert.That(ports(0).Active, [Is].True)
        Press(ports(0))
        Assert.That(map.Visible, [Is].True)
        Press(DirectCast(TestStart.Field(Sea(), "cCancel"), ActionButton))
        Assert.That(map.Visible, [Is].False)
        Press(ports(0))

        ' Hovering an island (its colour on the chart) picks it; the click sails there.
        Dim target As Integer = NearestIsland()
        Dim isl As ExtendedRecord = GameData.Index.GetIsland(target)
        TestStart.CallPrivate(map, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, isl.MapX \ 10, isl.MapY \ 10, 0))
        Assert.That(TestStart.Field(Sea(), "hoveredIslandId"), [Is].EqualTo(target))
        ' A press dragged off the chart's edge reads no colour outside it and keeps the pick.
        TestStart.CallPrivate(map, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, -5, map.Height + 5, 0))
        Assert.That(TestStart.Field(Sea(), "hoveredIslandId"), [Is].EqualTo(target))
        Dice(True)
        TestStart.CallPrivate(map, "OnClick", EventArgs.Empty)
        Application.DoEvents()
        Assert.That(GameData.Text.CurrentIsland, [Is].EqualTo(target))
        Assert.That(TownEnabled(), [Is].True)
    End Sub

    ' ---- voyage ----
    <Test>
    Public Sub VoyageMeetsAMonsterFleesAndArrivesWithDaysFoodAndWages()
        JoinPaidMember()
        Dim wages As Integer = GameData.Progress.SumJoinedWages()
        Assert.That(wages, [Is].GreaterThan(0))
        Dim stats As PlayerStats = GameData.CurrentVoyage.GetShipStats()
        Dim ship As ProfileRecord = GameData.Index.GetShipType(stats.ShipTypeId)
        Dim start As ExtendedRecord = GameData.Index.GetIsland(GameData.Text.CurrentIsland)
        Dim money As Integer = GameData.Text.Money, turn As Integer = GameData.Text.Turn
        Dim target As Integer = NearestIsland()
        Dim voyage As VoyageView = DirectCast(TestStart.Field(form, "cJouney"), VoyageView)
        Dim met As Integer = 0
        AddHandler voyage.MonsterEncountered, Sub(id As Integer) met = id

        ' The 20th fed pass meets a monster (the earliest the code allows); the player flees (計略 → 逃走).
        Dice(True, 20)
        command = 3 : tactic = 1
        TestStart.Raise(port, "IslandVisited", target)
        Application.DoEvents()

        Assert.That(met, [Is].GreaterThan(0))
        Assert.That(ended, [Is].EqualTo({"2:False"}))
        ' the monster's first move is chosen as the battle starts: high dice make it charge, so the first flight fails
        Assert.That(DirectCast(TestStart.Field(Naval(), "myFleeCount"), Counter).GetValue(), [Is].GreaterThan(0))
        Assert.That(GameData.Text.CurrentIsland, [Is].EqualTo(target))
        Dim days As Integer = GameData.Text.Turn - turn
        Assert.That(days, [Is].GreaterThan(0))
        ' food: full stores less a day's ration (crew \ 10 + 1 without the galley) for each day
        Assert.That(stats.HasGalley, [Is].False)
        Dim perDay As Integer = (stats.Crew + stats.InjuredCrew) \ 10 + 1
        Assert.That(TestStart.Field(voyage, "food"), [Is].EqualTo(stats.FoodRooms * ship.FoodPerRoom - days * perDay))
        Assert.That(GameData.Text.Money, [Is].EqualTo(money - wages))
        Dim log() As String = DirectCast(TestStart.Field(voyage, "messages"), String())
        Assert.That(log, Has.Member(start.Name & "を出航しました"))
        Assert.That(log, Has.Member("モンスターと遭遇しました"))
        Assert.That(TownEnabled(), [Is].True)

        ' A ship lost on the very spot of an island is placed at that island.
        For Each isl As ExtendedRecord In GameData.Index.GetIslands()
            Assert.That(TestStart.CallPrivate(voyage, "FindNearestIsland", New Point(isl.MapX, isl.MapY)), [Is].EqualTo(isl.Id))
            Exit For
        Next
    End Sub

    ' ---- quest battle ----
    ''' <summary>Takes a guild monster request as the guild does; returns the port's request count.</summary>
    Private Shared Function TakeMonsterRequest() As Integer
        Dim open As Boolean, stone As Integer
        Dim level As Integer = GameData.Master.GetMonsterHuntLevel(GameData.Text.CurrentIsland, open)
        GameData.Master.GetMonsterHuntTarget(GameData.Text.CurrentIsland, level, stone)
        GameData.Text.AddEntry(GameState.QuestKind.GuildMonsterHunt, stone, 0)
        GameData.Master.AcceptMonsterHunt(stone)
        Return GameData.Text.BuildGuildReport(GameData.Text.CurrentIsland).Count
    End Function

    ''' <summary>出航 → 討伐依頼 → the first request → 決定, then the battle runs to its end.</summary>
    Private Sub FightFirstRequest()
        OpenSeaMap()
        Dim ports() As ActionButton = DirectCast(TestStart.Field(Sea(), "menuButtons"), ActionButton())
        Assert.That(ports(1).Active, [Is].True)
        Press(ports(1))
        Dim list As ItemListBox = DirectCast(TestStart.Field(Sea(), "cList"), ItemListBox)
        Assert.That(list.Visible, [Is].True)
        PickRow(list, 0)
        Press(DirectCast(TestStart.Field(Sea(), "cCMD"), ActionButton))
        WaitForBattles(1)
    End Sub

    <Test>
    Public Sub QuestBattleFromThePortIsWonTheQuestEndsAndTheDayAdvances()
        Dim requests As Integer = TakeMonsterRequest()
        Assert.That(requests, [Is].GreaterThan(0))
        ' A big crew wins by boarding once the monster comes close.
        GameData.CurrentVoyage.GetShipStats().Crew = 200
        Dim turn As Integer = GameData.Text.Turn

        Dice(True)
        command = 0
        FightFirstRequest()

        Assert.That(ended, [Is].EqualTo({"1:True"}))
        Assert.That(GameData.Text.BuildGuildReport(GameData.Text.CurrentIsland).Count, [Is].EqualTo(requests - 1))
        Assert.That(GameData.Text.Turn, [Is].EqualTo(turn + 1))
        Assert.That(DirectCast(TestStart.Field(Sea(), "menuButtons"), ActionButton())(0).Visible, [Is].True)
        Assert.That(trialEnded, [Is].False)
    End Sub

    <Test>
    Public Sub QuestBattleOnTheTrialsLastDayEndsTheTrialAtTheTitle()
        TakeMonsterRequest()
        DirectCast(TestStart.Field(GameData.Text, "turnCounter"), Counter).SetValue(GameData.Index.GetStoredCount())
        command = 3 : tactic = 1    ' 計略 → 逃走
        FightFirstRequest()

        Assert.That(ended, [Is].EqualTo({"1:False"}))
        Assert.That(GameData.Text.Turn, [Is].GreaterThan(GameData.Index.GetStoredCount()))
        Assert.That(trialEnded, [Is].True)
        Dim title As PictureBox = DirectCast(TestStart.Field(TestStart.Field(form, "cTitle"), "Disp"), PictureBox)
        Assert.That(form.Controls.GetChildIndex(title), [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub QuestBattleFailedIntimidationLetsTheMonsterChargeIntoTheBoarders()
        TakeMonsterRequest()
        Dim stats As PlayerStats = GameData.CurrentVoyage.GetShipStats()
        stats.HasWorkshop = True    ' the room that allows 威嚇
        stats.Crew = 200
        ' high dice: 威嚇 fails, the monster charges and meets the boarders until it is beaten
        Dice(True)
        command = 3 : tactic = 12   ' 計略 → 威嚇
        FightFirstRequest()
        Assert.That(ended, [Is].EqualTo({"1:True"}))
    End Sub

    ' ---- pirate battle ----
    <Test>
    Public Sub PirateTruceRefusedTakesOnlyTheSumItNames()
        Dim strategist As Integer = 0
        For Each c As CrewEntry In DirectCast(TestStart.Field(GameData.Progress, "crew"), IEnumerable)
            strategist = c.CrewId : Exit For
        Next
        GameData.Progress.MarkAsJoined(strategist)
        GameData.Progress.AssignRole(strategist, PartyRoster.ShipRole.Strategist)   ' the role that allows 停戦交渉
        Dim money As Integer = GameData.Text.Money

        TestStart.Raise(port, "PirateEncountered", 1)
        ' high dice: a demand beyond the player's money, and the talks fail
        Dice(True)
        Dim demand As Integer = CInt(TestStart.CallPrivate(Naval(), "GetTruceCost"))
        Assert.That(demand, [Is].GreaterThan(money))
        command = 3 : tactic = 4    ' 計略 → 停戦交渉
        Dim until As Date = Now.AddSeconds(30)
        Do While GameData.Text.Money = money AndAlso Now < until
            Threading.Thread.Sleep(10)
            Application.DoEvents()
        Loop
        command = -1
        Assert.That(GameData.Text.Money, [Is].EqualTo(money - CInt(demand / 10)))
    End Sub

    <Test>
    Public Sub PirateBattleFalseSurrenderFiresOnceAndWithoutSailorsIsLost()
        Dim stats As PlayerStats = GameData.CurrentVoyage.GetShipStats()
        stats.HasWorkshop = True      ' the room that allows the one-use stratagems
        stats.Crew = 0         ' no able sailors: no boarding, and the battle is lost
        Dim shells As Integer = stats.Shots
        Dim turn As Integer = GameData.Text.Turn

        TestStart.Raise(port, "PirateEncountered", 1)
        Assert.That(Commands()(0).Active, [Is].False)
        Assert.That(Commands()(1).Active, [Is].True)
        Dim tactics As New List(Of String)
        For Each r As Row In DirectCast(TestStart.CallPrivate(Naval(), "GetTacticList"), ArrayList)
            tactics.Add(r.Cell(6))
        Next
        Assert.That(tactics, Has.Member("7"))

        Dice(True)
        command = 3 : tactic = 7    ' 計略 → 偽りの白旗: our guns fire while they board
        WaitForBattles(1)

        Assert.That(ended, [Is].EqualTo({"1:False"}))
        Assert.That(stats.Shots, [Is].LessThan(shells))
        Dim uses() As Counter = DirectCast(TestStart.Field(Naval(), "myTacticUses"), Counter())
        Assert.That(uses(2).GetValue(), [Is].EqualTo(0))
        ' the ship is lost with the battle, and the day advances
        Assert.That(GameData.CurrentVoyage.GetShipStats().ShipTypeId, [Is].EqualTo(0))
        Assert.That(GameData.Text.Turn, [Is].EqualTo(turn + 1))
    End Sub

End Class
