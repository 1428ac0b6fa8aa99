Public Class ShipyardPanel2
#Region "基本処理"
    Public Delegate Sub RefreshHandler()
    Public Event Refreshed As RefreshHandler
    Private WithEvents Disp As PictureBox
    Private WithEvents cPort, cBuy As ActionButton
    Private WithEvents cList, cGunList As ItemListBox
    Private WithEvents csGun, csSailor, csFood, csCargo, csShell As ValueSlider
    Private cCheck(5) As CellControl
    Private cCharterLost() As Integer
    Private CsNow(4) As ActionButton
    Private CsNowHave(4) As ActionButton
    Private CsNeedHave(4) As ActionButton
    Private BuySp As ProfileRecord
    Private portList As Integer

    Private Enum PortSection As Integer
        Harbor = 0
        Shipyard = 1
        Shop = 2
        Crew = 3
        Cargo = 4
    End Enum
#End Region

#Region "画像の初期化"
    Private Sub sum(ByVal port As Integer)
        'bmpの設定
        Using gr = Graphics.FromImage(Disp.Image)
            ' Source x 630 is 950 - 320, so this copies back the background under the port-info
            ' panel before it is drawn again.
            gr.DrawImage(GameData.Images.getImage("造船所"), 950, 25, New Rectangle(630, 25, 170, 200), GraphicsUnit.Pixel)

            '港が選ばれている場合
            If (port > 0) Then
                Calc.FillShade(gr, New Point(950, 110), New Size(125, 100), Color.Black, 50)
                Dim myfont As New Font("MS UI Gothic", 14)
                Dim city As ProfileRecord = GameData.Index.GetShipType(port)
                Dim s As Size = GameData.Images.GetImageSize(city.Name & "東")
                ' The name image is placed so that its bottom edge sits at y = 105, just above the
                ' panel.
                gr.DrawImage(GameData.Images.getImage(city.Name & "東"), 950, 105 - s.Height, New Rectangle(0, 0, s.Width, s.Height), GraphicsUnit.Pixel)

                Dim bname() As String = {"船員数", "食料数", "貨物数", "砲弾数"}
                ' These are the per-room capacities for crew, food, cargo and shells. The same
                ' values are used to work out the need column.
                Dim bvalue() As String = {city.CrewPerRoom, city.FoodPerRoom, city.CargoPerRoom, city.ShotsPerRoom}
                Dim i As Integer
                For i = 0 To bname.Length - 1
                    Calc.DrawText(gr, bname(i), myfont, New RectangleF(950, 110 + 25 * i, 80, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                    Calc.DrawText(gr, bvalue(i), myfont, New RectangleF(1020, 110 + 25 * i, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                Next
                myfont.Dispose()
            End If
        End Using
        Disp.Refresh()
    End Sub
#End Region

    Private Sub lsshow()
        cList.SetItems(GameData.Table.GetColumns("造船所"), GameData.CurrentVoyage.GetShipyardRows(GameData.Text.CurrentIsland))
        cGunList.SetItems(GameData.Table.GetColumns("大砲"), GameData.CurrentVoyage.GetCannonRows())
        ' The gun list stays hidden until a ship is chosen in clList3.
        cGunList.Visible = False
    End Sub
    Public Sub Show()
        lsshow()
        GameData.DrawVoyageReport(Disp)
        Disp.BringToFront()
        ' The display is enabled here and disabled again when leaving through licCheck or after a
        ' purchase.
        Disp.Enabled = True
    End Sub
    Public Sub New(ByRef f As Form)
        '画像の初期化
        Disp = New PictureBox
        Dim bm As Bitmap = New Bitmap(f.Width, f.Height)
        Using gr = Graphics.FromImage(bm)
            gr.DrawImage(GameData.Images.getImage("出航"), 0, 0, New Rectangle(0, 0, bm.Width, bm.Height), GraphicsUnit.Pixel)
            gr.DrawImage(GameData.Images.getImage("造船所"), 320, 0, New Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(f.Width, f.Height)
            .Image = bm
            .Enabled = False
            .Visible = True
            f.Controls.Add(Disp)
        End With

        '基本操作
        cPort = New ActionButton(New Point(965, 602), New Size(150, 25))
        With cPort
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "港に戻る"
            Disp.Controls.Add(cPort)
        End With

        cList = New ItemListBox(New Point(345, 25), Disp.Image, False)
        With cList
            .FlickEnabled = False
            .ScrollWidth = 21
            .SetScrollImage(GameData.Images.getImage("スクロール"))
        End With
        Disp.Controls.Add(cList)

        cBuy = New ActionButton(New Point(965, 562), New Size(150, 25))
        With cBuy
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "購入"
            .active = False
            Disp.Controls.Add(cBuy)
        End With

        cGunList = New ItemListBox(New Point(345, 125), Disp.Image, False)
        With cGunList
            .FlickEnabled = False
            .ScrollWidth = 21
            .SetScrollImage(GameData.Images.getImage("スクロール"))
        End With
        Disp.Controls.Add(cGunList)


        Dim portsubX As Integer = 340
        csGun = New ValueSlider(New Point(320 + portsubX, 140), New Size(200, 20))
        With csGun
            .Visible = False
            .Maximum = 20
            .SetScrollImage(GameData.Images.getImage("スクロール"))
            .SetBackground(Disp.Image)
        End With
        Disp.Controls.Add(csGun)
        csSailor = New ValueSlider(New Point(320 + portsubX, 170), New Size(200, 20))
        With csSailor
            .Visible = False
            .SetScrollImage(GameData.Images.getImage("スクロール"))
            .SetBackground(Disp.Image)
            .Maximum = 20
        End With
        Disp.Controls.Add(csSailor)
        csFood = New ValueSlider(New Point(320 + portsubX, 200), New Size(200, 20))
        With csFood
            .Visible = False
            .SetScrollImage(GameData.Images.getImage("スクロール"))
            .SetBackground(Disp.Image)
            .Maximum = 20
        End With
        Disp.Controls.Add(csFood)
        csCargo = New ValueSlider(New Point(320 + portsubX, 230), New Size(200, 20))
        With csCargo
            .Visible = False
            .Maximum = 20
            .SetScrollImage(GameData.Images.getImage("スクロール"))
            .SetBackground(Disp.Image)
        End With
        Disp.Controls.Add(csCargo)
        csShell = New ValueSlider(New Point(320 + portsubX, 260), New Size(200, 20))
        With csShell
            .Visible = False
            .Maximum = 20
            .SetScrollImage(GameData.Images.getImage("スクロール"))
            .SetBackground(Disp.Image)
        End With
        Disp.Controls.Add(csShell)

        Dim bname() As String = {"大砲数", "船員室", "食料室", "貨物室", "砲弾室"}
        Dim f2 As New Font("MS UI Gothic", 16, FontStyle.Bold)
        Dim i As Integer
        For i = 0 To 4
            ' Row i lines up with the slider at y = 140 + 30 * i. Row 0 is the gun count and rows
            ' 1 to 4 are the four room sliders.
            CsNow(i) = New ActionButton(New Point(320 + portsubX - 80, 140 + i * 30), New Size(80, 20))
            With CsNow(i)
                .FontSize = 14
                .BorderWidth = 0
                .BackAlpha = 20
                .FillColor = Color.Black
                .TextColor = Color.White
                .active = False
                .SetBackground(Disp.Image)
                .Caption = bname(i)
                .Visible = False
            End With
            Disp.Controls.Add(CsNow(i))

            CsNowHave(i) = New ActionButton(New Point(320 + portsubX + 200, 140 + i * 30), New Size(40, 20))
            With CsNowHave(i)
                .FontSize = 14
                .BorderWidth = 0
                .BackAlpha = 20
                .FillColor = Color.Black
                .TextColor = Color.White
                .TextAlign = StringAlignment.Far
                .active = False
                .SetBackground(Disp.Image)
                ' The gun row has no "/" and an empty need column, because guns use no capacity
                ' value.
                .Caption = 0
                If (i > 0) Then
                    .Caption = 0 & "/"
                End If
                .Visible = False
            End With
            Disp.Controls.Add(CsNowHave(i))

            CsNeedHave(i) = New ActionButton(New Point(320 + portsubX + 240, 140 + i * 30), New Size(40, 20))
            With CsNeedHave(i)
                .FontSize = 14
                .BorderWidth = 0
                .BackAlpha = 20
                .FillColor = Color.Black
                .TextColor = Color.White
                .TextAlign = StringAlignment.Far
                .active = False
                .SetBackground(Disp.Image)
                .Caption = 0
                If (i = 0) Then
                    .Caption = ""
                End If
                .Visible = False
            End With
            Disp.Controls.Add(CsNeedHave(i))
        Next

        Dim bname2() As String = {"調理室", "娯楽室", "診察室", "火薬室", "工作室", "資材室"}
        ' These are the special room costs, in the same order as bname2. BuyCheck, cBuyEnd and the
        ' flag mapping all rely on this order.
        cCharterLost = New Integer() {2500, 1500, 5000, 7500, 10000, 3000}
        For i = 0 To 5
            cCheck(i) = New CellControl(New Point(320 + portsubX - 80, 330 + i * 30), New Size(200, 20), CellControl.CheckBoxStyle.Check, 0)
            With cCheck(i)
                .FontSize = 14
                .TextColor = Color.White
                .setCheck(Disp.Image, GameData.Images.getImage("check"), bname2(i) & " (費用+" & cCharterLost(i) & ")", False, True)
                .BackAlpha = 50
                .FillColor = Color.Black
                .Visible = False
                .Enabled = True
                ' Toggling a special room changes both cost and room usage, so the button state is
                ' checked again.
                AddHandler .Clicked, AddressOf cclend
            End With
            Disp.Controls.Add(cCheck(i))
        Next
        f2.Dispose()
    End Sub
#Region "船の編成(沿岸部)"
    ''' <summary>
    ''' Leaving the screen resets the selection only if a ship was chosen. In every case it disables
    ''' the display and raises Refreshed so the owner can redraw.
    ''' </summary>
    Private Sub licCheck() Handles cPort.Clicked
        If (portList > 0) Then
            Dim crect As Rectangle
            Dim i As Integer

            For i = 0 To 4
                CsNow(i).Visible = False
                CsNowHave(i).Visible = False
                CsNeedHave(i).Visible = False
            Next

            csCargo.Visible = False
            csFood.Visible = False
            csSailor.Visible = False
            csShell.Visible = False
            For i = 0 To 5
                cCheck(i).Visible = False
            Next

            cGunList.Visible = False
            csGun.Visible = False
            cGunList.Visible = False

            For i = 0 To 5
                cCheck(i).Checked = False
                cCheck(i).Visible = False
            Next

            For i = 0 To 4
                CsNow(i).Visible = False
                CsNowHave(i).Visible = False
                CsNeedHave(i).Visible = False
            Next
            csCargo.Value = 0
            csCargo.Visible = False
            csFood.Visible = False
            csSailor.Visible = False
            csShell.Value = 0
            csShell.Visible = False
            csGun.Visible = False
            csGun.Value = 0

            portList = 0
            sum(0)
            ' The constructor draws the 造船所 image at x = 320. Copying the same source rectangle
            ' back to 320 + Left erases the cost summary panel.
            crect = New Rectangle(580, 330, 210, 200)
            Using gr = Graphics.FromImage(Disp.Image)
                gr.DrawImage(GameData.Images.getImage("造船所"), 320 + crect.Left, 0 + crect.Top, New Rectangle(crect.Left, crect.Top, crect.Width, crect.Height), GraphicsUnit.Pixel)
            End Using
            Disp.Refresh()
        End If
        Disp.Enabled = False
        RaiseEvent Refreshed()
    End Sub
    Private Sub licChange() Handles cList.PointerLeft
        ' This redraws the chosen ship's info, because hovering or selecting another item may have
        ' replaced it.
        sum(portList)
    End Sub
    ''' <summary>
    ''' Activating an item only previews its stats. Selection and pricing happen in clList3.
    ''' </summary>
    Private Sub clClik(ByVal page As Integer, ByVal same As Integer) Handles cList.ItemPointed
        Dim setnum As Integer
        setnum = cList.GetValue(page, "ID")
        sum(setnum)
    End Sub
    Private Sub clList3(ByVal page As Integer, ByVal same As Integer) Handles cList.SelectionChanged
        If (cList.IsChecked(page)) Then
            Dim MaxSailor As Integer
            portList = cList.GetValue(page, "ID")
            ' BuySp is set only here. The slider handlers read it, and the sliders are only
            ' visible after this branch has run.
            BuySp = GameData.Index.GetShipType(portList)
            For i As Integer = 1 To 5
                ' Picks the smallest sailor room count from 1 to 5 whose crew capacity (CrewPerRoom
                ' per room) reaches RequiredCrew. For example, CrewPerRoom = 10 and RequiredCrew = 25 gives 3
                ' rooms, because 30 >= 25. If no count up to 5 is enough, the sailor bounds stay
                ' as they were and MaxSailor stays 0.
                If (BuySp.CrewPerRoom * i >= BuySp.RequiredCrew) Then
                    csSailor.Minimum = i
                    csSailor.Maximum = BuySp.MaxRooms - 1
                    ' This is the room left for the other kinds once the minimum sailor rooms are
                    ' placed, minus one. For example, MaxRooms = 12 and i = 3 gives 12 - 3 - 1 = 8,
                    ' so cargo and shells go up to 8 and food up to 9.
                    MaxSailor = BuySp.MaxRooms - i - 1
                    Exit For
                End If
            Next

            For i As Integer = 1 To 4
                CsNow(i).Visible = True
                CsNowHave(i).Visible = True
                CsNeedHave(i).Visible = True
            Next
            csCargo.Visible = True
            csCargo.Maximum = MaxSailor
            csFood.Visible = True
            ' At least one food room is required. Its upper bound is one more than the other room
            ' kinds.
            csFood.Minimum = 1
            csFood.Maximum = MaxSailor + 1
            csSailor.Visible = True
            csShell.Visible = True
            csShell.Maximum = MaxSailor
            ' The need column starts from the sliders' current values, because food and sailor are
            ' not reset between ships.
            CsNeedHave(1).Caption = csSailor.Value * BuySp.CrewPerRoom
            CsNeedHave(2).Caption = csFood.Value * BuySp.FoodPerRoom
            CsNeedHave(3).Caption = csCargo.Value * BuySp.CargoPerRoom
            CsNeedHave(4).Caption = csShell.Value * BuySp.ShotsPerRoom

            For i As Integer = 0 To 5
                cCheck(i).Visible = True

            Next
            cGunList.Visible = True

            ' The gun count is limited by the ship's MaxCannons.
            csGun.Maximum = BuySp.MaxCannons

            ' A gun chosen for an earlier ship stays selected, so its row is shown again here.
            If (cGunList.SelectedRow >= 0) Then
                csGun.Visible = True
                CsNow(0).Visible = True
                CsNowHave(0).Visible = True
                CsNeedHave(0).Visible = True
            End If
            cBuy.active = BuyCheck()
        Else
            For i As Integer = 0 To 4
                CsNow(i).Visible = False
                CsNowHave(i).Visible = False
                CsNeedHave(i).Visible = False
            Next
            csCargo.Visible = False
            csFood.Visible = False
            csSailor.Visible = False
            csShell.Visible = False
            For i As Integer = 0 To 5
                cCheck(i).Visible = False
            Next
            cGunList.Visible = False
            csGun.Visible = False
            cBuy.active = False
            portList = 0
        End If
    End Sub
#End Region
#Region "船の編成(船)"
    ''' <summary>
    ''' Returns whether the purchase can go ahead. It also redraws the cost summary panel, which is
    ''' why every slider, gun and check handler calls it.
    ''' </summary>
    Private Function BuyCheck() As Boolean
        Dim result As Boolean = False
        Dim havepage, pnum, charterpage, gunpage As Integer
        Dim BP As ProfileRecord = GameData.Index.GetShipType(portList)
        havepage = 0
        pnum = BP.Price
        Dim sellValue As Integer = GameData.CurrentVoyage.CalculateTradeInValue()
        ' Room usage is the four slider counts plus one room for each checked special room. It is
        ' compared against the ship's room capacity, MaxRooms.
        havepage = havepage + csFood.Value
        havepage = havepage + csSailor.Value
        havepage = havepage + csShell.Value
        havepage = havepage + csCargo.Value
        Dim shellpage As Integer = 0
        Dim bRect As Rectangle
        For i As Integer = 0 To 5
            If (cCheck(i).Checked = True) Then
                shellpage = shellpage + cCharterLost(i)
                havepage = havepage + 1
            End If
        Next

        charterpage = 0
        gunpage = cGunList.SelectedRow
        If (gunpage >= 0) Then
            Dim gp As Territory
            gp = GameData.Index.GetCannon(cGunList.GetValue(gunpage, "ID"))
            ' The gun cost is the per-gun Multiplier times the gun count. A selected gun with a
            ' count of 0 costs nothing.
            charterpage = gp.Price * csGun.Value
        End If
        bRect = New Rectangle(580, 330, 210, 200)

        Using gr = Graphics.FromImage(Disp.Image)
            Dim myfont = New Font("MS UI Gothic", 14)
            gr.DrawImage(GameData.Images.getImage("造船所"), 320 + bRect.Left, 0 + bRect.Top, New Rectangle(bRect.Left, bRect.Top, bRect.Width, bRect.Height), GraphicsUnit.Pixel)
            Calc.FillShade(gr, New Point(320 + bRect.Left, 0 + bRect.Top), New Size(bRect.Width, bRect.Height), Color.Black, 50)
            Calc.DrawText(gr, "船室", myfont, New RectangleF(320 + bRect.Left, 0 + bRect.Top, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)

            If (BuySp.MaxRooms < havepage) Then
                Calc.DrawText(gr, havepage, myfont, New RectangleF(320 + bRect.Left + 80, 0 + bRect.Top, 50, 20), Color.Red, StringAlignment.Far, StringAlignment.Near, False)
            Else
                Calc.DrawText(gr, havepage, myfont, New RectangleF(320 + bRect.Left + 80, 0 + bRect.Top, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
            End If

            Calc.DrawText(gr, "/ " & BuySp.MaxRooms, myfont, New RectangleF(320 + bRect.Left + 130, 0 + bRect.Top, 70, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)

            Calc.DrawText(gr, "船代", myfont, New RectangleF(320 + bRect.Left, 0 + bRect.Top + 25, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(gr, "大砲代", myfont, New RectangleF(320 + bRect.Left, 0 + bRect.Top + 50, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(gr, "特殊室", myfont, New RectangleF(320 + bRect.Left, 0 + bRect.Top + 75, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(gr, "合計", myfont, New RectangleF(320 + bRect.Left, 0 + bRect.Top + 100, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(gr, "船売却代", myfont, New RectangleF(320 + bRect.Left, 0 + bRect.Top + 125, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(gr, "総額", myfont, New RectangleF(320 + bRect.Left, 0 + bRect.Top + 150, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(gr, "所持金", myfont, New RectangleF(320 + bRect.Left, 0 + bRect.Top + 175, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)


            Calc.DrawText(gr, pnum, myfont, New RectangleF(320 + bRect.Left + 100, 0 + bRect.Top + 25, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Calc.DrawText(gr, charterpage, myfont, New RectangleF(320 + bRect.Left + 100, 0 + bRect.Top + 50, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Calc.DrawText(gr, shellpage, myfont, New RectangleF(320 + bRect.Left + 100, 0 + bRect.Top + 75, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Calc.DrawText(gr, pnum + shellpage + charterpage, myfont, New RectangleF(320 + bRect.Left + 100, 0 + bRect.Top + 100, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Calc.DrawText(gr, sellValue, myfont, New RectangleF(320 + bRect.Left + 100, 0 + bRect.Top + 125, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            ' This shows trade-in minus cost, so a negative figure is what the player must pay.
            ' The test below uses the opposite sign.
            Calc.DrawText(gr, sellValue - (pnum + shellpage + charterpage), myfont, New RectangleF(320 + bRect.Left + 100, 0 + bRect.Top + 150, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Calc.DrawText(gr, GameData.Text.Money, myfont, New RectangleF(320 + bRect.Left + 100, 0 + bRect.Top + 175, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            myfont.Dispose()
        End Using
        Disp.Refresh()

        ' The net cost is ship price plus special rooms plus guns, minus the trade-in. For
        ' example, 20000 + 7500 + 3000 - 8000 = 22500. The purchase is allowed when this is no
        ' more than the money held. A trade-in larger than the cost gives a negative value, which
        ' always passes.
        pnum = pnum + shellpage + charterpage - sellValue
        If (pnum <= GameData.Text.Money AndAlso havepage <= BuySp.MaxRooms) Then
            result = True
        End If
        Return result
    End Function
    ''' <summary>
    ''' The cost here is worked out the same way as in BuyCheck, and the two must stay in step, or
    ''' the enabled button and the amount actually paid will disagree.
    ''' </summary>
    Private Sub cBuyEnd() Handles cBuy.Clicked
        Dim sp As PlayerStats
        Dim sPort, gvalue, gnum, gunpage As Integer
        Dim BestPort As ProfileRecord = GameData.Index.GetShipType(portList)
        sPort = BestPort.Price
        Dim sellValue As Integer = GameData.CurrentVoyage.CalculateTradeInValue()
        gvalue = 0
        gnum = 0
        gunpage = cGunList.SelectedRow
        Dim cval As Integer
        Dim crect As Rectangle
        Dim sGun As Territory
        ' A gun counts only when one is selected and its count is above 0. Otherwise gnum stays 0,
        ' which is stored as "no gun" with a gun count of 0.
        If (gunpage >= 0 AndAlso csGun.Value > 0) Then
            gnum = cGunList.GetValue(gunpage, "ID")
            sGun = GameData.Index.GetCannon(gnum)
            gvalue = sGun.Price * csGun.Value
        End If

        cval = 0
        Dim i As Integer
        For i = 0 To 5
            If (cCheck(i).Checked = True) Then
                cval = cval + cCharterLost(i)
            End If
        Next

        ' This can be negative when the trade-in is worth more than the new ship.
        sPort = sPort + cval + gvalue - sellValue

        GameData.Text.SubtractMoney(sPort)

        sp = GameData.CurrentVoyage.GetShipStats()

        Dim rli As Integer
        With sp
            .ShipTypeId = portList
            .CannonId = gnum
            If (gnum = 0) Then
                .Cannons = 0
            Else
                .Cannons = csGun.Value
            End If
            .FoodRooms = csFood.Value
            .ShotRooms = csShell.Value
            .CargoRooms = csCargo.Value
            .CrewRooms = csSailor.Value
            ' The check boxes do not map to flags in order: check 1 goes to HasRecreationRoom and check 2 goes
            ' to HasInfirmary. Keep this mapping if bname2 or cCharterLost is reordered.
            .HasGalley = cCheck(0).Checked
            .HasRecreationRoom = cCheck(1).Checked
            .HasInfirmary = cCheck(2).Checked
            .HasPowderRoom = cCheck(3).Checked
            .HasWorkshop = cCheck(4).Checked
            .HasMaterialRoom = cCheck(5).Checked


            .Durability = BuySp.MaxDurability
            .Shots = .ShotRooms * BuySp.ShotsPerRoom
            ' Crew already on board above the new sailor-room capacity is cut down to that
            ' capacity.
            If (.Crew > .CrewRooms * BuySp.CrewPerRoom) Then
                .Crew = .CrewRooms * BuySp.CrewPerRoom
            End If

            ' Cargo above the new cargo capacity (CargoPerRoom per cargo room) is passed to
            ' reliefAPPLY. For example, 450 held with 3 rooms of 100 gives 150.
            If (GameData.CurrentVoyage.TotalCargo() > BuySp.CargoPerRoom * .CargoRooms) Then
                rli = GameData.CurrentVoyage.TotalCargo() - BuySp.CargoPerRoom * .CargoRooms
                GameData.CurrentVoyage.DiscardCargo(rli)
            End If
        End With

        GameData.CurrentVoyage.SetShipStats(sp)

        ' This reset is the same as the one in licCheck, except that it always runs. Only the
        ' cargo, shell and gun sliders are set back to 0; food and sailor keep their values.
        For i = 0 To 4
            CsNow(i).Visible = False
            CsNowHave(i).Visible = False
            CsNeedHave(i).Visible = False
        Next

        csCargo.Visible = False
        csFood.Visible = False
        csSailor.Visible = False
        csShell.Visible = False
        For i = 0 To 5
            cCheck(i).Visible = False
        Next

        cGunList.Visible = False
        csGun.Visible = False
        cGunList.Visible = False

        For i = 0 To 5
            cCheck(i).Checked = False
            cCheck(i).Visible = False
        Next

        For i = 0 To 4
            CsNow(i).Visible = False
            CsNowHave(i).Visible = False
            CsNeedHave(i).Visible = False
        Next
        csCargo.Value = 0
        csCargo.Visible = False
        csFood.Visible = False
        csSailor.Visible = False
        csShell.Value = 0
        csShell.Visible = False
        csGun.Visible = False
        csGun.Value = 0

        portList = 0
        sum(0)
        crect = New Rectangle(580, 330, 210, 200)
        Using gr = Graphics.FromImage(Disp.Image)
            gr.DrawImage(GameData.Images.getImage("造船所"), 320 + crect.Left, 0 + crect.Top, New Rectangle(crect.Left, crect.Top, crect.Width, crect.Height), GraphicsUnit.Pixel)
        End Using
        Disp.Refresh()
        cBuy.active = False
        cBuy.ResetState()
        Disp.Enabled = False
        RaiseEvent Refreshed()
    End Sub
    Private Sub cGunListChange(ByVal page As Integer, same As Integer) Handles cGunList.SelectionChanged


        ' Both branches call BuyCheck again, because the gun cost depends on whether a gun is
        ' selected.
        If (cGunList.IsChecked(page)) Then
            csGun.Visible = True
            CsNow(0).Visible = True
            CsNowHave(0).Visible = True
            CsNeedHave(0).Visible = True

            cBuy.active = BuyCheck()
        Else
            csGun.Visible = False
            CsNow(0).Visible = False
            CsNowHave(0).Visible = False
            CsNeedHave(0).Visible = False

            cBuy.active = BuyCheck()

        End If
    End Sub
#End Region

#Region "船"
    Private Sub csGunChange(ByRef page As Integer, ByRef same As Boolean) Handles csGun.ValueChanged

        '建造の数に関するものは値の変わるラベルを変えておく
        CsNowHave(0).Caption = page & " "
        cBuy.active = BuyCheck()
    End Sub
    Private Sub csSailorChange(ByRef page As Integer, ByRef same As Boolean) Handles csSailor.ValueChanged

        CsNowHave(1).Caption = page & "/"
        ' The need value is this kind's capacity per room times the room count. For example, 10
        ' per room times 4 rooms is 40.
        CsNeedHave(1).Caption = BuySp.CrewPerRoom * page
        cBuy.active = BuyCheck()
    End Sub
    Private Sub csFoodChange(ByRef page As Integer, ByRef same As Boolean) Handles csFood.ValueChanged

        CsNowHave(2).Caption = page & "/"
        CsNeedHave(2).Caption = BuySp.FoodPerRoom * page
        cBuy.active = BuyCheck()

    End Sub
    Private Sub csCargoChange(ByRef page As Integer, ByRef same As Boolean) Handles csCargo.ValueChanged

        CsNowHave(3).Caption = page & "/"
        CsNeedHave(3).Caption = BuySp.CargoPerRoom * page
        cBuy.active = BuyCheck()

    End Sub
    Private Sub csShellChange(ByRef page As Integer, ByRef same As Boolean) Handles csShell.ValueChanged

        CsNowHave(4).Caption = page & "/"
        CsNeedHave(4).Caption = BuySp.ShotsPerRoom * page
        cBuy.active = BuyCheck()

    End Sub
    Private Sub cclend(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        cBuy.active = BuyCheck()
    End Sub
#End Region
End Class
