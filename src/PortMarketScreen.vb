Partial Public Class PortMarketScreen

    Public Event CloseRequested As CloseHandler
    Public Event DialogOpened As DialogOpenedHandler
    Public Event DialogClosed As DialogClosedHandler

    Private WithEvents Disp As PictureBox
    Private WithEvents cPort As ActionButton '{"港に戻る"}
    Private WithEvents cBuy As ActionButton '{"購入", "売却"}
    Private WithEvents cChange As ActionButton '{"特産品を売却する", "特産品を購入する"}
    Private WithEvents cMSG As Overlays.ConfirmDialog
    Private WithEvents cAllSell As ActionButton '{"全売却"}

    Private cAddItem(9) As ValueSlider
    Private Kobai As Boolean = False
    Private cStockKind(9) As ActionButton   '取引所の在庫種類
    Private cStockNum(9) As ActionButton    '取引所の在庫数
    Private cStockPrice(9) As ActionButton   '取引所の在庫価格
    Private SellItem As ArrayList
    Private bArrow(4) As Integer
    Private bAutoSet(4) As PictureBox
    Private bAutoBuy(4) As PictureBox
    Private bResult As Boolean = False


    Public Sub New(ByRef parent As Form)
        MyBase.New()

        Me.Disp = New PictureBox()
        '背景画像指定
        Dim Bmp As Bitmap = New Bitmap(parent.Width, parent.Height)
        Using G As Graphics = Graphics.FromImage(Bmp)
            G.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, Bmp.Width, Bmp.Height), GraphicsUnit.Pixel)
            G.DrawImage(GameData.Images.GetImage("交易所"), 320, 0, New Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using
        With Me.Disp '描画先
            .Location = New Point(0, 0)
            .Size = New Size(parent.Width, parent.Height)
            .Image = Bmp
            ' Disp stays disabled until Show, so its controls take no clicks before the screen is
            ' opened.
            .Enabled = False
            .Visible = True
        End With
        parent.Controls.Add(Me.Disp)

        '港に戻る
        Me.cPort = New ActionButton(New Point(965, 602), New Size(150, 25))
        With Me.cPort
            .FontSize = 14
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
            ' The button stays disabled until cStockWrite finds a valid selection.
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
            ' Slot i sits in column i \ 5 and row i Mod 5. For example, slot 7 puts its slider at
            ' (770, 220).
            Me.cAddItem(i) = New ValueSlider(New Point(390 + (i \ 5) * 380, 80 + (i Mod 5) * 70), New Size(300, 20))
            With Me.cAddItem(i)
                .Visible = False
                .Maximum = 20
                .SetScrollImage(GameData.Images.GetImage("スクロール"))
                .SetBackground(Me.Disp.Image)
                ' fuu carries the slot index that Scrolled receives as Pos.
                .SlotIndex = i
                AddHandler .NumberChanged, AddressOf Me.Scrolled
            End With
            Me.Disp.Controls.Add(Me.cAddItem(i))

            Me.cStockKind(i) = New ActionButton(New Point(390 + (i \ 5) * 380, 52 + (i Mod 5) * 70), New Size(160, 28))
            With Me.cStockKind(i)
                .FontSize = 14
                .BorderWidth = 0
                .BackAlpha = 20
                .FillColor = Color.Black
                .TextColor = Color.White
                .Active = False
                .SetBackground(Me.Disp.Image)
                .Caption = ""
                .Visible = False
            End With
            Me.Disp.Controls.Add(Me.cStockKind(i))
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
        Dim wBMP(4) As Bitmap
        Dim bBMP(4) As Bitmap
        Dim TmpFont As New Font("MS UI Gothic", 14)
        For i As Integer = 0 To 4
            wBMP(i) = New Bitmap(100, 48)
            Dim XX As Integer = 52 + i * 70
            Dim YY As Integer = 380
            Using G As Graphics = Graphics.FromImage(wBMP(i))
                ' The source point is (YY, XX) because 交易所 is drawn at x 320 on Disp and this box
                ' is placed at 320 + YY. That way its backdrop lines up with the screen behind it.
                G.DrawImage(GameData.Images.GetImage("交易所"), 0, 0, New Rectangle(YY, XX, wBMP(i).Width, wBMP(i).Height), GraphicsUnit.Pixel)
                Calc.FillShade(G, New Point(0, 0), wBMP(i).Size, Color.Black, 50)
                Calc.DrawText(G, "可能な限り購入", TmpFont, New RectangleF(0, 0, wBMP(i).Width, wBMP(i).Height), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                Calc.DrawFrame(G, wBMP(i).Width - 1, wBMP(i).Height - 1, 1, Color.Gold)
            End Using
            Me.bAutoSet(i) = New PictureBox
            With Me.bAutoSet(i)
                .Location = New Point(320 + YY, 0 + XX)
                .Size = wBMP(i).Size
                .Image = wBMP(i)
                ' Tag holds the slot index that CopyClick and BuyZeroClick read back.
                .Tag = i
                AddHandler .MouseClick, AddressOf Me.CopyClick
            End With
            Me.Disp.Controls.Add(Me.bAutoSet(i))

            bBMP(i) = New Bitmap(80, 48)
            XX = 52 + i * 70
            YY = 400 + wBMP(i).Width
            Using G As Graphics = Graphics.FromImage(bBMP(i))
                G.DrawImage(GameData.Images.GetImage("交易所"), 0, 0, New Rectangle(YY, XX, bBMP(i).Width, bBMP(i).Height), GraphicsUnit.Pixel)
                Calc.FillShade(G, New Point(0, 0), bBMP(i).Size, Color.Black, 50)
                Calc.DrawText(G, "０にする", TmpFont, New RectangleF(0, 0, wBMP(i).Width, bBMP(i).Height), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                Calc.DrawFrame(G, bBMP(i).Width - 1, bBMP(i).Height - 1, 1, Color.Gold)
            End Using
            Me.bAutoBuy(i) = New PictureBox
            With Me.bAutoBuy(i)
                .Location = New Point(320 + YY, 0 + XX)
                .Size = bBMP(i).Size
                .Image = bBMP(i)
                .Tag = i
                AddHandler .MouseClick, AddressOf Me.BuyZeroClick
            End With
            Me.Disp.Controls.Add(Me.bAutoBuy(i))
        Next i

        ' The font is needed only while the button images are drawn.
        TmpFont.Dispose()

    End Sub

    Private Sub cPort_Click() Handles cPort.Clicked
        Me.Kobai = False
        ' Disabling Disp stops input until the next Show.
        Me.Disp.Enabled = False
        RaiseEvent CloseRequested()
    End Sub

    Private Sub Scrolled(ByVal Pos As Integer, ByVal Val As Integer)
        ' Hidden sliders belong to unused slots and are not redrawn.
        If Me.cAddItem(Pos).Visible = True Then
            Me.cStockNum(Pos).Caption = Val & "/" & Me.cAddItem(Pos).Maximum
            Me.cStockWrite()
        End If
    End Sub
    ''' <summary>
    ''' Show always reopens in buy mode.
    ''' </summary>
    Public Sub Show()
        Me.Kobai = False
        Me.cShow()
        Me.cChange.Caption = "特産品を売却する"
        Me.cBuy.Caption = "購入"
        GameData.DrawVoyageReport(Me.Disp)
        With Me.Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub
    ''' <summary>表示更新する(売却 or 購入)</summary>
    Private Sub cShow()
        Dim XX As Integer = 0
        Dim ItemList As ArrayList
        ' SellItem always holds the current cargo in both modes, because cStockWrite and CopyClick
        ' count cargo kinds and amounts from it.
        Me.SellItem = GameData.CurrentVoyage.GetCargoRows(True)
        ' Kobai True means sell mode, where the sliders list cargo from dsn(False). Otherwise they
        ' list the town's goods, and bArrow keeps each slot's item id for buying.
        If Me.Kobai Then
            ItemList = GameData.CurrentVoyage.GetCargoRows(False)
            Me.cAllSell.Visible = True
        Else
            ItemList = GameData.Master.GetIslandGoodRows(GameData.Text.CurrentIsland)
            Me.cAllSell.Visible = False
        End If
        For i As Integer = 0 To 4
            Me.bAutoBuy(i).Visible = False
            Me.bAutoSet(i).Visible = False
        Next
        Using G As Graphics = Graphics.FromImage(Me.Disp.Image)
            If ItemList.Count > 0 Then
                For Each mData As Row In ItemList
                    G.DrawImage(GameData.Images.GetImage("交易所"), 342 + (XX \ 5) * 380, 52 + (XX Mod 5) * 70, New Rectangle(22 + (XX \ 5) * 378, 52 + (XX Mod 5) * 70, 48, 48), GraphicsUnit.Pixel)
                    Dim Path As String
                    If ItemList.Count > XX Then
                        Me.cAddItem(XX).Visible = True
                        Path = GameData.Master.GetGoodName(mData.Cell(0))
                        Calc.FillShade(G, New Point(342 + (XX \ 5) * 380, 52 + (XX Mod 5) * 70), New Size(48, 48), Color.Black, 50)
                        ' The price is set first: setting the slider raises Scrolled, which reads it.
                        Me.cStockPrice(XX).Caption = mData.Cell(2)
                        With Me.cAddItem(XX)
                            ' Every refresh resets each slider to zero, which is how a finished
                            ' purchase clears its amounts.
                            .Value = 0
                            ' wa(1) is the slider maximum. wa(2) is the shown unit price, which
                            ' cStockWrite multiplies by the slider value.
                            .Maximum = mData.Cell(1)
                            G.DrawImage(GameData.Images.GetImage(Path), 342 + (XX \ 5) * 380, 52 + (XX Mod 5) * 70, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                        End With
                        Me.cStockKind(XX).Visible = True
                        Me.cStockKind(XX).Caption = Path
                        Me.cStockNum(XX).Visible = True
                        Me.cStockPrice(XX).Visible = True
                        Me.cStockNum(XX).Caption = 0 & "/" & mData.Cell(1)

                        If Me.Kobai = False Then
                            ' bArrow has five entries and only slots 0 to 4 have auto buttons, so
                            ' buy mode relies on the town offering at most five goods. Sell mode
                            ' can fill all ten sliders.
                            Me.bArrow(XX) = mData.Cell(0)
                        End If


                    Else
                        Me.cAddItem(XX).Visible = False
                        Me.cStockKind(XX).Visible = False
                        Me.cStockPrice(XX).Visible = False
                        Me.cStockNum(XX).Visible = False
                        If Me.Kobai = False Then Me.bArrow(XX) = 0
                    End If

                    If Me.Kobai = False Then
                        Me.bAutoBuy(XX).Visible = True
                        Me.bAutoSet(XX).Visible = True
                    End If
                    XX += 1
                Next
                If XX < 10 Then
                    For YY As Integer = XX To 9
                        G.DrawImage(GameData.Images.GetImage("交易所"), 342 + (YY \ 5) * 380, 52 + (YY Mod 5) * 70, New Rectangle(22 + (YY \ 5) * 378, 52 + (YY Mod 5) * 70, 48, 48), GraphicsUnit.Pixel)
                        Me.cAddItem(YY).Visible = False
                        Me.cStockKind(YY).Visible = False
                        Me.cStockPrice(YY).Visible = False
                        Me.cStockNum(YY).Visible = False
                    Next
                End If
            Else
                ' With nothing to list, all ten slots are cleared and 全売却 stays hidden even in
                ' sell mode.
                For i As Integer = 0 To 9
                    Me.cAddItem(i).Visible = False
                    Me.cStockKind(i).Visible = False
                    Me.cStockPrice(i).Visible = False
                    Me.cStockNum(i).Visible = False
                    G.DrawImage(GameData.Images.GetImage("交易所"), 342 + (i \ 5) * 380, 52 + (i Mod 5) * 70, New Rectangle(22 + (i \ 5) * 378, 52 + (i Mod 5) * 70, 48, 48), GraphicsUnit.Pixel)
                Next
                Me.cAllSell.Visible = False
            End If
        End Using
        Me.Disp.Refresh()
        Me.cStockWrite()
    End Sub
    Private Sub cChange_Click() Handles cChange.Clicked
        If Me.cChange.Caption = "特産品を売却する" Then
            Me.cChange.Caption = "特産品を購入する"
            Me.cBuy.Caption = "売却"
            Me.Kobai = True
            Me.cShow()
        Else
            Me.cChange.Caption = "特産品を売却する"
            Me.cBuy.Caption = "購入"
            Me.Kobai = False
            Me.cShow()
        End If
    End Sub

    ''' <summary>
    ''' 全売却: every listed good at its full amount, sold as 売却 sells it.
    ''' </summary>
    Private Sub cAllSell_Click() Handles cAllSell.Clicked
        If Me.Kobai = False Then Exit Sub
        For i As Integer = 0 To 9
            If Me.cAddItem(i).Visible Then Me.cAddItem(i).Value = Me.cAddItem(i).Maximum
        Next
        Me.cBuy_Click()
    End Sub

    Private Sub cBuy_Click() Handles cBuy.Clicked
        Dim MonChange As Integer
        Dim SelList(5) As Integer
        If Me.Kobai = False Then

            '購入 ********************************************************************************
            For i As Integer = 0 To 4
                ' Only the five buy slots are read, and bArrow maps each one to its item id.
                If Me.cAddItem(i).Visible Then
                    If cAddItem(i).Value > 0 Then
                        Dim CItem As ItemRecord2 = GameData.Index.GetTradeGood(Me.bArrow(i))
                        MonChange += (CItem.BasePrice * Me.cAddItem(i).Value)

                        GameData.CurrentVoyage.AddCargo(Me.bArrow(i), Me.cAddItem(i).Value)
                        GameData.Master.RemoveStock(Me.bArrow(i), Me.cAddItem(i).Value)

                        ' CItem.Attack picks the stat group and must lie in 0 to 5, the bounds of
                        ' SelList.
                        SelList(CItem.Category) += Me.cAddItem(i).Value
                    End If
                End If
            Next
            GameData.Text.SubtractMoney(MonChange)
        Else
            '売却 ********************************************************************************
            Dim YY As Integer = 0
            ' Slider YY is paired with row YY of the list cShow gave the sliders, dsn(False).
            For Each mData As Row In GameData.CurrentVoyage.GetCargoRows(False)
                If Me.cAddItem(YY).Value > 0 Then
                    MonChange += (GameData.Master.GetSalePrice(mData.Cell(0), GameData.Text.CurrentIsland) * Me.cAddItem(YY).Value)

                    GameData.CurrentVoyage.RemoveCargo(mData.Cell(0), Me.cAddItem(YY).Value)
                    GameData.Master.AddSoldAmount(GameData.Text.CurrentIsland, mData.Cell(0), Me.cAddItem(YY).Value)

                    Dim CItem As ItemRecord2 = GameData.Index.GetTradeGood(mData.Cell(0))
                    SelList(CItem.Category) += Me.cAddItem(YY).Value

                    ' Sell amounts are cleared here. Buy amounts are cleared later, when cShow
                    ' runs at the end.
                    Me.cAddItem(YY).Value = 0
                End If
                YY += 1
            Next
            GameData.Text.AddMoney(MonChange)
        End If

        Dim CList As StatBlock2 = GameData.Master.GetIsland(GameData.Text.CurrentIsland)
        ' Slot 0 stays unused so the indices match SelList and the 1 to 5 loop below. Goods whose
        ' Attack is 0 land in SelList(0) and never raise a stat.
        Dim OldList(5) As Integer
        OldList(1) = CList.FloraFaunaAptitude
        OldList(2) = CList.FoodProcessingAptitude
        OldList(3) = CList.MineralAptitude
        OldList(4) = CList.JewelryAptitude
        OldList(5) = CList.MetalworkingAptitude

        For i As Integer = 1 To 5
            If SelList(i) > 0 Then
                ' Trade volume per stat group becomes stat growth. Max shrinks as the old stat
                ' rises and as Text.gkz drops below 6. For example, an old stat of 10 with gkz 6
                ' gives Max 32. Selling 20 units gives 40 \ 32 = 1 point with remainder 8, and
                ' Fix(0.32 * 8) = 2 is then tested against Calc.ts(1, 100) for one more point.
                Dim Max As Integer = 42 - OldList(i) - (6 - GameData.Text.PlayType) * 3
                Dim Ari As Integer = (SelList(i) * 2) \ Max
                Dim UnKai As Integer = (SelList(i) * 2) - Ari * Max
                If Fix(Max / 100 * UnKai) >= Calc.RandomBetween(1, 100) Then Ari += 1
                If Ari > 0 Then
                    ' Each group raises a different stat than the one read into OldList: Armor
                    ' drives Defense, Accuracy drives Speed, Evasion drives Range, Training drives
                    ' Morale and Supply drives Health.
                    Select Case i
                        Case 1 : CList.FloraFaunaTechnology += Ari
                        Case 2 : CList.FoodProcessingTechnology += Ari
                        Case 3 : CList.MineralTechnology += Ari
                        Case 4 : CList.JewelryTechnology += Ari
                        Case 5 : CList.MetalworkingTechnology += Ari
                        Case Else : Continue For
                    End Select
                End If

            End If
        Next

        ' The dialog appears only when the town can now produce new goods. Otherwise the screen
        ' refreshes straight away.
        Dim strList As Collection = GameData.Master.GetNewlyProducibleGoods(GameData.Text.CurrentIsland)
        If strList.Count > 0 Then
            Me.Disp.Enabled = False
            Dim FmSize As New Size(900, 480)
            ' Centers the 900 by 480 panel in Disp. A client area 1280 wide would give X = 190.
            Dim FmLoc As New Point((Me.Disp.ClientSize.Width - FmSize.Width) \ 2, (Me.Disp.ClientSize.Height - FmSize.Height) \ 2)

            Dim Bmp As Bitmap = Overlays.CaptureImage(Me.Disp)

            Calc.FillShade(Bmp, FmLoc, FmSize, Color.Black, 50)
            Calc.DrawFrame(Bmp, FmLoc, FmSize, Color.Gold, 1)
            Dim XX As Integer = 0
            Dim GapY As Integer = 250
            Using G As Graphics = Graphics.FromImage(Bmp)
                Dim Font As New Font("MS UI Gothic", 14)
                Dim Font2 As New Font("MS UI Gothic", 12)
                Calc.DrawText(G, GameData.Master.GetIslandName(GameData.Text.CurrentIsland) & "で新しく生産可能な特産品です", Font, New RectangleF(FmLoc.X + 20, FmLoc.Y + 10, 600, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                ' Entries run down columns of eight, 250 pixels apart. For example, entry 9 sits
                ' in column 1, row 1.
                For Each mData As Row In strList
                    G.DrawImage(GameData.Images.GetImage(mData.Cell(0)), FmLoc.X + 22 + ((XX \ 8) * GapY), FmLoc.Y + 42 + ((XX Mod 8) * 50), New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                    Calc.DrawText(G, mData.Cell(0), Font, New RectangleF(FmLoc.X + 70 + ((XX \ 8) * GapY), FmLoc.Y + 42 + ((XX Mod 8) * 50), 200, 25), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Calc.DrawText(G, "価格 = " & mData.Cell(1), Font2, New RectangleF(FmLoc.X + 70 + ((XX \ 8) * GapY), FmLoc.Y + 42 + 25 + ((XX Mod 8) * 50), 100, 25), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    Calc.DrawText(G, "生産量 = " & mData.Cell(2), Font2, New RectangleF(FmLoc.X + 70 + 100 + ((XX \ 8) * GapY), FmLoc.Y + 42 + 25 + ((XX Mod 8) * 50), 100, 25), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    XX += 1
                Next
                Font.Dispose()
                Font2.Dispose()
            End Using
            RaiseEvent DialogOpened()

            Me.bResult = True

            ' Assigning the WithEvents field is what hooks cMSG_OK_Click to this dialog. Without
            ' it the wait loop below would never end.
            Me.cMSG = New Overlays.ConfirmDialog(GameData.MainForm, FmLoc, FmSize, Bmp, "はい", "いいえ")
            Me.cMSG.ShowMessage("", False, False, 10)

            ' The dialog is waited for by polling. DoEvents keeps the UI running until
            ' cMSG_OK_Click clears bResult, which is the only place it is cleared. Disp was
            ' disabled first so the trade buttons cannot re-enter this handler meanwhile.
            Application.DoEvents()
            Do
                Threading.Thread.Sleep(100)
                Application.DoEvents()
            Loop While Me.bResult
            Application.DoEvents()
            ' Bmp is the dialog's image, so it is disposed only after the wait ends.
            Bmp.Dispose()
            ' Disp is raised back over the dialog before the dialog is torn down.
            Me.Disp.BringToFront()
            Me.cMSG.CloseDialog()
            Me.cMSG = Nothing
            RaiseEvent DialogClosed()
            Me.Disp.Enabled = True
        End If

        ' Resets the button. cShow below calls cStockWrite, which re-decides fxs from the now
        ' cleared sliders.
        Me.cBuy.Active = False
        Me.cBuy.ResetState()
        Me.cShow()
        GameData.DrawVoyageReport(Me.Disp)
    End Sub
    Private Sub cStockWrite()
        Dim Mana As Integer = GameData.CurrentVoyage.CalculateCargoCapacity
        Dim mNum As Integer = 0
        Dim mKanwa As Integer = 0
        Dim mSum As Integer = Me.SellItem.Count

        '所持金
        Dim mSelRect As New Rectangle
        With mSelRect
            .Location = New Point(800, 420)
            .Size = New Size(300, 80)
        End With
        '特産品のテキストを表示する座標

        Dim mFont As Font = New Font("MS UI Gothic", 14)
        Dim mRed As Boolean = False
        Using G As Graphics = Graphics.FromImage(Me.Disp.Image)

            '特産品の種類枠
            G.DrawImage(GameData.Images.GetImage("交易所"), mSelRect.Left, mSelRect.Top, New Rectangle(mSelRect.Left - 320, mSelRect.Top - 0, mSelRect.Width, mSelRect.Height), GraphicsUnit.Pixel)
            Calc.FillShade(G, mSelRect.Location, mSelRect.Size, Color.Black, 50)


            Calc.DrawText(G, "貨物種類", mFont, New RectangleF(mSelRect.Left, mSelRect.Top, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Near, False)
            Calc.DrawText(G, "貨物数", mFont, New RectangleF(mSelRect.Left, mSelRect.Top + 20, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Near, False)
            Calc.DrawText(G, "代金", mFont, New RectangleF(mSelRect.Left, mSelRect.Top + 40, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Near, False)
            Calc.DrawText(G, "所持金", mFont, New RectangleF(mSelRect.Left, mSelRect.Top + 60, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Near, False)

            ' In buy mode the button is enabled only when some slider is above zero and no limit
            ' is passed. The limits are at most 10 cargo kinds, total cargo within
            ' CurrentVoyage.dtf, and cost within Text.gkx. Any passed limit is drawn in red.
            If Me.Kobai = False Then

                For i As Integer = 0 To 4
                    If Me.cAddItem(i).Visible Then
                        Dim NowSell As Boolean = False
                        For Each mData As Row In Me.SellItem
                            If Me.bArrow(i) = CInt(mData.Cell(0)) Then NowSell = True : Exit For
                        Next
                        ' A kind already in the hold adds no new kind. For example, 8 kinds held
                        ' plus 3 new ones gives 11, which blocks the purchase.
                        If NowSell = False Then
                            If Me.cAddItem(i).Value > 0 Then mSum += 1
                        End If
                        If Me.cAddItem(i).Value > 0 Then

                            mNum += Me.cAddItem(i).Value
                            mRed = True

                        End If
                        mKanwa += (Me.cAddItem(i).Value * CInt(Me.cStockPrice(i).Caption))

                    End If
                Next
                ' Cargo already aboard counts toward capacity together with the amounts being
                ' bought.
                For Each mData As Row In Me.SellItem
                    mNum += CInt(mData.Cell(1))
                Next
                If mSum > 10 Then
                    Calc.DrawText(G, mSum, mFont, New RectangleF(mSelRect.Left + 100, mSelRect.Top, 100, 20), Color.Red, StringAlignment.Far, StringAlignment.Near, False)
                    mRed = False
                Else
                    Calc.DrawText(G, mSum, mFont, New RectangleF(mSelRect.Left + 100, mSelRect.Top, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                End If
                Calc.DrawText(G, "/ 10", mFont, New RectangleF(mSelRect.Left + 200, mSelRect.Top, 100, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                If mNum > Mana Then
                    Calc.DrawText(G, mNum, mFont, New RectangleF(mSelRect.Left + 100, mSelRect.Top + 20, 100, 20), Color.Red, StringAlignment.Far, StringAlignment.Near, False)
                    mRed = False
                Else
                    Calc.DrawText(G, mNum, mFont, New RectangleF(mSelRect.Left + 100, mSelRect.Top + 20, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                End If
                Calc.DrawText(G, "/ " & Mana, mFont, New RectangleF(mSelRect.Left + 200, mSelRect.Top + 20, 100, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)

                If mKanwa > GameData.Text.Money Then
                    Calc.DrawText(G, mKanwa, mFont, New RectangleF(mSelRect.Left + 100, mSelRect.Top + 40, 190, 20), Color.Red, StringAlignment.Far, StringAlignment.Near, False)
                    mRed = False
                Else
                    Calc.DrawText(G, mKanwa, mFont, New RectangleF(mSelRect.Left + 100, mSelRect.Top + 40, 190, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                End If
                Calc.DrawText(G, GameData.Text.Money, mFont, New RectangleF(mSelRect.Left + 100, mSelRect.Top + 60, 190, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
            Else
                '********************************************************************************
                For Each mData As Row In Me.SellItem
                    mNum += CInt(mData.Cell(1))
                Next

                ' Sell mode never marks a limit red, since cargo only goes down. A kind counts as
                ' gone only when its whole amount is sold.
                For i As Integer = 0 To 9
                    If Me.cAddItem(i).Visible Then
                        If Me.cAddItem(i).Value > 0 Then
                            mRed = True
                            mNum -= Me.cAddItem(i).Value
                            If Me.cAddItem(i).Value = Me.cAddItem(i).Maximum Then mSum -= 1
                            mKanwa += (Me.cAddItem(i).Value * CInt(Me.cStockPrice(i).Caption))
                        End If
                    End If
                Next
                Calc.DrawText(G, mSum, mFont, New RectangleF(mSelRect.Left + 100, mSelRect.Top, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                Calc.DrawText(G, "/ 10", mFont, New RectangleF(mSelRect.Left + 200, mSelRect.Top, 100, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)

                '********************************************************************************
                Calc.DrawText(G, mNum, mFont, New RectangleF(mSelRect.Left + 100, mSelRect.Top + 20, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                Calc.DrawText(G, "/ " & Mana, mFont, New RectangleF(mSelRect.Left + 200, mSelRect.Top + 20, 100, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)

                Calc.DrawText(G, mKanwa, mFont, New RectangleF(mSelRect.Left + 100, mSelRect.Top + 40, 190, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)

                Calc.DrawText(G, GameData.Text.Money, mFont, New RectangleF(mSelRect.Left + 100, mSelRect.Top + 60, 190, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
            End If
        End Using
        ' fxs follows mRed, so every redraw re-decides whether the trade button can be used.
        Me.cBuy.Active = mRed
        Me.Disp.Refresh()
        mFont.Dispose()

    End Sub

    Private Sub cMSG_OK_Click() Handles cMSG.Closed
        Me.bResult = False
    End Sub
    Private Sub CopyClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Index As Integer = CType(sender, PictureBox).Tag
        Dim Mana As Integer = GameData.CurrentVoyage.CalculateCargoCapacity
        Dim mSum As Integer = Me.SellItem.Count
        Dim mNum As Integer = 0
        Dim mKanwa As Integer = 0
        Dim mSwitch As Boolean = True
        Dim CopyVal As Integer = 0
        ' The clicked slot's own amount is left out of mNum, so its value gets replaced rather
        ' than added to. Its cost still counts in mKanwa, and nothing changes if any limit is
        ' already passed.
        For i As Integer = 0 To 4
            If Me.cAddItem(i).Visible = True Then
                Dim NowSell As Boolean = False
                For Each mData As Row In Me.SellItem
                    If Me.bArrow(i) = CInt(mData.Cell(0)) Then NowSell = True : Exit For
                Next
                If NowSell = False Then
                    If Me.cAddItem(i).Value > 0 Then mSum += 1
                End If
                If Me.cAddItem(i).Value > 0 AndAlso i <> Index Then
                    mNum += Me.cAddItem(i).Value
                End If
                mKanwa += (Me.cAddItem(i).Value * CInt(Me.cStockPrice(i).Caption))
            End If
        Next
        For Each mData As Row In Me.SellItem
            mNum += CInt(mData.Cell(1))
        Next
        If mSum > 10 Then mSwitch = False
        If mNum > Mana Then mSwitch = False
        If mKanwa > GameData.Text.Money Then mSwitch = False
        If mSwitch Then

            ' Worked example: capacity 100, with 60 aboard and 10 in another slot, leaves 30. A
            ' dlk cap of 25 lowers that to 25. At unit price Range 50 and 1000 money, 1250 is too
            ' much, so 1000 \ 50 = 20. A result of 0 or less leaves the slider as it was.
            CopyVal = Mana - mNum
            If CopyVal > GameData.Master.GetStock(Me.bArrow(Index)) Then CopyVal = GameData.Master.GetStock(Me.bArrow(Index))
            Dim CItem As ItemRecord2 = GameData.Index.GetTradeGood(Me.bArrow(Index))
            ' CItem.Range is the same unit price that cBuy_Click charges on a purchase.
            If CItem.BasePrice * CopyVal > GameData.Text.Money Then CopyVal = GameData.Text.Money \ CItem.BasePrice
            If CopyVal > 0 Then Me.cAddItem(Index).Value = CopyVal
        End If
    End Sub
    Private Sub BuyZeroClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Index As Integer = CType(sender, PictureBox).Tag
        Me.cAddItem(Index).Value = 0
    End Sub

    Public Delegate Sub CloseHandler()
    Public Delegate Sub DialogOpenedHandler()
    Public Delegate Sub DialogClosedHandler()
End Class
