''' <summary>
''' Runs a shipyard screen drawn onto one PictureBox bitmap that covers the owner form, where the
''' player picks a ship type, sets room counts with sliders, ticks special rooms, optionally picks a
''' cannon, and buys. Show loads the ship and cannon lists and enables the display, and choosing a
''' ship in cList reveals the sliders and check boxes and sets their bounds from that ship's
''' ProfileRecord. Every slider, check box and gun-list change calls CanBuy, which redraws the cost
''' panel and decides whether the buy button is active. cBuy_Clicked charges the money, writes the
''' new PlayerStats, resets the controls and raises Closed, as leaving through cPort does.
''' selectedShipId and shipType are the shared state, and 0 in selectedShipId means no ship is
''' chosen.
''' </summary>
Public Class ShipyardPanel2
#Region "基本処理"
    ''' <summary>
    ''' Parameterless signature for Closed, so the owner only learns that the screen was left and
    ''' must redraw on its own.
    ''' </summary>
    Public Delegate Sub RefreshHandler()
    Public Event Closed As RefreshHandler
    ''' <summary>
    ''' Disp holds the whole screen as one bitmap; the buttons, lists and sliders are its child
    ''' controls and are handed Disp.Image as background, so drawing on that bitmap is what the
    ''' player sees.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    Private WithEvents cPort, cBuy As ActionButton
    Private WithEvents cList, cGunList As ItemListBox
    Private WithEvents csGun, csSailor, csFood, csCargo, csShell As ValueSlider
    ''' <summary>
    ''' Six special-room check boxes, indexes 0 to 5, in the same order as roomNames and roomCosts
    ''' in the constructor.
    ''' </summary>
    Private roomChecks(5) As CellControl
    Private roomCosts() As Integer
    ''' <summary>
    ''' Five rows of the slider table: index 0 is the gun count and 1 to 4 are sailor, food, cargo
    ''' and shell rooms; roomCountLabels and capacityLabels use the same indexes.
    ''' </summary>
    Private rowCaptions(4) As ActionButton
    Private roomCountLabels(4) As ActionButton
    ''' <summary>
    ''' Total capacity for each row, the room count times the ship's per-room value; row 0 keeps an
    ''' empty caption.
    ''' </summary>
    Private capacityLabels(4) As ActionButton
    ''' <summary>
    ''' Ship type of the current selection, read by the slider handlers, by CanBuy for MaxRooms and
    ''' by cBuy_Clicked for the per-room values.
    ''' </summary>
    Private shipType As ProfileRecord
    ''' <summary>
    ''' Ship type ID chosen in cList; 0 means none is chosen, and leaving, deselecting or buying
    ''' sets it back to 0.
    ''' </summary>
    Private selectedShipId As Integer

    Private Enum PortSection As Integer
        Harbor = 0
        Shipyard = 1
        Shop = 2
        Crew = 3
        Cargo = 4
    End Enum
#End Region

#Region "画像の初期化"
    ''' <summary>
    ''' Redraws the ship preview box at the right of the screen. The first DrawImage copies the
    ''' matching patch of the 造船所 image back (source x 630 plus the 320 offset used in the
    ''' constructor gives 950), erasing the previous preview, so calling it with 0 just clears the
    ''' box.
    ''' </summary>
    Private Sub DrawShipInfo(ByVal shipId As Integer)
        'bmpの設定
        Using gr = Graphics.FromImage(Disp.Image)
            gr.DrawImage(GameData.Images.getImage("造船所"), 950, 25, New Rectangle(630, 25, 170, 200), GraphicsUnit.Pixel)

            '港が選ばれている場合
            If (shipId > 0) Then
                ' Darkens the area under the four stat rows so the white text stays readable.
                Calc.FillShade(gr, New Point(950, 110), New Size(125, 100), Color.Black, 50)
                Dim myfont As New Font("MS UI Gothic", 14)
                Dim city As ProfileRecord = GameData.Index.GetShipType(shipId)
                ' The ship picture is bottom-aligned to y 105: a picture 60 pixels high is drawn
                ' from y 45, just above the shaded stats.
                Dim s As Size = GameData.Images.GetImageSize(city.Name & "東")
                gr.DrawImage(GameData.Images.getImage(city.Name & "東"), 950, 105 - s.Height, New Rectangle(0, 0, s.Width, s.Height), GraphicsUnit.Pixel)

                Dim bname() As String = {"船員数", "食料数", "貨物数", "砲弾数"}
                ' Per-room capacities in the same order as bname; each Integer is converted to its
                ' string form for DrawText.
                Dim bvalue() As String = {city.CrewPerRoom, city.FoodPerRoom, city.CargoPerRoom, city.ShotsPerRoom}
                Dim i As Integer
                For i = 0 To bname.Length - 1
                    ' Each row goes 25 pixels lower, so i = 3 is drawn at y 185, with the label
                    ' from x 950 and the value right-aligned in the box starting at x 1020.
                    Calc.DrawText(gr, bname(i), myfont, New RectangleF(950, 110 + 25 * i, 80, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                    Calc.DrawText(gr, bvalue(i), myfont, New RectangleF(1020, 110 + 25 * i, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                Next
                myfont.Dispose()
            End If
        End Using
        ' Refresh is needed because drawing straight into Disp.Image does not repaint the
        ' PictureBox by itself.
        Disp.Refresh()
    End Sub
#End Region

    ''' <summary>
    ''' Fills cList with the shipyard rows for the current island and cGunList with the cannon rows,
    ''' each with its own column set.
    ''' </summary>
    Private Sub LoadLists()
        cList.SetItems(GameData.Table.GetColumns("造船所"), GameData.CurrentVoyage.GetShipyardRows(GameData.Text.CurrentIsland))
        cGunList.SetItems(GameData.Table.GetColumns("大砲"), GameData.CurrentVoyage.GetCannonRows())
        ' The gun list stays hidden until a ship is chosen in cList_SelectionChanged.
        cGunList.Visible = False
    End Sub
    ''' <summary>
    ''' Reloads both lists on every call so they match the current island and voyage, lets GameData
    ''' draw the voyage report onto Disp, and brings Disp above the owner's other controls.
    ''' </summary>
    Public Sub Show()
        LoadLists()
        GameData.DrawVoyageReport(Disp)
        Disp.BringToFront()
        ' The display is enabled here and disabled again when leaving through cPort_Clicked or after a
        ' purchase.
        Disp.Enabled = True
    End Sub
    ''' <summary>
    ''' Builds every control once; Show only reloads data. The canvas is the owner's size, with the
    ''' 出航 image as background and an 800 by 600 part of the 造船所 image placed at x 320, which is why
    ''' later code adds 320 to coordinates taken from that image. The display starts disabled until
    ''' Show.
    ''' </summary>
    Public Sub New(ByRef owner As Form)
        '画像の初期化
        Disp = New PictureBox
        Dim canvas As Bitmap = New Bitmap(owner.Width, owner.Height)
        Using gr = Graphics.FromImage(canvas)
            gr.DrawImage(GameData.Images.getImage("出航"), 0, 0, New Rectangle(0, 0, canvas.Width, canvas.Height), GraphicsUnit.Pixel)
            gr.DrawImage(GameData.Images.getImage("造船所"), 320, 0, New Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = canvas
            .Enabled = False
            .Visible = True
            owner.Controls.Add(Disp)
        End With

        '基本操作
        cPort = New ActionButton(New Point(965, 602), New Size(150, 25))
        With cPort
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "港に戻る"
            Disp.Controls.Add(cPort)
        End With

        ' The ship list sits at the top of the shipyard area; cGunList is placed 100 pixels lower
        ' in the same column.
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
            ' The buy button starts inactive and is only switched on by the result of CanBuy.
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


        ' Sliders start at x 660 (320 + 340) and are stacked 30 pixels apart from y 140 in the
        ' same order as rowCaptions: gun, sailor, food, cargo, shell.
        Dim sliderLeft As Integer = 340
        csGun = New ValueSlider(New Point(320 + sliderLeft, 140), New Size(200, 20))
        With csGun
            .Visible = False
            ' Every slider starts with a maximum of 20; cList_SelectionChanged replaces the
            ' sailor, food, cargo and shell bounds and the gun maximum once a ship is chosen.
            .Maximum = 20
            .SetScrollImage(GameData.Images.getImage("スクロール"))
            .SetBackground(Disp.Image)
        End With
        Disp.Controls.Add(csGun)
        csSailor = New ValueSlider(New Point(320 + sliderLeft, 170), New Size(200, 20))
        With csSailor
            .Visible = False
            .SetScrollImage(GameData.Images.getImage("スクロール"))
            .SetBackground(Disp.Image)
            .Maximum = 20
        End With
        Disp.Controls.Add(csSailor)
        csFood = New ValueSlider(New Point(320 + sliderLeft, 200), New Size(200, 20))
        With csFood
            .Visible = False
            .SetScrollImage(GameData.Images.getImage("スクロール"))
            .SetBackground(Disp.Image)
            .Maximum = 20
        End With
        Disp.Controls.Add(csFood)
        csCargo = New ValueSlider(New Point(320 + sliderLeft, 230), New Size(200, 20))
        With csCargo
            .Visible = False
            .Maximum = 20
            .SetScrollImage(GameData.Images.getImage("スクロール"))
            .SetBackground(Disp.Image)
        End With
        Disp.Controls.Add(csCargo)
        csShell = New ValueSlider(New Point(320 + sliderLeft, 260), New Size(200, 20))
        With csShell
            .Visible = False
            .Maximum = 20
            .SetScrollImage(GameData.Images.getImage("スクロール"))
            .SetBackground(Disp.Image)
        End With
        Disp.Controls.Add(csShell)

        Dim rowNames() As String = {"大砲数", "船員室", "食料室", "貨物室", "砲弾室"}
        Dim f2 As New Font("MS UI Gothic", 16, FontStyle.Bold)
        Dim i As Integer
        ' Each row i gets three labels at y 140 + 30i: the caption left of its slider at x 580,
        ' the room count right of it at x 860 and the capacity after that at x 900.
        For i = 0 To 4
            rowCaptions(i) = New ActionButton(New Point(320 + sliderLeft - 80, 140 + i * 30), New Size(80, 20))
            With rowCaptions(i)
                .FontSize = 14
                .BorderWidth = 0
                .BackAlpha = 20
                .FillColor = Color.Black
                .TextColor = Color.White
                .active = False
                .SetBackground(Disp.Image)
                .Caption = rowNames(i)
                .Visible = False
            End With
            Disp.Controls.Add(rowCaptions(i))

            roomCountLabels(i) = New ActionButton(New Point(320 + sliderLeft + 200, 140 + i * 30), New Size(40, 20))
            With roomCountLabels(i)
                .FontSize = 14
                .BorderWidth = 0
                .BackAlpha = 20
                .FillColor = Color.Black
                .TextColor = Color.White
                .TextAlign = StringAlignment.Far
                .active = False
                .SetBackground(Disp.Image)
                ' Row 0 shows only a count; rows 1 to 4 show the count followed by "/", then the
                ' capacity in capacityLabels, for example "3/" and "30".
                .Caption = 0
                If (i > 0) Then
                    .Caption = 0 & "/"
                End If
                .Visible = False
            End With
            Disp.Controls.Add(roomCountLabels(i))

            capacityLabels(i) = New ActionButton(New Point(320 + sliderLeft + 240, 140 + i * 30), New Size(40, 20))
            With capacityLabels(i)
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
            Disp.Controls.Add(capacityLabels(i))
        Next

        Dim roomNames() As String = {"調理室", "娯楽室", "診察室", "火薬室", "工作室", "資材室"}
        ' These are the special room costs, in the same order as roomNames. CanBuy, cBuy_Clicked and the
        ' flag mapping all rely on this order.
        roomCosts = New Integer() {2500, 1500, 5000, 7500, 10000, 3000}
        ' Check boxes sit below the slider rows, from y 330 in steps of 30; each caption includes
        ' the added cost, and every click goes to RoomCheck_Clicked to run CanBuy again.
        For i = 0 To 5
            roomChecks(i) = New CellControl(New Point(320 + sliderLeft - 80, 330 + i * 30), New Size(200, 20), CellControl.CheckBoxStyle.Check, 0)
            With roomChecks(i)
                .FontSize = 14
                .TextColor = Color.White
                .setCheck(Disp.Image, GameData.Images.getImage("check"), roomNames(i) & " (費用+" & roomCosts(i) & ")", False, True)
                .BackAlpha = 50
                .FillColor = Color.Black
                .Visible = False
                .Enabled = True
                AddHandler .Clicked, AddressOf RoomCheck_Clicked
            End With
            Disp.Controls.Add(roomChecks(i))
        Next
        f2.Dispose()
    End Sub
#Region "船の編成(沿岸部)"
    ''' <summary>
    ''' Leaving the screen resets the selection only if a ship was chosen. In every case it disables
    ''' the display and raises Closed so the owner can redraw.
    ''' </summary>
    Private Sub cPort_Clicked() Handles cPort.Clicked
        ' Controls are only hidden and reset when a ship was chosen; with selectedShipId at 0 they
        ' are already hidden from the constructor, a deselection or the last reset.
        If (selectedShipId > 0) Then
            Dim panelRect As Rectangle
            Dim i As Integer

            For i = 0 To 4
                rowCaptions(i).Visible = False
                roomCountLabels(i).Visible = False
                capacityLabels(i).Visible = False
            Next

            csCargo.Visible = False
            csFood.Visible = False
            csSailor.Visible = False
            csShell.Visible = False
            For i = 0 To 5
                roomChecks(i).Visible = False
            Next

            cGunList.Visible = False
            csGun.Visible = False
            cGunList.Visible = False

            For i = 0 To 5
                ' Unticking the special rooms here means the next ship selection starts with no
                ' extra room cost.
                roomChecks(i).Checked = False
                roomChecks(i).Visible = False
            Next

            For i = 0 To 4
                rowCaptions(i).Visible = False
                roomCountLabels(i).Visible = False
                capacityLabels(i).Visible = False
            Next
            csCargo.Value = 0
            csCargo.Visible = False
            csFood.Visible = False
            csSailor.Visible = False
            csShell.Value = 0
            csShell.Visible = False
            csGun.Visible = False
            csGun.Value = 0

            ' Clearing the ID before DrawShipInfo(0) leaves the preview empty; the cost panel
            ' drawn by CanBuy is then erased by copying the same 210 by 200 patch of the 造船所 image
            ' over it.
            selectedShipId = 0
            DrawShipInfo(0)
            panelRect = New Rectangle(580, 330, 210, 200)
            Using gr = Graphics.FromImage(Disp.Image)
                gr.DrawImage(GameData.Images.getImage("造船所"), 320 + panelRect.Left, 0 + panelRect.Top, New Rectangle(panelRect.Left, panelRect.Top, panelRect.Width, panelRect.Height), GraphicsUnit.Pixel)
            End Using
            Disp.Refresh()
        End If
        ' Runs whether or not a ship was chosen, so leaving always disables the screen and hands
        ' control back to the owner.
        Disp.Enabled = False
        RaiseEvent Closed()
    End Sub
    ''' <summary>
    ''' When the pointer leaves the list, the preview goes back to the chosen ship, or is cleared if
    ''' none is chosen.
    ''' </summary>
    Private Sub cList_PointerLeft() Handles cList.PointerLeft
        DrawShipInfo(selectedShipId)
    End Sub
    ''' <summary>
    ''' Activating an item only previews its stats. Selection and pricing happen in cList_SelectionChanged.
    ''' </summary>
    Private Sub cList_ItemPointed(ByVal index As Integer, ByVal column As Integer) Handles cList.ItemPointed
        Dim shipId As Integer
        ' The ID column of the pointed row is the ship type ID passed to DrawShipInfo.
        shipId = cList.GetValue(index, "ID")
        DrawShipInfo(shipId)
    End Sub
    Private Sub cList_SelectionChanged(ByVal index As Integer, ByVal column As Integer) Handles cList.SelectionChanged
        ' A checked row sets up the editing controls for that ship; otherwise the Else branch
        ' hides them and clears selectedShipId.
        If (cList.IsChecked(index)) Then
            Dim maxOtherRooms As Integer
            selectedShipId = cList.GetValue(index, "ID")
            ' shipType is set only here. The slider handlers read it, and the sliders are only
            ' visible after this branch has run.
            shipType = GameData.Index.GetShipType(selectedShipId)
            For i As Integer = 1 To 5
                ' Picks the smallest sailor room count from 1 to 5 whose crew capacity (CrewPerRoom
                ' per room) reaches RequiredCrew. For example, CrewPerRoom = 10 and RequiredCrew = 25 gives 3
                ' rooms, because 30 >= 25. If no count up to 5 is enough, the sailor bounds stay
                ' as they were and maxOtherRooms stays 0.
                If (shipType.CrewPerRoom * i >= shipType.RequiredCrew) Then
                    csSailor.Minimum = i
                    ' Sailor rooms may go up to one less than MaxRooms, which keeps room for the
                    ' food minimum of 1.
                    csSailor.Maximum = shipType.MaxRooms - 1
                    ' This is the room left for the other kinds once the minimum sailor rooms are
                    ' placed, minus one. For example, MaxRooms = 12 and i = 3 gives 12 - 3 - 1 = 8,
                    ' so cargo and shells go up to 8 and food up to 9.
                    maxOtherRooms = shipType.MaxRooms - i - 1
                    Exit For
                End If
            Next

            ' Only rows 1 to 4 are shown here; row 0, the gun row, appears only when a gun is
            ' selected.
            For i As Integer = 1 To 4
                rowCaptions(i).Visible = True
                roomCountLabels(i).Visible = True
                capacityLabels(i).Visible = True
            Next
            csCargo.Visible = True
            csCargo.Maximum = maxOtherRooms
            csFood.Visible = True
            csFood.Minimum = 1
            ' Food has a minimum of 1, so its maximum is one higher than cargo and shells: with
            ' MaxRooms = 12 and 3 sailor rooms it is 9.
            csFood.Maximum = maxOtherRooms + 1
            csSailor.Visible = True
            csShell.Visible = True
            csShell.Maximum = maxOtherRooms
            ' Capacities are written from the current slider values so they match the new ship's
            ' per-room values even when no slider value changes.
            capacityLabels(1).Caption = csSailor.Value * shipType.CrewPerRoom
            capacityLabels(2).Caption = csFood.Value * shipType.FoodPerRoom
            capacityLabels(3).Caption = csCargo.Value * shipType.CargoPerRoom
            capacityLabels(4).Caption = csShell.Value * shipType.ShotsPerRoom

            For i As Integer = 0 To 5
                roomChecks(i).Visible = True

            Next
            cGunList.Visible = True

            ' The gun count is limited by the ship's MaxCannons.
            csGun.Maximum = shipType.MaxCannons

            ' A gun chosen earlier stays selected in cGunList, so the gun row is shown again at
            ' once.
            If (cGunList.SelectedRow >= 0) Then
                csGun.Visible = True
                rowCaptions(0).Visible = True
                roomCountLabels(0).Visible = True
                capacityLabels(0).Visible = True
            End If
            ' CanBuy also draws the cost panel, so running it here shows the new ship's prices
            ' straight away.
            cBuy.active = CanBuy()
        Else
            For i As Integer = 0 To 4
                rowCaptions(i).Visible = False
                roomCountLabels(i).Visible = False
                capacityLabels(i).Visible = False
            Next
            csCargo.Visible = False
            csFood.Visible = False
            csSailor.Visible = False
            csShell.Visible = False
            For i As Integer = 0 To 5
                roomChecks(i).Visible = False
            Next
            cGunList.Visible = False
            csGun.Visible = False
            ' With no ship chosen there is nothing to buy, so the button is switched off without
            ' calling CanBuy.
            cBuy.active = False
            selectedShipId = 0
        End If
    End Sub
#End Region
#Region "船の編成(船)"
    ''' <summary>
    ''' Returns whether the current setup can be bought and, as a side effect, redraws the cost
    ''' panel. The net cost is ship Price plus gun cost plus special rooms minus trade-in value, and
    ''' buying is allowed when that is at most the player's money and the rooms used do not exceed
    ''' MaxRooms. For example, Price 20000, gun cost 3000, special rooms 7500 and trade-in 12000
    ''' give 18500 to pay.
    ''' </summary>
    Private Function CanBuy() As Boolean
        Dim result As Boolean = False
        Dim roomsUsed, cost, gunCost, gunRow As Integer
        Dim ship As ProfileRecord = GameData.Index.GetShipType(selectedShipId)
        roomsUsed = 0
        cost = ship.Price
        ' Trade-in value of the current ship; it is subtracted from the total and also shown on
        ' its own line.
        Dim tradeInValue As Integer = GameData.CurrentVoyage.CalculateTradeInValue()
        ' Room usage is the four slider counts plus one room for each checked special room. It is
        ' compared against the ship's room capacity, MaxRooms.
        roomsUsed = roomsUsed + csFood.Value
        roomsUsed = roomsUsed + csSailor.Value
        roomsUsed = roomsUsed + csShell.Value
        roomsUsed = roomsUsed + csCargo.Value
        Dim specialRoomCost As Integer = 0
        Dim panelRect As Rectangle
        For i As Integer = 0 To 5
            If (roomChecks(i).Checked = True) Then
                ' Each checked room adds its cost and one room: ticking boxes 0 and 2 adds 2500 +
                ' 5000 = 7500 and 2 rooms.
                specialRoomCost = specialRoomCost + roomCosts(i)
                roomsUsed = roomsUsed + 1
            End If
        Next

        gunCost = 0
        gunRow = cGunList.SelectedRow
        If (gunRow >= 0) Then
            Dim gun As Territory
            gun = GameData.Index.GetCannon(cGunList.GetValue(gunRow, "ID"))
            ' The gun cost is the per-gun Price times the gun count. A selected gun with a
            ' count of 0 costs nothing.
            gunCost = gun.Price * csGun.Value
        End If
        panelRect = New Rectangle(580, 330, 210, 200)

        Using gr = Graphics.FromImage(Disp.Image)
            Dim myfont = New Font("MS UI Gothic", 14)
            ' Copies the background patch back first and then shades it, so numbers from the
            ' previous call do not show through the new ones.
            gr.DrawImage(GameData.Images.getImage("造船所"), 320 + panelRect.Left, 0 + panelRect.Top, New Rectangle(panelRect.Left, panelRect.Top, panelRect.Width, panelRect.Height), GraphicsUnit.Pixel)
            Calc.FillShade(gr, New Point(320 + panelRect.Left, 0 + panelRect.Top), New Size(panelRect.Width, panelRect.Height), Color.Black, 50)
            Calc.DrawText(gr, "船室", myfont, New RectangleF(320 + panelRect.Left, 0 + panelRect.Top, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)

            ' Rooms used are drawn in red when they exceed MaxRooms, the same case that makes the
            ' result False.
            If (shipType.MaxRooms < roomsUsed) Then
                Calc.DrawText(gr, roomsUsed, myfont, New RectangleF(320 + panelRect.Left + 80, 0 + panelRect.Top, 50, 20), Color.Red, StringAlignment.Far, StringAlignment.Near, False)
            Else
                Calc.DrawText(gr, roomsUsed, myfont, New RectangleF(320 + panelRect.Left + 80, 0 + panelRect.Top, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
            End If

            Calc.DrawText(gr, "/ " & shipType.MaxRooms, myfont, New RectangleF(320 + panelRect.Left + 130, 0 + panelRect.Top, 70, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)

            Calc.DrawText(gr, "船代", myfont, New RectangleF(320 + panelRect.Left, 0 + panelRect.Top + 25, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(gr, "大砲代", myfont, New RectangleF(320 + panelRect.Left, 0 + panelRect.Top + 50, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(gr, "特殊室", myfont, New RectangleF(320 + panelRect.Left, 0 + panelRect.Top + 75, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(gr, "合計", myfont, New RectangleF(320 + panelRect.Left, 0 + panelRect.Top + 100, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(gr, "船売却代", myfont, New RectangleF(320 + panelRect.Left, 0 + panelRect.Top + 125, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(gr, "総額", myfont, New RectangleF(320 + panelRect.Left, 0 + panelRect.Top + 150, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(gr, "所持金", myfont, New RectangleF(320 + panelRect.Left, 0 + panelRect.Top + 175, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)


            Calc.DrawText(gr, cost, myfont, New RectangleF(320 + panelRect.Left + 100, 0 + panelRect.Top + 25, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Calc.DrawText(gr, gunCost, myfont, New RectangleF(320 + panelRect.Left + 100, 0 + panelRect.Top + 50, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Calc.DrawText(gr, specialRoomCost, myfont, New RectangleF(320 + panelRect.Left + 100, 0 + panelRect.Top + 75, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            ' Sum of the ship, gun and special-room costs, before the trade-in.
            Calc.DrawText(gr, cost + specialRoomCost + gunCost, myfont, New RectangleF(320 + panelRect.Left + 100, 0 + panelRect.Top + 100, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Calc.DrawText(gr, tradeInValue, myfont, New RectangleF(320 + panelRect.Left + 100, 0 + panelRect.Top + 125, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            ' Trade-in minus the sum, so it is negative when the player has to pay: 12000 - 30500
            ' = -18500.
            Calc.DrawText(gr, tradeInValue - (cost + specialRoomCost + gunCost), myfont, New RectangleF(320 + panelRect.Left + 100, 0 + panelRect.Top + 150, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Calc.DrawText(gr, GameData.Text.Money, myfont, New RectangleF(320 + panelRect.Left + 100, 0 + panelRect.Top + 175, 100, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            myfont.Dispose()
        End Using
        Disp.Refresh()

        ' cost now holds the net amount to pay, the opposite sign of the value drawn on the 総額
        ' line.
        cost = cost + specialRoomCost + gunCost - tradeInValue
        If (cost <= GameData.Text.Money AndAlso roomsUsed <= shipType.MaxRooms) Then
            result = True
        End If
        Return result
    End Function
    ''' <summary>
    ''' The cost here is worked out the same way as in CanBuy, and the two must stay in step, or
    ''' the enabled button and the amount actually paid will disagree.
    ''' </summary>
    Private Sub cBuy_Clicked() Handles cBuy.Clicked
        Dim stats As PlayerStats
        Dim cost, gunCost, gunId, gunRow As Integer
        Dim ship As ProfileRecord = GameData.Index.GetShipType(selectedShipId)
        cost = ship.Price
        Dim tradeInValue As Integer = GameData.CurrentVoyage.CalculateTradeInValue()
        gunCost = 0
        gunId = 0
        gunRow = cGunList.SelectedRow
        Dim specialRoomCost As Integer
        Dim panelRect As Rectangle
        Dim gun As Territory
        ' A gun counts only when one is selected and its count is above 0. Otherwise gunId stays 0,
        ' which is stored as "no gun" with a gun count of 0.
        If (gunRow >= 0 AndAlso csGun.Value > 0) Then
            gunId = cGunList.GetValue(gunRow, "ID")
            gun = GameData.Index.GetCannon(gunId)
            gunCost = gun.Price * csGun.Value
        End If

        specialRoomCost = 0
        Dim i As Integer
        For i = 0 To 5
            If (roomChecks(i).Checked = True) Then
                specialRoomCost = specialRoomCost + roomCosts(i)
            End If
        Next

        ' Net amount taken from the player's money; with the example given for CanBuy it is 18500,
        ' the same figure the button check used.
        cost = cost + specialRoomCost + gunCost - tradeInValue

        GameData.Text.SubtractMoney(cost)

        ' Starts from the current stats, so fields not set below, such as Crew, carry over to the
        ' new ship.
        stats = GameData.CurrentVoyage.GetShipStats()

        Dim excessCargo As Integer
        With stats
            .ShipTypeId = selectedShipId
            .CannonId = gunId
            If (gunId = 0) Then
                .Cannons = 0
            Else
                .Cannons = csGun.Value
            End If
            .FoodRooms = csFood.Value
            .ShotRooms = csShell.Value
            .CargoRooms = csCargo.Value
            .CrewRooms = csSailor.Value
            ' The check boxes do not map to flags in order: check 1 goes to HasRecreationRoom and check 2 goes
            ' to HasInfirmary. Keep this mapping if roomNames or roomCosts is reordered.
            .HasGalley = roomChecks(0).Checked
            .HasRecreationRoom = roomChecks(1).Checked
            .HasInfirmary = roomChecks(2).Checked
            .HasPowderRoom = roomChecks(3).Checked
            .HasWorkshop = roomChecks(4).Checked
            .HasMaterialRoom = roomChecks(5).Checked


            ' The new ship starts at full durability with every shell room full: 4 shell rooms
            ' with ShotsPerRoom 50 give 200 shells.
            .Durability = shipType.MaxDurability
            .Shots = .ShotRooms * shipType.ShotsPerRoom
            ' A crew larger than the new sailor capacity is cut down to it; a crew that fits is
            ' kept as it is.
            If (.Crew > .CrewRooms * shipType.CrewPerRoom) Then
                .Crew = .CrewRooms * shipType.CrewPerRoom
            End If

            ' Cargo above the new cargo capacity (CargoPerRoom per cargo room) is passed to
            ' DiscardCargo. For example, 450 held with 3 rooms of 100 gives 150.
            If (GameData.CurrentVoyage.TotalCargo() > shipType.CargoPerRoom * .CargoRooms) Then
                excessCargo = GameData.CurrentVoyage.TotalCargo() - shipType.CargoPerRoom * .CargoRooms
                GameData.CurrentVoyage.DiscardCargo(excessCargo)
            End If
        End With

        ' Writes the edited stats back to the current voyage before the controls are reset.
        GameData.CurrentVoyage.SetShipStats(stats)

        ' This reset is the same as the one in cPort_Clicked, except that it always runs. Only the
        ' cargo, shell and gun sliders are set back to 0; food and sailor keep their values.
        For i = 0 To 4
            rowCaptions(i).Visible = False
            roomCountLabels(i).Visible = False
            capacityLabels(i).Visible = False
        Next

        csCargo.Visible = False
        csFood.Visible = False
        csSailor.Visible = False
        csShell.Visible = False
        For i = 0 To 5
            roomChecks(i).Visible = False
        Next

        cGunList.Visible = False
        csGun.Visible = False
        cGunList.Visible = False

        For i = 0 To 5
            roomChecks(i).Checked = False
            roomChecks(i).Visible = False
        Next

        For i = 0 To 4
            rowCaptions(i).Visible = False
            roomCountLabels(i).Visible = False
            capacityLabels(i).Visible = False
        Next
        csCargo.Value = 0
        csCargo.Visible = False
        csFood.Visible = False
        csSailor.Visible = False
        csShell.Value = 0
        csShell.Visible = False
        csGun.Visible = False
        csGun.Value = 0

        selectedShipId = 0
        DrawShipInfo(0)
        panelRect = New Rectangle(580, 330, 210, 200)
        Using gr = Graphics.FromImage(Disp.Image)
            gr.DrawImage(GameData.Images.getImage("造船所"), 320 + panelRect.Left, 0 + panelRect.Top, New Rectangle(panelRect.Left, panelRect.Top, panelRect.Width, panelRect.Height), GraphicsUnit.Pixel)
        End Using
        Disp.Refresh()
        ' Ends the screen as cPort_Clicked does: the button is switched off, the display disabled
        ' and Closed raised for the owner.
        cBuy.active = False
        cBuy.ResetState()
        Disp.Enabled = False
        RaiseEvent Closed()
    End Sub
    Private Sub cGunList_SelectionChanged(ByVal index As Integer, column As Integer) Handles cGunList.SelectionChanged


        ' Both branches call CanBuy again, because the gun cost depends on whether a gun is
        ' selected.
        If (cGunList.IsChecked(index)) Then
            ' A checked gun row shows gun row 0 of the slider table; an unchecked one hides it
            ' again.
            csGun.Visible = True
            rowCaptions(0).Visible = True
            roomCountLabels(0).Visible = True
            capacityLabels(0).Visible = True

            cBuy.active = CanBuy()
        Else
            csGun.Visible = False
            rowCaptions(0).Visible = False
            roomCountLabels(0).Visible = False
            capacityLabels(0).Visible = False

            cBuy.active = CanBuy()

        End If
    End Sub
#End Region

#Region "船"
    ''' <summary>
    ''' The gun row has no capacity label, so only the count is updated, with a trailing space where
    ''' the other rows show "/".
    ''' </summary>
    Private Sub csGunChange(ByRef count As Integer, ByRef cancel As Boolean) Handles csGun.ValueChanged

        '建造の数に関するものは値の変わるラベルを変えておく
        roomCountLabels(0).Caption = count & " "
        cBuy.active = CanBuy()
    End Sub
    ''' <summary>
    ''' Each room slider updates its count and its capacity, for example 3 sailor rooms with
    ''' CrewPerRoom 10 show "3/" and "30", then runs the purchase check again.
    ''' </summary>
    Private Sub csSailorChange(ByRef count As Integer, ByRef cancel As Boolean) Handles csSailor.ValueChanged

        roomCountLabels(1).Caption = count & "/"
        capacityLabels(1).Caption = shipType.CrewPerRoom * count
        cBuy.active = CanBuy()
    End Sub
    Private Sub csFoodChange(ByRef count As Integer, ByRef cancel As Boolean) Handles csFood.ValueChanged

        roomCountLabels(2).Caption = count & "/"
        capacityLabels(2).Caption = shipType.FoodPerRoom * count
        cBuy.active = CanBuy()

    End Sub
    Private Sub csCargoChange(ByRef count As Integer, ByRef cancel As Boolean) Handles csCargo.ValueChanged

        roomCountLabels(3).Caption = count & "/"
        capacityLabels(3).Caption = shipType.CargoPerRoom * count
        cBuy.active = CanBuy()

    End Sub
    Private Sub csShellChange(ByRef count As Integer, ByRef cancel As Boolean) Handles csShell.ValueChanged

        roomCountLabels(4).Caption = count & "/"
        capacityLabels(4).Caption = shipType.ShotsPerRoom * count
        cBuy.active = CanBuy()

    End Sub
    ''' <summary>
    ''' Any special-room click changes both the cost and the rooms used, so the purchase check runs
    ''' again.
    ''' </summary>
    Private Sub RoomCheck_Clicked(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        cBuy.active = CanBuy()
    End Sub
#End Region
End Class
