Imports System.Reflection

''' <summary>
''' A cave expedition and the trial gate after it: from the town menu ("洞窟探検"), exploring by keys,
''' a party battle, the stairs out and the loot, all through MainForm's and PortController's
''' joining, behind the trial check (TestStart).
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class CaveTests
    ''' <summary>
    ''' form and port are replaced in every SetUp, so each test starts from its own new game.
    ''' </summary>
    Private form As MainForm
    Private port As PortController
    Private WithEvents helper As Timer

    <SetUp>
    Public Sub StartAtPort()
        ' Each test starts from TestStart's new game and reads the port controller from MainForm's
        ' cCity field.
        form = TestStart.Begin()
        TestStart.NewGame(form)
        port = DirectCast(TestStart.Field(form, "cCity"), PortController)
        ' The cave waits in DoEvents loops for its dialogs and for the battle's target arrows:
        ' this timer plays the player's part there (OK on dialogs, the mouse on an enemy).
        helper = New Timer With {.Interval = 50}
        ' The timer ticks for the whole test. Its Tick runs whenever the code under test pumps
        ' messages with DoEvents, which is when dialogs and target arrows wait for input.
        helper.Start()
    End Sub

    <TearDown>
    Public Sub CloseForm()
        ' The timer is stopped before the form is finished, so a late Tick does not reach into a
        ' closed form.
        helper.Stop()
        helper.Dispose()
        TestStart.Finish(form)
        form = Nothing
    End Sub

    ' ---- the player's hands ----

    Private Shared Sub Press(button As Control)
        ' A left click at the control's centre, sent as a press and a release. The message queue
        ' is then pumped so work queued by the click runs before the test continues.
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, button.Width \ 2, button.Height \ 2, 0)
        TestStart.CallPrivate(button, "OnMouseDown", e)
        TestStart.CallPrivate(button, "OnMouseUp", e)
        Application.DoEvents()
    End Sub

    Private Sub Key(k As Keys)
        ' Keys go straight to MainForm's key_down handler, with the form as sender.
        TestStart.CallPrivate(form, "key_down", form, New KeyEventArgs(k))
        Application.DoEvents()
    End Sub

    Private Sub helper_Tick(sender As Object, e As EventArgs) Handles helper.Tick
        ' an open cave dialog: OK
        Dim cave As Object = TestStart.Field(form, "cMngCave")
        ' A cave dialog counts as open only while its OK button is visible. Pressing it ends the
        ' tick, so each tick takes one action.
        Dim dialog As Object = TestStart.Field(cave, "cMSG")
        If dialog IsNot Nothing Then
            Dim ok As Control = DirectCast(TestStart.Field(dialog, "okButton"), Control)
            If ok.Visible Then Press(ok) : Exit Sub
        End If
        ' the battle waits for a target: point at an enemy and click the arrow that appears
        Dim battle As Object = TestStart.Field(form, "cCaveBattle")
        ' Outside a battle's wait for input, the tick does nothing more.
        If Not CBool(TestStart.Field(battle, "waitingForInput")) Then Exit Sub
        Dim disp As Control = DirectCast(TestStart.Field(battle, "Disp"), Control)
        Dim enemySlots() As Integer = DirectCast(TestStart.Field(battle, "enemySlots"), Integer())
        Dim enemyArrows() As PictureBox = DirectCast(TestStart.Field(battle, "enemyArrows"), PictureBox())
        ' Six enemy slots; only slots holding a value above 0 are tried.
        For i As Integer = 0 To 5
            If enemySlots(i) > 0 Then
                ' hoveredSlot is set to -1 before each move, as if nothing were hovered.
                TestStart.SetField(battle, "hoveredSlot", -1)
                ' The pointer position comes from the slot's column (i \ 3) and row (i Mod 3).
                ' Slot 4 gives x = 580 + 260 + 20 = 860 and y = 80 + 40 = 120.
                TestStart.CallPrivate(disp, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 580 + (i \ 3) * 260 + 20, (i Mod 3) * 80 + 40, 0))
                ' Each slot has three arrows, and the first (index i * 3) is the one clicked. If
                ' it stays hidden, the next slot is tried.
                If enemyArrows(i * 3).Visible Then
                    TestStart.CallPrivate(enemyArrows(i * 3), "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                    Exit Sub
                End If
            End If
        Next
        ' nobody in reach: 待機 on the actor's own slot
        Dim playerSlots() As Integer = DirectCast(TestStart.Field(battle, "playerSlots"), Integer())
        ' With no enemy arrow shown, the tick finds the acting member's own slot and clicks that
        ' slot's first ally arrow.
        Dim actor As Integer = CInt(TestStart.Field(battle, "currentActor"))
        Dim allyArrows() As PictureBox = DirectCast(TestStart.Field(battle, "allyArrows"), PictureBox())
        For i As Integer = 0 To 5
            If playerSlots(i) = actor Then
                TestStart.SetField(battle, "hoveredSlot", -1)
                ' Ally positions run leftwards: slot 0 gives x = 320 and slot 3 gives x = 60, with
                ' y = (i Mod 3) * 80 + 40.
                TestStart.CallPrivate(disp, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 300 - (i \ 3) * 260 + 20, (i Mod 3) * 80 + 40, 0))
                TestStart.CallPrivate(allyArrows(i * 3), "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>Town menu "洞窟探検", the first cave of the island, the captain and one crew member
    ''' (<paramref name="crewId"/>, else the first) dragged into two slots, and <paramref name="meat"/> 肉
    ''' on the supply slider.</summary>
    Private Function Prepare(meat As Integer, Optional crewId As Integer = 0) As CaveScreen2
        ' Starts from the town menu's 洞窟探検 command, then reads the preparation screen from the
        ' port's cAdventure field.
        TestStart.CallPrivate(TestStart.Field(port, "cPort"), "TownMenu_CmdClick", "洞窟探検")
        Dim prep As CaveScreen2 = DirectCast(TestStart.Field(port, "cAdventure"), CaveScreen2)
        Dim caves As ItemList = DirectCast(TestStart.Field(prep, "cList"), ItemList)
        ' The first cave in the list is checked, and its selection handler is called directly.
        caves.SetChecked(0, True)
        TestStart.CallPrivate(prep, "CaveList_SelectionChanged", 0, 1)
        ' one crew member joins the captain (id 100)
        For Each c As CrewEntry In DirectCast(TestStart.Field(GameData.Progress, "crew"), Collection)
            ' With crewId 0, the first pass takes the first entry's id. Later passes see the
            ' non-zero id and leave it alone.
            If crewId = 0 Then crewId = c.CrewId
        Next
        ' The chosen crew member is marked joined. The captain (100) is then dropped into slot 0
        ' and that member into slot 1.
        GameData.Progress.MarkAsJoined(crewId)
        Dim slots() As PictureBox = DirectCast(TestStart.Field(prep, "clMemberSlot"), PictureBox())
        For i As Integer = 0 To 1
            Dim who As Integer = If(i = 0, 100, crewId)
            ' Drag data in string format, '人物:' followed by the id, with the Move effect.
            Dim drop As New DragEventArgs(New DataObject(DataFormats.StringFormat, "人物:" & who), 0, 0, 0, DragDropEffects.Move, DragDropEffects.Move)
            TestStart.CallPrivate(prep, "MemberSlot_DragDrop", slots(i), drop)
        Next
        ' Slider 1 sets the 肉 amount; 0 sends the party without meat.
        DirectCast(TestStart.Field(prep, "supplySliders"), ItemSlider())(1).Value = meat
        Return prep
    End Function

    ''' <summary>TownMenu.Open ran: its screen is in front and takes clicks.</summary>
    Private Function PortIsOpen() As Boolean
        Dim town As Control = DirectCast(TestStart.Field(TestStart.Field(port, "cPort"), "Disp"), Control)
        ' Open means the town display takes input and is the frontmost child of its parent (child
        ' index 0).
        Return town.Enabled AndAlso town.Parent.Controls.GetChildIndex(town) = 0
    End Function

    Private Function Cave() As CaveScreen
        Return DirectCast(TestStart.Field(form, "cMngCave"), CaveScreen)
    End Function

    Private Function PlayerCell() As Point
        Dim map As Object = TestStart.Field(Cave(), "cCave")
        ' The absolute cell is the map's offset plus the player's place in the view: x is MANLft +
        ' MANPlyCol and y is MANTop + MANPlyRow.
        Return New Point(CInt(TestStart.Field(map, "MANLft")) + CInt(TestStart.Field(map, "MANPlyCol")),
                         CInt(TestStart.Field(map, "MANTop")) + CInt(TestStart.Field(map, "MANPlyRow")))
    End Function

    ' ---- prepare an expedition ----

    <Test>
    Public Sub TwoMembersEnterTheCave_PayingTheSupplies()
        ' Money is read before Prepare, so the check below covers only what 実行 takes.
        Dim money As Integer = GameData.Text.Money
        Dim prep As CaveScreen2 = Prepare(3)
        Dim run As ActionButton = DirectCast(TestStart.Field(prep, "cCMD"), ActionButton)
        Assert.IsTrue(run.Active, "実行 is enabled")
        Press(run)
        Assert.AreEqual("洞窟探索", TestStart.Field(form, "mStatus"))
        Assert.AreEqual(2, DirectCast(TestStart.Field(Cave(), "clMember"), Collection).Count)
        ' 肉 costs 250 each; the trial island's first cave is rank 1 (cost 0)
        Assert.AreEqual(money - 3 * 250, GameData.Text.Money)
    End Sub

    <Test>
    Public Sub OverWeightOrMoney_IsRefused()
        Dim money As Integer = GameData.Text.Money
        Dim prep As CaveScreen2 = Prepare(50)   ' 50 肉 weigh 150: more than two members carry
        Dim run As ActionButton = DirectCast(TestStart.Field(prep, "cCMD"), ActionButton)
        Assert.IsFalse(run.Active, "実行 stays disabled over the weight limit")
        ' The handler is called directly, past the disabled button, so the refusal is checked in
        ' the handler itself.
        TestStart.CallPrivate(prep, "RunButton_Clicked", 0)
        Assert.AreEqual(money, GameData.Text.Money)
        Assert.AreNotEqual("洞窟探索", TestStart.Field(form, "mStatus"))
        ' and over the money limit
        DirectCast(TestStart.Field(prep, "supplySliders"), ItemSlider())(1).Value = 0
        Assert.IsTrue(run.Active)
        ' Leaves exactly 100 money, so one 薬 at 500 is more than the party can pay.
        GameData.Text.SubtractMoney(GameData.Text.Money - 100)
        DirectCast(TestStart.Field(prep, "supplySliders"), ItemSlider())(0).Value = 1   ' 薬 500
        Assert.IsFalse(run.Active, "実行 stays disabled when the money does not cover the cost")
    End Sub

    <Test>
    Public Sub ReturnToPort()
        Dim prep As CaveScreen2 = Prepare(0)
        Press(DirectCast(TestStart.Field(prep, "cPort"), Control))
        Assert.IsTrue(PortIsOpen(), "the port is open again")
    End Sub

    ' ---- explore, battle, loot ----

    <Test>
    Public Sub MoveFightLeaveByTheStairsAndSettle()
        Dim prep As CaveScreen2 = Prepare(2)
        ' each member carries a 銅の剣 (item 1), as 武器屋 and 編成 would give them
        For Each id As Integer In DirectCast(TestStart.Field(prep, "clMemberID"), Integer())
            If id > 0 Then GameData.Player.AssignEquipOwner(id, GameData.Player.AddItemEntry(1))
        Next
        Press(DirectCast(TestStart.Field(prep, "cCMD"), ActionButton))
        Dim start As Point = PlayerCell()   ' the stairs cell
        ' (made tough: the captain is a 学者 and does not attack, monsters may meet the party early)
        For Each member As Colony In DirectCast(TestStart.Field(Cave(), "clMember"), Collection)
            ' MaxHealth 999 and a full restore keep the party alive through any early fight while
            ' the steps are tested.
            member.MaxHealth = 999 : member.RestoreHealth()
        Next

        ' a step by the keys, and back
        Dim back As New Dictionary(Of Keys, Keys) From {{Keys.W, Keys.S}, {Keys.S, Keys.W}, {Keys.A, Keys.D}, {Keys.D, Keys.A}}
        ' Each key is tried until one moves the party, and its opposite then walks back. A blocked
        ' key leaves the cell unchanged, and the next key is tried.
        Dim moved As Boolean = False
        For Each k As Keys In back.Keys
            Key(k)
            If PlayerCell() <> start Then
                Key(back(k)) : moved = True : Exit For
            End If
        Next
        Assert.IsTrue(moved, "W/A/S/D moves the party")
        Assert.AreEqual(start, PlayerCell())

        ' battle: the smallest monster group meets the party (weakened so the short test wins)
        Dim sizes As New Dictionary(Of Integer, Integer)
        For Each mon As Unit In DirectCast(TestStart.Field(Cave(), "clFieldMonster"), Collection)
            ' Counts monsters per group. The group with the fewest is picked, and ties go to the
            ' earlier entry because OrderBy keeps the original order.
            sizes(mon.GroupId) = If(sizes.ContainsKey(mon.GroupId), sizes(mon.GroupId), 0) + 1
        Next
        Dim group As Integer = sizes.OrderBy(Function(kv) kv.Value).First().Key
        For Each mon As Unit In DirectCast(TestStart.Field(Cave(), "clFieldMonster"), Collection)
            If mon.GroupId = group Then mon.Health = 1
        Next
        ' MonsterDefeated is raised on the map with the group and two False flags. This starts the
        ' battle that the timer plays through.
        TestStart.Raise(TestStart.Field(Cave(), "cCave"), "MonsterDefeated", group, False, False)
        For Each mon As Unit In DirectCast(TestStart.Field(Cave(), "clFieldMonster"), Collection)
            If mon.GroupId = group Then Assert.LessOrEqual(mon.Health, 0, "the group was beaten")
        Next
        Assert.IsTrue(DirectCast(TestStart.Field(Cave(), "Disp"), Control).Enabled, "BattleEnded gave the cave its input back")

        ' one piece of equipment is picked up
        Dim taken As Combatant = Nothing
        For Each item As Combatant In DirectCast(TestStart.Field(Cave(), "clHavingItems"), Collection)
            If item.Kind = TimeSlot.SlotCategory.Weapon OrElse item.Kind = TimeSlot.SlotCategory.Armor Then taken = item : Exit For
        Next
        ' Assume skips the test, rather than failing it, when no weapon or armour is held.
        Assume.That(taken, [Is].Not.Null)
        ' ItemPicked is raised with the item's kind and serial. After settling, the entry count
        ' must be one higher.
        TestStart.Raise(TestStart.Field(Cave(), "cCave"), "ItemPicked", taken.Kind, taken.Serial)

        ' stairs: Space on the start cell → "洞窟から脱出しました…" → CaveCleared → the trial gate → ItemTradeScreen
        Dim entries As Integer = GameData.Player.GetEntryCount
        Key(Keys.Space)
        ' An empty status after Space means the party left by the stairs.
        Assert.AreEqual("", TestStart.Field(form, "mStatus"))
        Dim trade As ItemTradeScreen = DirectCast(TestStart.Field(port, "cReturnCave"), ItemTradeScreen)
        Dim completed As Boolean = False
        AddHandler trade.Completed, Sub() completed = True
        ' loot: keep everything at every step (修理/鑑定 cost money, 入手 adds the items)
        Dim money As Integer = GameData.Text.Money
        Dim expected As Integer = money
        ' At most three screens are settled. Each one checks every row, records the expected money
        ' and confirms, and the loop stops once Completed has fired.
        For stepNo As Integer = 1 To 3
            If completed Then Exit For
            Press(DirectCast(TestStart.Field(trade, "cAllCheck"), Control))
            ' The expected money is computed before cCMD, while the list still shows the rows that
            ' will be charged.
            expected = ExpectedAfter(trade, expected)
            Press(DirectCast(TestStart.Field(trade, "cCMD"), Control))
        Next
        Assert.IsTrue(completed, "the loot was settled")
        Assert.AreEqual(expected, GameData.Text.Money)
        Assert.AreEqual(entries + 1, GameData.Player.GetEntryCount)
    End Sub

    <Test>
    Public Sub ANewGamesPartyWinsTheFirstCavesBattles()
        ' the captain and ロイ (crew 17), the start island's bowman at 酒場, with 銅の弓 (26), the
        ' cheapest bow at 武器屋
        Dim prep As CaveScreen2 = Prepare(0, 17)
        ' Item 26 goes to crew 17 before 実行, so the member enters equipped.
        GameData.Player.AssignEquipOwner(17, GameData.Player.AddItemEntry(26))
        Press(DirectCast(TestStart.Field(prep, "cCMD"), ActionButton))
        Dim monsters As Collection = DirectCast(TestStart.Field(Cave(), "clFieldMonster"), Collection)
        Dim groups As New List(Of Integer)
        For Each mon As Unit In monsters
            If Not groups.Contains(mon.GroupId) Then groups.Add(mon.GroupId)
        Next
        ' every group of the floor in turn, each battle with the whole party up and at full health
        Dim wins As Integer = 0
        For Each group As Integer In groups
            For Each member As Colony In DirectCast(TestStart.Field(Cave(), "clMember"), Collection)
                ' Every battle starts from a revived, fully healed party, so one loss does not
                ' carry into the next.
                member.Revive() : member.RestoreHealth()
            Next
            ' The first flag here is True. A group counts as won when none of its monsters has
            ' health above 0 afterwards.
            TestStart.Raise(TestStart.Field(Cave(), "cCave"), "MonsterDefeated", group, True, False)
            If Not monsters.Cast(Of Unit)().Any(Function(mon) mon.GroupId = group AndAlso mon.Health > 0) Then wins += 1
        Next
        ' At least three quarters must be won: wins * 4 >= groups * 3. With 5 groups, 4 wins pass
        ' (16 >= 15) and 3 wins fail (12).
        Assert.That(wins * 4, [Is].GreaterThanOrEqualTo(groups.Count * 3), wins & " of " & groups.Count & " battles won")
    End Sub

    ''' <summary>The money after cCMD with every row checked, as ItemTradeScreen.cCMD_Click computes it.</summary>
    Private Function ExpectedAfter(trade As ItemTradeScreen, money As Integer) As Integer
        Dim list As ItemListBox = DirectCast(TestStart.Field(trade, "cList"), ItemListBox)
        Dim items As Collection = DirectCast(TestStart.Field(trade, "items"), Collection)
        Dim mode As String = CStr(TestStart.Field(trade, "mode"))
        ' Only 識別 and 修理 cost money: BasePrice times the screen's rate, with the repair rate
        ' chosen by whether the item is broken. cost is an Integer, so each addition is rounded.
        ' Other modes leave cost at 0.
        Dim cost As Integer = 0
        For i As Integer = 0 To list.LastIndex
            ' Rows are matched to items through the list's hidden ID column, keyed as 'ID'
            ' followed by the value.
            Dim item As Combatant = items("ID" & list.GetValue(i, "ID"))
            Dim ship As ShipRecord = GameData.Index.GetItem(item.ItemId)
            Select Case mode
                Case "識別" : cost += ship.BasePrice * CDbl(TestStart.Field(trade, "identifyRate"))
                Case "修理" : cost += ship.BasePrice * CDbl(TestStart.Field(trade, If(item.IsBroken, "brokenRepairRate", "cursedRepairRate")))
            End Select
        Next
        Return money - cost
    End Function

    ' ---- traps, monsters and armour ----

    <Test>
    Public Sub AFireTrapUnderfootExaminedByClickGoesOffOnceAndBurns()
        Press(DirectCast(TestStart.Field(Prepare(0), "cCMD"), ActionButton))
        Dim map As DungeonMap = DirectCast(TestStart.Field(Cave(), "cCave"), DungeonMap)
        ' Monsters are cleared so none interrupts. Whatever lies under the player is removed
        ' before a fire trap (id 999) is put on the same cell.
        DirectCast(TestStart.Field(map, "MonList"), Collection).Clear()
        Dim here As Point = PlayerCell()
        TestStart.CallPrivate(map, "RemoveItemList", here.Y, here.X)
        TestStart.CallPrivate(map, "AddItemList", 999, here.Y, here.X, TimeSlot.SlotMode.罠, CType(0, TimeSlot.SlotCategory), CInt(DungeonMap.TrapKind.Fire))
        Dim fired As Integer = 0
        AddHandler map.TrapTriggered, Sub(r, c, trap, checked) fired += 1
        Dim members As Collection = DirectCast(TestStart.Field(Cave(), "clMember"), Collection)
        Dim health As New List(Of Integer)
        ' Health is recorded in collection order, so the loop below compares the same members.
        For Each member As Colony In members
            health.Add(member.Health)
        Next

        ' the lowest dice: the trap goes off, and no one dodges the flames
        Dim keep As Object = SeaTests.DiceField.GetValue(Nothing)
        ' FixedDice(False) replaces the shared dice for the click. Finally always puts the
        ' original back, so later tests get it.
        SeaTests.DiceField.SetValue(Nothing, New SeaTests.FixedDice(False))
        Try
            Dim disp As Control = DirectCast(TestStart.Field(map, "Disp"), Control)
            ' The click point is the centre of the player's cell in the view, with 96-pixel cells
            ' and 1-based column and row. Column 3 gives x = 2 * 96 + 48 = 240.
            Dim x As Integer = (CInt(TestStart.Field(map, "MANPlyCol")) - 1) * 96 + 48, y As Integer = (CInt(TestStart.Field(map, "MANPlyRow")) - 1) * 96 + 48
            ' The pointer is moved onto the cell before the click, as a real mouse would.
            TestStart.CallPrivate(disp, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, x, y, 0))
            TestStart.CallPrivate(disp, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
        Finally
            SeaTests.DiceField.SetValue(Nothing, keep)
        End Try
        Assert.AreEqual(1, fired, "one examine, one trap event")
        Dim i As Integer = 0
        For Each member As Colony In members
            Assert.Less(member.Health, health(i))
            i += 1
        Next
    End Sub

    <Test>
    Public Sub AMonsterBlockedOnEveryOpenSideStaysInsideItsWalls()
        Press(DirectCast(TestStart.Field(Prepare(0), "cCMD"), ActionButton))
        Dim map As DungeonMap = DirectCast(TestStart.Field(Cave(), "cCave"), DungeonMap)
        Dim monsters As Collection = DirectCast(TestStart.Field(map, "MonList"), Collection)
        monsters.Clear()
        Dim here As Point = PlayerCell()
        Dim steps() As Point = {Point.Empty, New Point(0, -1), New Point(-1, 0), New Point(1, 0), New Point(0, 1)}   ' directions 1 to 4
        For row As Integer = 2 To CInt(TestStart.Field(map, "MANRowCount")) - 1
            For col As Integer = 2 To CInt(TestStart.Field(map, "MANColCount")) - 1
                Dim tile As Integer = CInt(TestStart.CallPrivate(map, "GetCellStatistic", row, col, Statistics.StatisticKind.Floor))
                ' Only cells with a floor value above 1 and at least 5 steps (Manhattan distance)
                ' from the player are used. The first such cell is tested, and the test then ends.
                If tile <= 1 OrElse Math.Abs(row - here.Y) + Math.Abs(col - here.X) < 5 Then Continue For
                ' the monster last moved toward a wall of its tile; others stand on its open sides
                Dim mon As New Token(1) With {.Row = row, .Column = col}
                ' The tested monster is keyed ID1. Each open direction 1 to 4 gets a blocking
                ' monster (ID2 to ID5). Each closed direction becomes its facing, and the last one
                ' wins.
                monsters.Add(mon, "ID1")
                For d As Integer = 1 To 4
                    If CBool(TestStart.CallPrivate(map, "CanMoveDirection", tile, d)) Then
                        monsters.Add(New Token(d + 1) With {.Row = row + steps(d).Y, .Column = col + steps(d).X}, "ID" & (d + 1))
                    Else
                        mon.Direction = d
                    End If
                Next
                ' One MoveMonsters pass must leave it on its cell, since every open side is taken
                ' and its facing points at a wall.
                TestStart.CallPrivate(map, "MoveMonsters")
                Assert.AreEqual(New Point(col, row), New Point(mon.Column, mon.Row))
                Exit Sub
            Next
        Next
        ' Reached only when no cell qualifies.
        Assert.Fail("no walled cell away from the party")
    End Sub

    <Test>
    Public Sub ABattleLostWhileConfusedEndsTheConfusedWalk()
        ' the disk stone's confusion, then the trap's, each with the party down and monsters on every open side
        For Each confuse As Action(Of DungeonMap) In {Sub(m As DungeonMap) m.RunFloorEvent(CaveScreen.DiskStoneEffect.Confusion),
                                                      Sub(m As DungeonMap) m.RunTrapEffect(DungeonMap.TrapKind.Confusion)}
            Press(DirectCast(TestStart.Field(Prepare(0), "cCMD"), ActionButton))
            Dim map As DungeonMap = DirectCast(TestStart.Field(Cave(), "cCave"), DungeonMap)
            For Each member As Colony In DirectCast(TestStart.Field(Cave(), "clMember"), Collection)
                ' Each member takes damage equal to its own health, so the party is down before
                ' the confusion starts.
                member.TakeDamage(member.Health)
            Next
            Dim here As Point = PlayerCell()
            Dim tile As Integer = CInt(TestStart.CallPrivate(map, "GetCellStatistic", here.Y, here.X, Statistics.StatisticKind.Floor))
            Dim steps() As Point = {Point.Empty, New Point(0, -1), New Point(-1, 0), New Point(1, 0), New Point(0, 1)}   ' directions 1 to 4
            ' d walks the open directions of the player's tile in order. Each monster goes into
            ' the next open one until all four are used, and any extra monsters stay where they
            ' were.
            Dim d As Integer = 1
            For Each mon As Token In DirectCast(TestStart.Field(map, "MonList"), Collection)
                Do While d <= 4 AndAlso Not CBool(TestStart.CallPrivate(map, "CanMoveDirection", tile, d))
                    d += 1
                Loop
                If d > 4 Then Exit For
                mon.Row = here.Y + steps(d).Y : mon.Column = here.X + steps(d).X
                d += 1
            Next
            Dim wiped As Integer = 0
            ' The handler is kept in a variable, so exactly that delegate is removed before the
            ' next pass adds its own.
            Dim count As CaveScreen.PartyWipedHandler = Sub(caveId) wiped += 1
            AddHandler Cave().PartyWiped, count
            confuse(map)
            RemoveHandler Cave().PartyWiped, count
            Assert.AreEqual(1, wiped, "全滅 once")
        Next
    End Sub

    <Test>
    Public Sub TheHelmetGuardsOnTopOfTheArmour()
        ' 銅の軽鎧 (41), then 銅の兜 (61) on the captain
        Dim battle As Object = TestStart.Field(form, "cCaveBattle")
        GameData.Player.AssignEquipOwner(100, GameData.Player.AddItemEntry(41))
        ' The captain's (100) Guard is read with the armour alone. Adding the helmet must then
        ' raise it strictly.
        Dim armour As Integer = CInt(TestStart.CallPrivate(battle, "GetStat", 100, BattleScreen.StatKind.Guard))
        GameData.Player.AssignEquipOwner(100, GameData.Player.AddItemEntry(61))
        Assert.Greater(CInt(TestStart.CallPrivate(battle, "GetStat", 100, BattleScreen.StatKind.Guard)), armour)
    End Sub

    <Test>
    Public Sub WipedOut_ReturnsToThePort()
        Press(DirectCast(TestStart.Field(Prepare(0), "cCMD"), ActionButton))
        For Each member As Colony In DirectCast(TestStart.Field(Cave(), "clMember"), Collection)
            member.TakeDamage(member.Health)
        Next
        Dim start As Point = PlayerCell()
        ' Keys are tried in turn until one clears the status. A key that changes nothing leaves
        ' the next one to be tried.
        For Each k As Keys In {Keys.W, Keys.S, Keys.A, Keys.D}
            Key(k)
            If CStr(TestStart.Field(form, "mStatus")) = "" Then Exit For
        Next
        Assert.AreEqual("", TestStart.Field(form, "mStatus"), "全滅しました → PartyWiped")
        Assert.IsTrue(PortIsOpen(), "ReturnToIsland opened the port")
    End Sub
End Class
