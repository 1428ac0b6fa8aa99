' Runs a port trading screen on one PictureBox that covers the parent form, with ten slider rows
' that list either the current island's goods (buy mode) or the ship's cargo (sell mode). Show and
' cChange_Click set sellMode and call LoadGoods, which repaints the slot icons, fills the sliders
' and captions, and ends in DrawTradeSummary. Each slider change goes through Scrolled back into
' DrawTradeSummary, which recomputes the totals and sets cBuy.Active. cBuy_Click applies the trade
' to GameData and turns the traded volume per category into island stat growth. If new goods
' become producible, it shows a dialog and waits for it to close, then reloads. The methods share
' sellMode, cargoRows, buySlotItemIds, the slider values and the cStockPrice captions, which also
' serve as the price store that the summary reads.
Partial Public Class PortMarketScreen

    ''' <summary>
    ''' Raised by cPort_Click after the screen has disabled itself, so the owner decides what to
    ''' show next.
    ''' </summary>
    Public Event CloseRequested As CloseHandler
    ''' <summary>
    ''' Raised in cBuy_Click just before the new-goods dialog is created. DialogClosed follows once
    ''' that dialog has closed and been released.
    ''' </summary>
    Public Event DialogOpened As DialogOpenedHandler
    Public Event DialogClosed As DialogClosedHandler

    ''' <summary>
    ''' Disp is both the drawing surface and the parent of every control. LoadGoods and
    ''' DrawTradeSummary paint straight into its Image bitmap, and Enabled False blocks input while
    ''' the screen is closed or a dialog is up.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    Private WithEvents cPort As ActionButton '{"港に戻る"}
    ''' <summary>
    ''' One button serves both modes. Its caption switches between 購入 and 売却, but cBuy_Click picks
    ''' the branch from sellMode, not from the caption.
    ''' </summary>
    Private WithEvents cBuy As ActionButton '{"購入", "売却"}
    ''' <summary>
    ''' cChange_Click reads this button's caption text to decide which way to toggle, so the caption
    ''' and sellMode must be kept in step.
    ''' </summary>
    Private WithEvents cChange As ActionButton '{"特産品を売却する", "特産品を購入する"}
    ''' <summary>
    ''' Exists only while the new-goods dialog is up and is set back to Nothing afterwards. Its
    ''' Closed event ends the wait in cBuy_Click.
    ''' </summary>
    Private WithEvents cMSG As Overlays.ConfirmDialog
    Private WithEvents cAllSell As ActionButton '{"全売却"}

    ''' <summary>
    ''' The index is the slot number shared with cStockKind, cStockNum and cStockPrice. A slot
    ''' counts as in use when its slider is Visible, which the summary and buy code test instead of
    ''' keeping a separate flag.
    ''' </summary>
    Private amountSliders(9) As ValueSlider
    ''' <summary>
    ''' False is buy mode. Show and cPort_Click reset it to False, and cChange_Click flips it.
    ''' </summary>
    Private sellMode As Boolean = False
    Private cStockKind(9) As ActionButton   '取引所の在庫種類
    Private cStockNum(9) As ActionButton    '取引所の在庫数
    Private cStockPrice(9) As ActionButton   '取引所の在庫価格
    ''' <summary>
    ''' Refreshed by each LoadGoods call. DrawTradeSummary and BuyMaxClick read Cell(0) as an item
    ''' id and Cell(1) as the amount held.
    ''' </summary>
    Private cargoRows As ArrayList
    ''' <summary>
    ''' Item id for each of the five buy slots. LoadGoods writes it in buy mode, and cBuy_Click,
    ''' DrawTradeSummary and BuyMaxClick read it by slot index.
    ''' </summary>
    Private buySlotItemIds(4) As Integer
    ''' <summary>
    ''' Picture-box buttons for buy slots 0 to 4 only. LoadGoods shows them only in buy mode.
    ''' </summary>
    Private buyMaxButtons(4) As PictureBox
    Private zeroButtons(4) As PictureBox
    Private waitingForDialog As Boolean = False


    ''' <summary>
    ''' Builds every control once. Later methods only change visibility, captions and values. parent
    ''' supplies the screen size and receives Disp as a child control.
    ''' </summary>
    Public Sub New(ByRef parent As Form)
        MyBase.New()

        Me.Disp = New PictureBox()
        '背景画像指定
        Dim Bmp As Bitmap = New Bitmap(parent.Width, parent.Height)
        ' This bitmap is the base that later repaints draw over. A slot or the summary box is
        ' erased by copying the matching area of 交易所 back onto it.
        Using G As Graphics = Graphics.FromImage(Bmp)
            G.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, Bmp.Width, Bmp.Height), GraphicsUnit.Pixel)
            ' 交易所 is placed at x 320, so later redraws subtract 320 to map a screen x to a source
            ' x. For example, the summary box at screen x 800 reads source x 480.
            G.DrawImage(GameData.Images.GetImage("交易所"), 320, 0, New Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using
        With Me.Disp '描画先
            .Location = New Point(0, 0)
            .Size = New Size(parent.Width, parent.Height)
            .Image = Bmp
            ' Stays disabled until Show, so the screen takes no input after it is built and before
            ' it is opened.
            .Enabled = False
            .Visible = True
        End With
        parent.Controls.Add(Me.Disp)

        '港に戻る
        Me.cPort = New ActionButton(New Point(965, 602), New Size(150, 25))
        With Me.cPort
            .FontSize = 14
            ' Every control is given the same bitmap object that LoadGoods and DrawTradeSummary
            ' later paint into.
            .SetBackground(Me.Disp.Image)
            .Caption = "港に戻る"
        End With
        Me.Disp.Controls.Add(Me.cPort)

        '購入
        Me.cBuy = New ActionButton(New Point(965, 562), New Size(150, 25))
        With Me.cBuy
            .FontSize = 14
            .SetBackground(Me.Disp.Image)
            .Caption = "購入"
            ' The button stays disabled until DrawTradeSummary finds a valid selection.
            .Active = False
        End With
        Me.Disp.Controls.Add(Me.cBuy)

        '全売却ボタン
        Me.cAllSell = New ActionButton(New Point(765, 562), New Size(150, 25))
        With Me.cAllSell
            .FontSize = 14
            .SetBackground(Me.Disp.Image)
            .Caption = "全売却"
            .Active = True
            ' Hidden here. LoadGoods makes it visible only in sell mode when there are rows.
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.cAllSell)


        Me.cChange = New ActionButton(New Point(340, 562), New Size(200, 25))
        With Me.cChange
            .FontSize = 14
            .SetBackground(Me.Disp.Image)
            .Caption = "特産品を売却する"
            .Active = True
        End With
        Me.Disp.Controls.Add(Me.cChange)

        For i As Integer = 0 To 9
            ' Slots form two columns of five: column i \ 5, row i Mod 5. For example, slot 7 is at
            ' x 390 + 380 = 770 and y 80 + 2 * 70 = 220, which is the right column, third row.
            Me.amountSliders(i) = New ValueSlider(New Point(390 + (i \ 5) * 380, 80 + (i Mod 5) * 70), New Size(300, 20))
            With Me.amountSliders(i)
                .Visible = False
                ' 20 is only a starting value. LoadGoods replaces it for each row with Cell(1).
                .Maximum = 20
                .SetScrollImage(GameData.Images.GetImage("スクロール"))
                .SetBackground(Me.Disp.Image)
                ' SlotIndex carries the slot index that Scrolled receives as slot.
                .SlotIndex = i
                AddHandler .NumberChanged, AddressOf Me.Scrolled
            End With
            Me.Disp.Controls.Add(Me.amountSliders(i))

            ' The labels sit 28 pixels above their slider. In the left column the kind, price and
            ' count labels start at x 390, 550 and 610.
            Me.cStockKind(i) = New ActionButton(New Point(390 + (i \ 5) * 380, 52 + (i Mod 5) * 70), New Size(160, 28))
            With Me.cStockKind(i)
                .FontSize = 14
                .BorderWidth = 0
                .BackAlpha = 20
                .FillColor = Color.Black
                .TextColor = Color.White
                ' These ActionButtons only display text. No Clicked handler is attached to them.
                .Active = False
                .SetBackground(Me.Disp.Image)
                .Caption = ""
                .Visible = False
            End With
            Me.Disp.Controls.Add(Me.cStockKind(i))
            ' Its Caption doubles as the unit price store. DrawTradeSummary and BuyMaxClick read
            ' it back with CInt, so it must hold a number whenever its slider is visible.
            Me.cStockPrice(i) = New ActionButton(New Point(550 + (i \ 5) * 380, 52 + (i Mod 5) * 70), New Size(60, 28))
            With Me.cStockPrice(i)
                .FontSize = 14
                .BorderWidth = 0
                .BackAlpha = 20
                .FillColor = Color.Black
                .TextColor = Color.White
                .Active = False
                .TextAlign = StringAlignment.Far
                .SetBackground(Me.Disp.Image)
                .Caption = ""
                .Visible = False
            End With
            Me.Disp.Controls.Add(Me.cStockPrice(i))
            Me.cStockNum(i) = New ActionButton(New Point(610 + (i \ 5) * 380, 52 + (i Mod 5) * 70), New Size(80, 28))
            With Me.cStockNum(i)
                .FontSize = 14
                .BorderWidth = 0
                .BackAlpha = 20
                .FillColor = Color.Black
                .TextColor = Color.White
                .Active = False
                .TextAlign = StringAlignment.Far
                .SetBackground(Me.Disp.Image)
                .Caption = ""
                .Visible = False
            End With
            Me.Disp.Controls.Add(Me.cStockNum(i))

        Next i
        Dim buyMaxImages(4) As Bitmap
        Dim zeroImages(4) As Bitmap
        Dim TmpFont As New Font("MS UI Gothic", 14)
        ' Only five pairs of auto buttons exist, one per left-column row, which matches buy mode's
        ' five slots.
        For i As Integer = 0 To 4
            buyMaxImages(i) = New Bitmap(100, 48)
            Dim buttonTop As Integer = 52 + i * 70
            Dim buttonLeft As Integer = 380
            Using G As Graphics = Graphics.FromImage(buyMaxImages(i))
                ' The source point is (buttonLeft, buttonTop) because 交易所 is drawn at x 320 on Disp and this box
                ' is placed at 320 + buttonLeft. That way its backdrop lines up with the screen behind it.
                G.DrawImage(GameData.Images.GetImage("交易所"), 0, 0, New Rectangle(buttonLeft, buttonTop, buyMaxImages(i).Width, buyMaxImages(i).Height), GraphicsUnit.Pixel)
                Calc.FillShade(G, New Point(0, 0), buyMaxImages(i).Size, Color.Black, 50)
                Calc.DrawText(G, "可能な限り購入", TmpFont, New RectangleF(0, 0, buyMaxImages(i).Width, buyMaxImages(i).Height), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                Calc.DrawFrame(G, buyMaxImages(i).Width - 1, buyMaxImages(i).Height - 1, 1, Color.Gold)
            End Using
            Me.buyMaxButtons(i) = New PictureBox
            With Me.buyMaxButtons(i)
                ' Screen x is 320 + 380 = 700, just right of the left column's count labels, which
                ' end at 610 + 80 = 690.
                .Location = New Point(320 + buttonLeft, 0 + buttonTop)
                .Size = buyMaxImages(i).Size
                .Image = buyMaxImages(i)
                ' Tag holds the slot index that BuyMaxClick and BuyZeroClick read back.
                .Tag = i
                AddHandler .MouseClick, AddressOf Me.BuyMaxClick
            End With
            Me.Disp.Controls.Add(Me.buyMaxButtons(i))

            zeroImages(i) = New Bitmap(80, 48)
            buttonTop = 52 + i * 70
            ' buttonLeft becomes 400 + 100 = 500. That puts the zero button at screen x 820, 20
            ' pixels right of the max button, which ends at 800.
            buttonLeft = 400 + buyMaxImages(i).Width
            Using G As Graphics = Graphics.FromImage(zeroImages(i))
                G.DrawImage(GameData.Images.GetImage("交易所"), 0, 0, New Rectangle(buttonLeft, buttonTop, zeroImages(i).Width, zeroImages(i).Height), GraphicsUnit.Pixel)
                Calc.FillShade(G, New Point(0, 0), zeroImages(i).Size, Color.Black, 50)
                Calc.DrawText(G, "０にする", TmpFont, New RectangleF(0, 0, buyMaxImages(i).Width, zeroImages(i).Height), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                Calc.DrawFrame(G, zeroImages(i).Width - 1, zeroImages(i).Height - 1, 1, Color.Gold)
            End Using
            Me.zeroButtons(i) = New PictureBox
            With Me.zeroButtons(i)
                .Location = New Point(320 + buttonLeft, 0 + buttonTop)
                .Size = zeroImages(i).Size
                .Image = zeroImages(i)
                .Tag = i
                AddHandler .MouseClick, AddressOf Me.BuyZeroClick
            End With
            Me.Disp.Controls.Add(Me.zeroButtons(i))
        Next i

        ' The font is used only to draw the cached button images, so it is released once they
        ' exist.
        TmpFont.Dispose()

    End Sub

    ''' <summary>
    ''' Resets to buy mode and disables Disp before raising CloseRequested. Show later restores
    ''' both.
    ''' </summary>
    Private Sub cPort_Click() Handles cPort.Clicked
        Me.sellMode = False
        Me.Disp.Enabled = False
        RaiseEvent CloseRequested()
    End Sub

    ''' <summary>
    ''' Receives the slider's SlotIndex and new value through NumberChanged. Only visible sliders
    ''' update their count caption and repaint the summary.
    ''' </summary>
    Private Sub Scrolled(ByVal slot As Integer, ByVal amount As Integer)
        If Me.amountSliders(slot).Visible = True Then
            ' Example: a value of 5 on a slider whose Maximum is 12 shows "5/12".
            Me.cStockNum(slot).Caption = amount & "/" & Me.amountSliders(slot).Maximum
            Me.DrawTradeSummary()
        End If
    End Sub
    ''' <summary>
    ''' Opens the screen in buy mode. Both captions are reset to match sellMode False, and LoadGoods
    ''' runs before Disp is enabled, so the first input sees filled slots.
    ''' </summary>
    Public Sub Show()
        Me.sellMode = False
        Me.LoadGoods()
        Me.cChange.Caption = "特産品を売却する"
        Me.cBuy.Caption = "購入"
        GameData.DrawVoyageReport(Me.Disp)
        With Me.Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub
    ''' <summary>表示更新する(売却 or 購入)</summary>
    Private Sub LoadGoods()
        ' Counts rows as they are placed. After the loop it equals the number of rows used, and
        ' the slots from there to 9 are cleared.
        Dim slot As Integer = 0
        Dim goods As ArrayList
        ' cargoRows always holds the current cargo in both modes, because DrawTradeSummary and BuyMaxClick
        ' count cargo kinds and amounts from it.
        Me.cargoRows = GameData.CurrentVoyage.GetCargoRows(True)
        ' sellMode True means sell mode, where the sliders list cargo from GetCargoRows(False). Otherwise they
        ' list the town's goods, and buySlotItemIds keeps each slot's item id for buying.
        If Me.sellMode Then
            goods = GameData.CurrentVoyage.GetCargoRows(False)
            Me.cAllSell.Visible = True
        Else
            goods = GameData.Master.GetIslandGoodRows(GameData.Text.CurrentIsland)
            Me.cAllSell.Visible = False
        End If
        ' The auto buttons are all hidden first and shown again only for filled slots in buy mode,
        ' so switching to sell mode leaves them hidden.
        For i As Integer = 0 To 4
            Me.zeroButtons(i).Visible = False
            Me.buyMaxButtons(i).Visible = False
        Next
        Using G As Graphics = Graphics.FromImage(Me.Disp.Image)
            If goods.Count > 0 Then
                For Each mData As Row In goods
                    ' Each slot's 48x48 icon cell is first restored from 交易所 to erase the previous
                    ' icon. For example, slot 2 is drawn at screen (342, 192) from source (22,
                    ' 192).
                    G.DrawImage(GameData.Images.GetImage("交易所"), 342 + (slot \ 5) * 380, 52 + (slot Mod 5) * 70, New Rectangle(22 + (slot \ 5) * 378, 52 + (slot Mod 5) * 70, 48, 48), GraphicsUnit.Pixel)
                    Dim goodName As String
                    If goods.Count > slot Then
                        Me.amountSliders(slot).Visible = True
                        goodName = GameData.Master.GetGoodName(mData.Cell(0))
                        Calc.FillShade(G, New Point(342 + (slot \ 5) * 380, 52 + (slot Mod 5) * 70), New Size(48, 48), Color.Black, 50)
                        ' The price is set first: setting the slider raises Scrolled, which reads it.
                        Me.cStockPrice(slot).Caption = mData.Cell(2)
                        With Me.amountSliders(slot)
                            ' Value is cleared before the new Maximum is applied, so every listing
                            ' starts each slot at zero.
                            .Value = 0
                            ' Cell(1) is the slider maximum. Cell(2) is the shown unit price, which
                            ' DrawTradeSummary multiplies by the slider value.
                            .Maximum = mData.Cell(1)
                            G.DrawImage(GameData.Images.GetImage(goodName), 342 + (slot \ 5) * 380, 52 + (slot Mod 5) * 70, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                        End With
                        Me.cStockKind(slot).Visible = True
                        Me.cStockKind(slot).Caption = goodName
                        Me.cStockNum(slot).Visible = True
                        Me.cStockPrice(slot).Visible = True
                        ' Starts in the same "amount/maximum" form that Scrolled writes.
                        Me.cStockNum(slot).Caption = 0 & "/" & mData.Cell(1)

                        If Me.sellMode = False Then
                            ' buySlotItemIds has five entries and only slots 0 to 4 have auto buttons, so
                            ' buy mode relies on the town offering at most five goods. Sell mode
                            ' can fill all ten sliders.
                            Me.buySlotItemIds(slot) = mData.Cell(0)
                        End If


                    Else
                        Me.amountSliders(slot).Visible = False
                        Me.cStockKind(slot).Visible = False
                        Me.cStockPrice(slot).Visible = False
                        Me.cStockNum(slot).Visible = False
                        If Me.sellMode = False Then Me.buySlotItemIds(slot) = 0
                    End If

                    ' In buy mode each filled slot also gets its max and zero buttons back.
                    If Me.sellMode = False Then
                        Me.zeroButtons(slot).Visible = True
                        Me.buyMaxButtons(slot).Visible = True
                    End If
                    slot += 1
                Next
                ' Clears the rest of the ten slots so that rows left from a longer earlier listing
                ' disappear.
                If slot < 10 Then
                    For emptySlot As Integer = slot To 9
                        G.DrawImage(GameData.Images.GetImage("交易所"), 342 + (emptySlot \ 5) * 380, 52 + (emptySlot Mod 5) * 70, New Rectangle(22 + (emptySlot \ 5) * 378, 52 + (emptySlot Mod 5) * 70, 48, 48), GraphicsUnit.Pixel)
                        Me.amountSliders(emptySlot).Visible = False
                        Me.cStockKind(emptySlot).Visible = False
                        Me.cStockPrice(emptySlot).Visible = False
                        Me.cStockNum(emptySlot).Visible = False
                    Next
                End If
            Else
                ' No rows: all ten slots are cleared and 全売却 is hidden even in sell mode.
                For i As Integer = 0 To 9
                    Me.amountSliders(i).Visible = False
                    Me.cStockKind(i).Visible = False
                    Me.cStockPrice(i).Visible = False
                    Me.cStockNum(i).Visible = False
                    G.DrawImage(GameData.Images.GetImage("交易所"), 342 + (i \ 5) * 380, 52 + (i Mod 5) * 70, New Rectangle(22 + (i \ 5) * 378, 52 + (i Mod 5) * 70, 48, 48), GraphicsUnit.Pixel)
                Next
                Me.cAllSell.Visible = False
            End If
        End Using
        ' Refresh shows the repainted bitmap. DrawTradeSummary then redraws the summary box and
        ' sets cBuy.Active from the reset values.
        Me.Disp.Refresh()
        Me.DrawTradeSummary()
    End Sub
    ''' <summary>
    ''' Each branch sets both captions and sellMode together, then LoadGoods fills the slots for the
    ''' new mode.
    ''' </summary>
    Private Sub cChange_Click() Handles cChange.Clicked
        If Me.cChange.Caption = "特産品を売却する" Then
            Me.cChange.Caption = "特産品を購入する"
            Me.cBuy.Caption = "売却"
            Me.sellMode = True
            Me.LoadGoods()
        Else
            Me.cChange.Caption = "特産品を売却する"
            Me.cBuy.Caption = "購入"
            Me.sellMode = False
            Me.LoadGoods()
        End If
    End Sub

    ''' <summary>
    ''' 全売却: every listed good at its full amount, sold as 売却 sells it.
    ''' </summary>
    Private Sub cAllSell_Click() Handles cAllSell.Clicked
        ' Acts only in sell mode. The button is hidden in buy mode anyway.
        If Me.sellMode = False Then Exit Sub
        For i As Integer = 0 To 9
            ' Only visible sliders are filled. Each assignment fires Scrolled, so the summary is
            ' repainted for each slot before the sale runs.
            If Me.amountSliders(i).Visible Then Me.amountSliders(i).Value = Me.amountSliders(i).Maximum
        Next
        ' Calls the trade handler directly, so selling, stat growth and any new-goods dialog run
        ' just as they do for a button click.
        Me.cBuy_Click()
    End Sub

    ''' <summary>
    ''' Applies the selected amounts to the voyage and the market, turns the volume per category
    ''' into island stat growth, may show newly producible goods, then reloads the screen.
    ''' </summary>
    Private Sub cBuy_Click() Handles cBuy.Clicked
        Dim moneyChange As Integer
        ' Sums the traded units per good.Category in both directions. Only indices 1 to 5 feed
        ' stat growth below.
        Dim groupAmounts(5) As Integer
        If Me.sellMode = False Then

            '購入 ********************************************************************************
            For i As Integer = 0 To 4
                ' Only the five buy slots are read, and buySlotItemIds maps each one to its item id.
                If Me.amountSliders(i).Visible Then
                    If amountSliders(i).Value > 0 Then
                        Dim good As ItemRecord2 = GameData.Index.GetTradeGood(Me.buySlotItemIds(i))
                        ' The charge is good.BasePrice times the amount. It is summed over the
                        ' slots and subtracted once after the loop.
                        moneyChange += (good.BasePrice * Me.amountSliders(i).Value)

                        ' Cargo is added and market stock removed by the same amount, so both
                        ' sides of the trade move together.
                        GameData.CurrentVoyage.AddCargo(Me.buySlotItemIds(i), Me.amountSliders(i).Value)
                        GameData.Master.RemoveStock(Me.buySlotItemIds(i), Me.amountSliders(i).Value)

                        ' good.Category picks the stat group and must lie in 0 to 5, the bounds of
                        ' groupAmounts.
                        groupAmounts(good.Category) += Me.amountSliders(i).Value
                    End If
                End If
            Next
            GameData.Text.SubtractMoney(moneyChange)
        Else
            '売却 ********************************************************************************
            Dim slot As Integer = 0
            ' Slider slot is paired with row slot of the list LoadGoods gave the sliders, GetCargoRows(False).
            For Each mData As Row In GameData.CurrentVoyage.GetCargoRows(False)
                If Me.amountSliders(slot).Value > 0 Then
                    ' Each unit earns GetSalePrice for this item on the current island. The income
                    ' is summed and added once after the loop.
                    moneyChange += (GameData.Master.GetSalePrice(mData.Cell(0), GameData.Text.CurrentIsland) * Me.amountSliders(slot).Value)

                    ' The cargo is removed and the island's sold amount is recorded by the slider
                    ' amount.
                    GameData.CurrentVoyage.RemoveCargo(mData.Cell(0), Me.amountSliders(slot).Value)
                    GameData.Master.AddSoldAmount(GameData.Text.CurrentIsland, mData.Cell(0), Me.amountSliders(slot).Value)

                    Dim good As ItemRecord2 = GameData.Index.GetTradeGood(mData.Cell(0))
                    groupAmounts(good.Category) += Me.amountSliders(slot).Value

                    ' Sell amounts are cleared here. Buy amounts are cleared later, when LoadGoods
                    ' runs at the end.
                    Me.amountSliders(slot).Value = 0
                End If
                slot += 1
            Next
            GameData.Text.AddMoney(moneyChange)
        End If

        ' Aptitudes are read once, before any change, so every group's divisor uses the values
        ' from before this trade.
        Dim island As StatBlock2 = GameData.Master.GetIsland(GameData.Text.CurrentIsland)
        ' Slot 0 stays unused so the indices match groupAmounts and the 1 to 5 loop below. Goods whose
        ' Category is 0 land in groupAmounts(0) and never raise a stat.
        Dim oldStats(5) As Integer
        oldStats(1) = island.FloraFaunaAptitude
        oldStats(2) = island.FoodProcessingAptitude
        oldStats(3) = island.MineralAptitude
        oldStats(4) = island.JewelryAptitude
        oldStats(5) = island.MetalworkingAptitude

        For i As Integer = 1 To 5
            If groupAmounts(i) > 0 Then
                ' Trade volume per stat group becomes stat growth. divisor shrinks as the old stat
                ' rises and as Text.PlayType drops below 6. For example, an old stat of 10 with PlayType 6
                ' gives divisor 32. Selling 20 units gives 40 \ 32 = 1 point with remainder 8, and
                ' Fix(0.32 * 8) = 2 is then tested against Calc.RandomBetween(1, 100) for one more point.
                Dim divisor As Integer = 42 - oldStats(i) - (6 - GameData.Text.PlayType) * 3
                Dim points As Integer = (groupAmounts(i) * 2) \ divisor
                Dim remainder As Integer = (groupAmounts(i) * 2) - points * divisor
                If Fix(divisor / 100 * remainder) >= Calc.RandomBetween(1, 100) Then points += 1
                If points > 0 Then
                    ' Each group raises a different stat than the one read into oldStats: FloraFaunaAptitude
                    ' drives FloraFaunaTechnology, FoodProcessingAptitude drives FoodProcessingTechnology, MineralAptitude drives MineralTechnology, JewelryAptitude drives
                    ' JewelryTechnology and MetalworkingAptitude drives MetalworkingTechnology.
                    Select Case i
                        Case 1 : island.FloraFaunaTechnology += points
                        Case 2 : island.FoodProcessingTechnology += points
                        Case 3 : island.MineralTechnology += points
                        Case 4 : island.JewelryTechnology += points
                        Case 5 : island.MetalworkingTechnology += points
                        Case Else : Continue For
                    End Select
                End If

            End If
        Next

        ' A non-empty collection opens a waiting dialog. An empty one skips straight to the reset
        ' below.
        Dim newGoods As Collection = GameData.Master.GetNewlyProducibleGoods(GameData.Text.CurrentIsland)
        If newGoods.Count > 0 Then
            ' Disp is disabled for the whole time the dialog is up.
            Me.Disp.Enabled = False
            Dim dialogSize As New Size(900, 480)
            ' Centers the box in Disp. For example, a 1280x720 client gives ((1280 - 900) \ 2,
            ' (720 - 480) \ 2) = (190, 120).
            Dim dialogPos As New Point((Me.Disp.ClientSize.Width - dialogSize.Width) \ 2, (Me.Disp.ClientSize.Height - dialogSize.Height) \ 2)

            ' Bmp comes from Overlays.CaptureImage of Disp. The shade, frame and list are painted
            ' onto it, and it becomes the dialog image.
            Dim Bmp As Bitmap = Overlays.CaptureImage(Me.Disp)

            Calc.FillShade(Bmp, dialogPos, dialogSize, Color.Black, 50)
            Calc.DrawFrame(Bmp, dialogPos, dialogSize, Color.Gold, 1)
            Dim index As Integer = 0
            Dim columnWidth As Integer = 250
            Using G As Graphics = Graphics.FromImage(Bmp)
                Dim titleFont As New Font("MS UI Gothic", 14)
                Dim smallFont As New Font("MS UI Gothic", 12)
                Calc.DrawText(G, GameData.Master.GetIslandName(GameData.Text.CurrentIsland) & "で新しく生産可能な特産品です", titleFont, New RectangleF(dialogPos.X + 20, dialogPos.Y + 10, 600, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                For Each mData As Row In newGoods
                    ' Entries run down columns of eight, 50 pixels apart, in columns 250 wide.
                    ' Entry 9 goes to column 1, row 1, at offset (22 + 250, 42 + 50) = (272, 92).
                    ' Cell(0) serves as both the image name and the caption.
                    G.DrawImage(GameData.Images.GetImage(mData.Cell(0)), dialogPos.X + 22 + ((index \ 8) * columnWidth), dialogPos.Y + 42 + ((index Mod 8) * 50), New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                    Calc.DrawText(G, mData.Cell(0), titleFont, New RectangleF(dialogPos.X + 70 + ((index \ 8) * columnWidth), dialogPos.Y + 42 + ((index Mod 8) * 50), 200, 25), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Calc.DrawText(G, "価格 = " & mData.Cell(1), smallFont, New RectangleF(dialogPos.X + 70 + ((index \ 8) * columnWidth), dialogPos.Y + 42 + 25 + ((index Mod 8) * 50), 100, 25), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Calc.DrawText(G, "生産量 = " & mData.Cell(2), smallFont, New RectangleF(dialogPos.X + 70 + 100 + ((index \ 8) * columnWidth), dialogPos.Y + 42 + 25 + ((index Mod 8) * 50), 100, 25), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    index += 1
                Next
                titleFont.Dispose()
                smallFont.Dispose()
            End Using
            ' Raised before the dialog is created, so the owner can prepare for a dialog in front
            ' of the screen.
            RaiseEvent DialogOpened()

            Me.waitingForDialog = True

            ' The dialog is parented to GameData.MainForm, not to Disp, and is given Bmp as its
            ' image.
            Me.cMSG = New Overlays.ConfirmDialog(GameData.MainForm, dialogPos, dialogSize, Bmp, "はい", "いいえ")
            Me.cMSG.ShowMessage("", False, False, 10)

            ' The dialog is waited for by polling. DoEvents keeps the UI running until
            ' cMSG_OK_Click clears waitingForDialog, which is the only place it is cleared. Disp was
            ' disabled first so the trade buttons cannot re-enter this handler meanwhile.
            Application.DoEvents()
            Do
                Threading.Thread.Sleep(100)
                Application.DoEvents()
            Loop While Me.waitingForDialog
            Application.DoEvents()
            ' Bmp is disposed only after the wait, because the dialog was handed it.
            Bmp.Dispose()
            ' Disp is brought forward before the dialog is closed and dropped, then re-enabled
            ' only after DialogClosed has been raised.
            Me.Disp.BringToFront()
            Me.cMSG.CloseDialog()
            Me.cMSG = Nothing
            RaiseEvent DialogClosed()
            Me.Disp.Enabled = True
        End If

        ' Resets the button. LoadGoods below calls DrawTradeSummary, which re-decides Active from the now
        ' cleared sliders.
        Me.cBuy.Active = False
        Me.cBuy.ResetState()
        ' LoadGoods reloads both cargoRows and the slots from the changed data, so the screen
        ' shows the state after the trade.
        Me.LoadGoods()
        GameData.DrawVoyageReport(Me.Disp)
    End Sub
    ''' <summary>
    ''' Repaints the summary box at (800, 420), 300x80, and decides cBuy.Active. kindCount starts at
    ''' the number of held cargo kinds. Buy mode adds one for each selected good not yet held. Sell
    ''' mode subtracts one for each slot sold out at its maximum. For example, 3 kinds held, with
    ''' one sold out and another partly sold, shows 2.
    ''' </summary>
    Private Sub DrawTradeSummary()
        Dim capacity As Integer = GameData.CurrentVoyage.CalculateCargoCapacity
        Dim cargoTotal As Integer = 0
        Dim cost As Integer = 0
        Dim kindCount As Integer = Me.cargoRows.Count

        '所持金
        Dim summaryRect As New Rectangle
        With summaryRect
            .Location = New Point(800, 420)
            .Size = New Size(300, 80)
        End With
        '特産品のテキストを表示する座標

        Dim mFont As Font = New Font("MS UI Gothic", 14)
        Dim canTrade As Boolean = False
        Using G As Graphics = Graphics.FromImage(Me.Disp.Image)

            '特産品の種類枠
            G.DrawImage(GameData.Images.GetImage("交易所"), summaryRect.Left, summaryRect.Top, New Rectangle(summaryRect.Left - 320, summaryRect.Top - 0, summaryRect.Width, summaryRect.Height), GraphicsUnit.Pixel)
            Calc.FillShade(G, summaryRect.Location, summaryRect.Size, Color.Black, 50)


            Calc.DrawText(G, "貨物種類", mFont, New RectangleF(summaryRect.Left, summaryRect.Top, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Near, False)
            Calc.DrawText(G, "貨物数", mFont, New RectangleF(summaryRect.Left, summaryRect.Top + 20, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Near, False)
            Calc.DrawText(G, "代金", mFont, New RectangleF(summaryRect.Left, summaryRect.Top + 40, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Near, False)
            Calc.DrawText(G, "所持金", mFont, New RectangleF(summaryRect.Left, summaryRect.Top + 60, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Near, False)

            ' In buy mode the button is enabled only when some slider is above zero and no limit
            ' is passed. The limits are at most 10 cargo kinds, total cargo within
            ' CurrentVoyage.CalculateCargoCapacity, and cost within Text.Money. Any passed limit is drawn in red.
            If Me.sellMode = False Then

                For i As Integer = 0 To 4
                    If Me.amountSliders(i).Visible Then
                        Dim alreadyHeld As Boolean = False
                        For Each mData As Row In Me.cargoRows
                            ' A good already in the cargo adds no new kind, however much of it is
                            ' bought.
                            If Me.buySlotItemIds(i) = CInt(mData.Cell(0)) Then alreadyHeld = True : Exit For
                        Next
                        If alreadyHeld = False Then
                            If Me.amountSliders(i).Value > 0 Then kindCount += 1
                        End If
                        If Me.amountSliders(i).Value > 0 Then

                            cargoTotal += Me.amountSliders(i).Value
                            canTrade = True

                        End If
                        ' Cost comes from each slot's price caption, which must parse with CInt.
                        ' Zero amounts add nothing.
                        cost += (Me.amountSliders(i).Value * CInt(Me.cStockPrice(i).Caption))

                    End If
                Next
                ' Held cargo is added on top, so cargoTotal is the load after buying. For example,
                ' 60 held plus 25 selected against a capacity of 80 gives 85, which is drawn in
                ' red and makes canTrade False.
                For Each mData As Row In Me.cargoRows
                    cargoTotal += CInt(mData.Cell(1))
                Next
                If kindCount > 10 Then
                    Calc.DrawText(G, kindCount, mFont, New RectangleF(summaryRect.Left + 100, summaryRect.Top, 100, 20), Color.Red, StringAlignment.Far, StringAlignment.Near, False)
                    canTrade = False
                Else
                    Calc.DrawText(G, kindCount, mFont, New RectangleF(summaryRect.Left + 100, summaryRect.Top, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                End If
                Calc.DrawText(G, "/ 10", mFont, New RectangleF(summaryRect.Left + 200, summaryRect.Top, 100, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                If cargoTotal > capacity Then
                    Calc.DrawText(G, cargoTotal, mFont, New RectangleF(summaryRect.Left + 100, summaryRect.Top + 20, 100, 20), Color.Red, StringAlignment.Far, StringAlignment.Near, False)
                    canTrade = False
                Else
                    Calc.DrawText(G, cargoTotal, mFont, New RectangleF(summaryRect.Left + 100, summaryRect.Top + 20, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                End If
                Calc.DrawText(G, "/ " & capacity, mFont, New RectangleF(summaryRect.Left + 200, summaryRect.Top + 20, 100, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)

                If cost > GameData.Text.Money Then
                    Calc.DrawText(G, cost, mFont, New RectangleF(summaryRect.Left + 100, summaryRect.Top + 40, 190, 20), Color.Red, StringAlignment.Far, StringAlignment.Near, False)
                    canTrade = False
                Else
                    Calc.DrawText(G, cost, mFont, New RectangleF(summaryRect.Left + 100, summaryRect.Top + 40, 190, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                End If
                Calc.DrawText(G, GameData.Text.Money, mFont, New RectangleF(summaryRect.Left + 100, summaryRect.Top + 60, 190, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
            Else
                '********************************************************************************
                For Each mData As Row In Me.cargoRows
                    ' In sell mode cargoTotal starts as the full load and drops by each selected
                    ' amount, so it shows what stays aboard.
                    cargoTotal += CInt(mData.Cell(1))
                Next

                For i As Integer = 0 To 9
                    If Me.amountSliders(i).Visible Then
                        If Me.amountSliders(i).Value > 0 Then
                            canTrade = True
                            cargoTotal -= Me.amountSliders(i).Value
                            If Me.amountSliders(i).Value = Me.amountSliders(i).Maximum Then kindCount -= 1
                            ' Here cost is the income from the sale. Sell mode draws nothing in
                            ' red, and canTrade only needs some value above zero.
                            cost += (Me.amountSliders(i).Value * CInt(Me.cStockPrice(i).Caption))
                        End If
                    End If
                Next
                Calc.DrawText(G, kindCount, mFont, New RectangleF(summaryRect.Left + 100, summaryRect.Top, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                Calc.DrawText(G, "/ 10", mFont, New RectangleF(summaryRect.Left + 200, summaryRect.Top, 100, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)

                '********************************************************************************
                Calc.DrawText(G, cargoTotal, mFont, New RectangleF(summaryRect.Left + 100, summaryRect.Top + 20, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                Calc.DrawText(G, "/ " & capacity, mFont, New RectangleF(summaryRect.Left + 200, summaryRect.Top + 20, 100, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)

                Calc.DrawText(G, cost, mFont, New RectangleF(summaryRect.Left + 100, summaryRect.Top + 40, 190, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)

                Calc.DrawText(G, GameData.Text.Money, mFont, New RectangleF(summaryRect.Left + 100, summaryRect.Top + 60, 190, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
            End If
        End Using
        ' Active follows canTrade, so every redraw re-decides whether the trade button can be used.
        Me.cBuy.Active = canTrade
        Me.Disp.Refresh()
        ' The font is released only after all text has been drawn and Disp refreshed.
        mFont.Dispose()

    End Sub

    ''' <summary>
    ''' Handler for the dialog's Closed event. Clearing the flag ends the wait loop in cBuy_Click.
    ''' </summary>
    Private Sub cMSG_OK_Click() Handles cMSG.Closed
        Me.waitingForDialog = False
    End Sub
    ''' <summary>
    ''' Sets the clicked buy slot to the largest amount that fits in the free capacity, the market
    ''' stock and the money.
    ''' </summary>
    Private Sub BuyMaxClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Tag holds the slot index set in the constructor.
        Dim slot As Integer = CType(sender, PictureBox).Tag
        Dim capacity As Integer = GameData.CurrentVoyage.CalculateCargoCapacity
        Dim kindCount As Integer = Me.cargoRows.Count
        Dim cargoTotal As Integer = 0
        Dim cost As Integer = 0
        Dim withinLimits As Boolean = True
        Dim amount As Integer = 0
        ' The clicked slot's own amount is left out of cargoTotal, so its value gets replaced rather
        ' than added to. Its cost still counts in cost, and nothing changes if any limit is
        ' already passed.
        For i As Integer = 0 To 4
            If Me.amountSliders(i).Visible = True Then
                Dim alreadyHeld As Boolean = False
                For Each mData As Row In Me.cargoRows
                    If Me.buySlotItemIds(i) = CInt(mData.Cell(0)) Then alreadyHeld = True : Exit For
                Next
                If alreadyHeld = False Then
                    If Me.amountSliders(i).Value > 0 Then kindCount += 1
                End If
                ' The clicked slot's kind and cost are still counted above. Only its cargo amount
                ' is left out here.
                If Me.amountSliders(i).Value > 0 AndAlso i <> slot Then
                    cargoTotal += Me.amountSliders(i).Value
                End If
                cost += (Me.amountSliders(i).Value * CInt(Me.cStockPrice(i).Caption))
            End If
        Next
        For Each mData As Row In Me.cargoRows
            cargoTotal += CInt(mData.Cell(1))
        Next
        ' These are the same three limits that DrawTradeSummary checks before it enables cBuy.
        If kindCount > 10 Then withinLimits = False
        If cargoTotal > capacity Then withinLimits = False
        If cost > GameData.Text.Money Then withinLimits = False
        If withinLimits Then

            ' Worked example: capacity 100, with 60 aboard and 10 in another slot, leaves 30. A
            ' GetStock cap of 25 lowers that to 25. At unit price BasePrice 50 and 1000 money, 1250 is too
            ' much, so 1000 \ 50 = 20. A result of 0 or less leaves the slider as it was.
            amount = capacity - cargoTotal
            If amount > GameData.Master.GetStock(Me.buySlotItemIds(slot)) Then amount = GameData.Master.GetStock(Me.buySlotItemIds(slot))
            Dim good As ItemRecord2 = GameData.Index.GetTradeGood(Me.buySlotItemIds(slot))
            ' good.BasePrice is the same unit price that cBuy_Click charges on a purchase.
            If good.BasePrice * amount > GameData.Text.Money Then amount = GameData.Text.Money \ good.BasePrice
            ' Setting Value fires Scrolled, which updates the count caption and repaints the
            ' summary.
            If amount > 0 Then Me.amountSliders(slot).Value = amount
        End If
    End Sub
    ''' <summary>
    ''' Zeroes the clicked slot. The slider's NumberChanged then refreshes the caption and summary
    ''' through Scrolled.
    ''' </summary>
    Private Sub BuyZeroClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim slot As Integer = CType(sender, PictureBox).Tag
        Me.amountSliders(slot).Value = 0
    End Sub

    ''' <summary>
    ''' Signatures with no parameters for the three public events. Handlers get no data and must
    ''' read any state they need elsewhere.
    ''' </summary>
    Public Delegate Sub CloseHandler()
    Public Delegate Sub DialogOpenedHandler()
    Public Delegate Sub DialogClosedHandler()
End Class
