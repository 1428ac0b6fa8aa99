Imports System.Reflection

''' <summary>
''' The port's shops and the town menu's trial gate, run from the town menu through PortController's joining,
''' behind the trial check (TestStart).
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class PortTradeTests
    Private form As MainForm
    Private port As PortController

    <SetUp>
    Public Sub StartAtPort()
        form = TestStart.Begin()
        TestStart.NewGame(form)
        port = DirectCast(TestStart.Field(form, "cCity"), PortController)
    End Sub

    <TearDown>
    Public Sub CloseForm()
        TestStart.Finish(form)
        form = Nothing
    End Sub

    ' ---- helpers: the town menu, buttons and lists as the player uses them ----

    ''' <summary>Clicks an icon of the town menu and returns the screen PortController opened.</summary>
    Private Function OpenFromTown(icon As String, field As String) As Object
        For Each cell As CellControl In DirectCast(TestStart.Field(TestStart.Field(port, "cPort"), "menuCells"), CellControl())
            If CStr(cell.Tag) = icon Then Press(cell) : Return TestStart.Field(port, field)
        Next
        Assert.Fail("no icon " & icon)
        Return Nothing
    End Function

    ''' <summary>Presses and releases the mouse inside a button, as a player's click does.</summary>
    Private Shared Sub Press(button As Control)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, button.Width \ 2, button.Height \ 2, 0)
        TestStart.CallPrivate(button, "OnMouseDown", e)
        TestStart.CallPrivate(button, "OnMouseUp", e)
        Application.DoEvents()
    End Sub

    ''' <summary>Clicks the list row whose column col holds value, as a player's click does.</summary>
    Private Shared Function Pick(screen As Object, listField As String, col As String, value As String) As Integer
        Dim list As ItemListBox = DirectCast(TestStart.Field(screen, listField), ItemListBox)
        Dim rowAt As MethodInfo = GetType(ItemListBox).GetMethod("RowAt", BindingFlags.Instance Or BindingFlags.NonPublic)
        For i As Integer = 0 To list.LastIndex
            If list.GetValue(i, col) = value Then
                For y As Integer = 0 To list.Height - 1
                    If CInt(rowAt.Invoke(list, New Object() {New Point(30, y)})) = i Then
                        Dim e As New MouseEventArgs(MouseButtons.Left, 1, 30, y, 0)
                        ' A checked row is unchecked by the first click; the row ends up checked.
                        For n As Integer = 1 To If(list.IsChecked(i), 2, 1)
                            TestStart.CallPrivate(list, "OnMouseDown", e)
                            TestStart.CallPrivate(list, "OnMouseUp", e)
                        Next
                        Return i
                    End If
                Next
            End If
        Next
        Assert.Fail("no row " & col & "=" & value)
        Return -1
    End Function

    Private Function TownEnabled() As Boolean
        Return DirectCast(TestStart.Field(TestStart.Field(port, "cPort"), "Disp"), PictureBox).Enabled
    End Function

    ' ---- weapon shop ----
    <Test>
    Public Sub WeaponShopBuysAndRefusesBeyondMoneyOrItemLimit()
        Dim shop As Object = OpenFromTown("武器屋", "cShop")
        Dim list As ItemListBox = DirectCast(TestStart.Field(shop, "cList"), ItemListBox)
        Dim id As String = list.GetValue(0, "ID")
        Dim price As Integer = GameData.Index.GetItem(CInt(id)).BasePrice * 2
        Dim money As Integer = GameData.Text.Money, count As Integer = GameData.Player.GetEntryCount()

        Pick(shop, "cList", "ID", id)
        Dim buy As ActionButton = DirectCast(TestStart.Field(shop, "cBuy"), ActionButton)
        Assert.That(buy.Active, [Is].True)
        Press(buy)
        Assert.That(GameData.Text.Money, [Is].EqualTo(money - price))
        Assert.That(GameData.Player.GetEntryCount(), [Is].EqualTo(count + 1))

        ' Not enough money: the row can be chosen but 購入 stays off.
        GameData.Text.SubtractMoney(GameData.Text.Money - price + 1)
        Pick(shop, "cList", "ID", id)
        Assert.That(buy.Active, [Is].False)

        ' The item limit: with money again but a full inventory, 購入 stays off.
        GameData.Text.AddMoney(price)
        Do While GameData.Player.GetEntryCount() < GameData.Player.MaxEntryCount()
            GameData.Player.AddItemEntry(CInt(id))
        Loop
        Pick(shop, "cList", "ID", id)
        Assert.That(buy.Active, [Is].False)

        Press(DirectCast(TestStart.Field(shop, "cPort"), ActionButton))
        Assert.That(TownEnabled(), [Is].True)
    End Sub

    ' ---- buyer ----
    <Test>
    Public Sub BuyerPaysForTheCheckedItem()
        ' 銅の剣 (1) listed first, 銅の弓 (26) checked
        GameData.Player.AddItemEntry(1)
        Dim entry As Integer = GameData.Player.AddItemEntry(26)
        Dim buyer As Object = OpenFromTown("買い取り屋", "cPurchase")
        Dim list As ItemListBox = DirectCast(TestStart.Field(buyer, "cList"), ItemListBox)
        Dim money As Integer = GameData.Text.Money, count As Integer = GameData.Player.GetEntryCount()

        Dim row As Integer = Pick(buyer, "cList", "ID", CStr(entry))
        ' The buyer pays what the checked item is worth (TakeEntry).
        Dim worth As Integer = CInt(list.GetValue(row, "値段"))
        Assert.That(worth, [Is].Not.EqualTo(CInt(list.GetValue(0, "値段"))))
        Press(DirectCast(TestStart.Field(buyer, "cSell"), ActionButton))
        Assert.That(GameData.Text.Money, [Is].EqualTo(money + worth))
        Assert.That(GameData.Player.GetEntryCount(), [Is].EqualTo(count - 1))
        Assert.That(GameData.Player.HasItemEntry(26), [Is].False)
        Assert.That(GameData.Player.HasItemEntry(1), [Is].True)

        Press(DirectCast(TestStart.Field(buyer, "cPort"), ActionButton))
        Assert.That(TownEnabled(), [Is].True)
    End Sub

    ' ---- dock ----
    <Test>
    Public Sub DockRepairsDismantlesAndAddsARoom()
        Dim ship As PlayerStats = GameData.CurrentVoyage.GetShipStats()
        Dim type As ProfileRecord = GameData.Index.GetShipType(ship.ShipTypeId)
        ship.Durability = type.MaxDurability - 4
        Dim rate As Integer = {0, 100, 250, 500}(type.SizeClass)
        Dim dock As Object = OpenFromTown("ドック", "cDock")
        Dim money As Integer = GameData.Text.Money
        Dim run As ActionButton = DirectCast(TestStart.Field(dock, "cCMD"), ActionButton)

        Pick(dock, "cList", "ID", "1")            ' 船体の修理
        Press(run)
        Assert.That(ship.Durability, [Is].EqualTo(type.MaxDurability))
        Assert.That(GameData.Text.Money, [Is].EqualTo(money - 4 * rate))

        ' The starting ship's rooms are full: a cargo room is dismantled, then built again.
        Dim rooms As Integer = ship.CargoRooms
        Pick(dock, "cList", "ID", "14")           ' 貨物室の解体
        Press(run)
        Assert.That(ship.CargoRooms, [Is].EqualTo(rooms - 1))
        Pick(dock, "cList", "ID", "4")            ' 貨物室の増設
        Press(run)
        Assert.That(ship.CargoRooms, [Is].EqualTo(rooms))
        Assert.That(GameData.Text.Money, [Is].EqualTo(money - 4 * rate - 1000))

        ' 改称: 決定 follows the name as it stands after each key, and the new name costs 100.
        Pick(dock, "cList", "ID", "25")
        Dim name As TextBox = DirectCast(TestStart.Field(dock, "txtShipName"), TextBox)
        name.Text = "海"
        Assert.That(run.Active, [Is].True)
        name.Text = ""
        Assert.That(run.Active, [Is].False)
        name.Text = "海鳥丸"
        Press(run)
        Assert.That(ship.ShipName, [Is].EqualTo("海鳥丸"))
        Assert.That(GameData.Text.Money, [Is].EqualTo(money - 4 * rate - 1100))

        ' Refused: the work costs 500 and 499 is held.
        Pick(dock, "cList", "ID", "14")
        Press(run)
        GameData.Text.SubtractMoney(GameData.Text.Money - 499)
        Pick(dock, "cList", "ID", "4")
        Assert.That(run.Active, [Is].False)

        Press(DirectCast(TestStart.Field(dock, "cPort"), ActionButton))
        Assert.That(TownEnabled(), [Is].True)
    End Sub

    ' ---- shipyard ----
    <Test>
    Public Sub ShipyardSellsANewShipAgainstTheOldOne()
        Dim yard As Object = OpenFromTown("造船所", "cShipyard")
        Dim list As ItemListBox = DirectCast(TestStart.Field(yard, "cList"), ItemListBox)
        Dim id As Integer = CInt(list.GetValue(0, "ID"))
        Dim type As ProfileRecord = GameData.Index.GetShipType(id)
        Dim tradeIn As Integer = GameData.CurrentVoyage.CalculateTradeInValue()
        GameData.Text.AddMoney(type.Price)
        Dim money As Integer = GameData.Text.Money

        Pick(yard, "cList", "ID", CStr(id))
        Dim food As ValueSlider = DirectCast(TestStart.Field(yard, "csFood"), ValueSlider)
        ' The room labels follow the sliders that the ship's minimums moved.
        Dim rooms As ActionButton() = DirectCast(TestStart.Field(yard, "roomCountLabels"), ActionButton())
        Assert.That(rooms(2).Caption, [Is].EqualTo(food.Value & "/").And.Not.EqualTo("0/"))
        Assert.That(rooms(1).Caption, [Is].EqualTo(DirectCast(TestStart.Field(yard, "csSailor"), ValueSlider).Value & "/"))
        food.Value = 1
        Dim buy As ActionButton = DirectCast(TestStart.Field(yard, "cBuy"), ActionButton)
        Assert.That(buy.Active, [Is].True)
        Press(buy)
        Dim ship As PlayerStats = GameData.CurrentVoyage.GetShipStats()
        Assert.That(ship.ShipTypeId, [Is].EqualTo(id))
        Assert.That(ship.Durability, [Is].EqualTo(type.MaxDurability))
        Assert.That(GameData.Text.Money, [Is].EqualTo(money - (type.Price - tradeIn)))
        ' 購入 closes the shipyard and returns to the town.
        Assert.That(TownEnabled(), [Is].True)
    End Sub

    <Test>
    Public Sub ShipyardRefusesAShipBeyondTheMoney()
        Dim yard As Object = OpenFromTown("造船所", "cShipyard")
        Dim list As ItemListBox = DirectCast(TestStart.Field(yard, "cList"), ItemListBox)
        Dim id As Integer = CInt(list.GetValue(0, "ID"))
        Dim type As ProfileRecord = GameData.Index.GetShipType(id)
        GameData.Text.SubtractMoney(GameData.Text.Money)
        GameData.Text.AddMoney(type.Price - GameData.CurrentVoyage.CalculateTradeInValue() - 1)
        Pick(yard, "cList", "ID", CStr(id))
        DirectCast(TestStart.Field(yard, "csFood"), ValueSlider).Value = 1
        Assert.That(DirectCast(TestStart.Field(yard, "cBuy"), ActionButton).Active, [Is].False)
    End Sub

    ' ---- market ----
    <Test>
    Public Sub MarketBuysGoodsAndSellsAllCargo()
        Dim market As Object = OpenFromTown("交易所", "cTrade")
        Dim sliders As ValueSlider() = DirectCast(TestStart.Field(market, "amountSliders"), ValueSlider())
        Dim goodId As Integer = DirectCast(TestStart.Field(market, "buySlotItemIds"), Integer())(0)
        Dim price As Integer = GameData.Index.GetTradeGood(goodId).BasePrice
        Dim money As Integer = GameData.Text.Money, cargo As Integer = GameData.CurrentVoyage.TotalCargo()
        Dim buy As ActionButton = DirectCast(TestStart.Field(market, "cBuy"), ActionButton)
        ' A trade may open the "new goods" dialog; the player answers it.
        Dim answer As New Timer With {.Interval = 200}
        AddHandler answer.Tick, Sub() If TestStart.Field(market, "cMSG") IsNot Nothing Then TestStart.CallPrivate(market, "cMSG_OK_Click")
        answer.Start()

        ' Two units with money for less than two are refused (the sum turns red, 購入 stays off).
        GameData.Text.SubtractMoney(money - (2 * price - 1))
        sliders(0).Value = 2
        Assert.That(buy.Active, [Is].False)
        GameData.Text.AddMoney(1)
        sliders(0).Value = 1
        sliders(0).Value = 2
        Assert.That(buy.Active, [Is].True)
        money = GameData.Text.Money
        Press(buy)
        Assert.That(GameData.Text.Money, [Is].EqualTo(money - 2 * price))
        Assert.That(GameData.CurrentVoyage.TotalCargo(), [Is].EqualTo(cargo + 2))

        ' Goods made on another island are sold by 全売却 at this island's price.
        Dim foreign As Integer = 0
        For g As Integer = 1 To 200
            Dim home As Integer = GameData.Master.GetProducingIsland(g)
            If home > 0 AndAlso home <> GameData.Text.CurrentIsland Then foreign = g : Exit For
        Next
        Assert.That(foreign, [Is].GreaterThan(0))
        GameData.CurrentVoyage.AddCargo(foreign, 3)
        Dim worth As Integer = GameData.Master.GetSalePrice(foreign, GameData.Text.CurrentIsland) * 3
        money = GameData.Text.Money
        Press(DirectCast(TestStart.Field(market, "cChange"), ActionButton))
        Press(DirectCast(TestStart.Field(market, "cAllSell"), ActionButton))
        Assert.That(GameData.Text.Money, [Is].EqualTo(money + worth))
        Assert.That(GameData.CurrentVoyage.TotalCargo(), [Is].EqualTo(cargo + 2))

        answer.Stop()
        Press(DirectCast(TestStart.Field(market, "cPort"), ActionButton))
        Assert.That(TownEnabled(), [Is].True)
    End Sub

    ' ---- the town menu's trial gate ----
    <Test>
    Public Sub TownMenuEndsTheTrialOnceTheDayPassesTheLimit()
        Dim shown As Boolean = False, closed As Boolean = False
        AddHandler port.DialogClosed, Sub() closed = True
        GameData.Text.AdvanceTurns(GameData.Index.GetStoredCount() - GameData.Text.Turn + 1)
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If TypeOf f Is TrialEndForm Then shown = True : f.Close() : Exit For
                               Next
                           End Sub
        t.Start()
        ' The check runs when a screen's 港に戻る reopens the town menu.
        Dim shop As Object = OpenFromTown("武器屋", "cShop")
        Press(DirectCast(TestStart.Field(shop, "cPort"), ActionButton))
        t.Stop()
        Assert.That(shown, [Is].True)
        Assert.That(closed, [Is].True)
        Assert.That(TownEnabled(), [Is].False)
    End Sub
End Class
