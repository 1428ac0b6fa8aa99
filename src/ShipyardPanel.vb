Partial Public Class ShipyardPanel
    'キャンセル
    Public Event Closed As ClosedHandler

    'ウィンドウ
    Private WithEvents Disp As PictureBox
    '閉じるボタン
    Private WithEvents cPort As ActionButton
    '作成工事
    Private WithEvents cList As ItemListBox
    '大砲の一覧
    Private WithEvents cGunList As ItemListBox
    '作成ボタン
    Private WithEvents cCMD As ActionButton
    '個数
    Private WithEvents csGun As ValueSlider
    Private countButton As ActionButton
    Private costButton As ActionButton
    '船の情報
    Private ship As PlayerStats
    '選択した工事のID
    Private selectedWork As Integer
    '選択した大砲のID
    Private selectedCannon As Integer
    '設置する施設の費用
    Private roomCosts() As Integer
    '増設する施設の名前
    Private extensionNames() As String
    '設置する施設の名前
    Private roomNames() As String
    '船のステータスの表示場所

    Private statusArea As Rectangle
    Private WithEvents txtShipName As TextBox

    Private messageArea As Rectangle
    Private spareArea As Rectangle


    '船のステータスの表示
    Private Sub DrawStatus(ByVal workId As Integer)
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            ' `statusArea` is in dock-picture coordinates, so the same rectangle is used as the
            ' source and, shifted by 320, as the screen target. This restores the background under
            ' the status text before the shade and the text go on top.
            g.DrawImage(GameData.Images.GetImage("ドック"), 320 + statusArea.Left, 0 + statusArea.Top, statusArea, GraphicsUnit.Pixel)
            Calc.FillShade(g, New Point(320 + statusArea.Left, 0 + statusArea.Top), New Size(statusArea.Width, statusArea.Height), Color.Black, 50)
            Dim textFont As New Font("MS UI Gothic", 14)
            Dim shipType As ProfileRecord

            ' The capacity per room, the maximum durability and the icon name come from the
            ' ship-type record, not from the player's stats.
            shipType = GameData.Index.GetShipType(ship.ShipTypeId)   'デフォルトの船の情報
            Dim iconSize As Size = GameData.Images.GetImageSize(shipType.Name & "東")
            ' Restores the 100x100 patch at dock-picture 660,200, which is screen 980,200 after
            ' the 320 offset, from the clean dock image.
            g.DrawImage(GameData.Images.GetImage("ドック"), 980, 200, New Rectangle(660, 200, 100, 100), GraphicsUnit.Pixel)
            ' The icon box is also in dock-picture coordinates and is drawn at 320 + Left, in the
            ' same way as `statusArea`.
            Dim iconArea As New Rectangle(270, 450, 100, 100)
            g.DrawImage(GameData.Images.GetImage("ドック"), 320 + iconArea.Left, 0 + iconArea.Top, iconArea, GraphicsUnit.Pixel)
            Calc.FillShade(g, New Point(320 + iconArea.Left, 0 + iconArea.Top), New Size(iconArea.Width, iconArea.Height), Color.Black, 50)
            ' Centres the east-facing ship icon in the 100x100 box. For example, a 64x48 icon is
            ' drawn 18 pixels in and 26 pixels down from the box corner.
            g.DrawImage(GameData.Images.GetImage(shipType.Name & "東"), _
                          320 + iconArea.Left + (iconArea.Width - iconSize.Width) \ 2, _
                          0 + iconArea.Top + (iconArea.Height - iconSize.Height) \ 2, _
                          New Rectangle(0, 0, iconSize.Width, iconSize.Height), GraphicsUnit.Pixel)
            ' Each label has a matching entry in `values` at the same index. Rows are 25 pixels
            ' apart, with a 70-pixel label column followed by a 150-pixel right-aligned value
            ' column.
            Dim labels() As String = New String() {"耐久", "大砲", "船員数", "食料数", "貨物数", "砲弾数"}
            Dim values() As String = New String(labels.Length - 1) {}
            ' Shows current over maximum durability, for example "40/50".
            values(0) = ship.Durability & "/" & shipType.MaxDurability
            ' A `CannonId` of 0 means no cannon is mounted, so the "no cannon" text is shown
            ' instead of a name and count.
            If ship.CannonId > 0 Then
                values(1) = GameData.CurrentVoyage.GetCannonName(ship.CannonId) & " " & ship.Cannons & "門"
            Else
                values(1) = "大砲なし"
            End If
            ' Each capacity line shows per-room capacity, room count and their product. For
            ' example, 10 crew per room with 3 crew rooms gives "10 * 3 = 30".
            values(2) = shipType.CrewPerRoom & " * " & ship.CrewRooms & " = " & ship.CrewRooms * shipType.CrewPerRoom
            values(3) = shipType.FoodPerRoom & " * " & ship.FoodRooms & " = " & ship.FoodRooms * shipType.FoodPerRoom
            values(4) = shipType.CargoPerRoom & " * " & ship.CargoRooms & " = " & ship.CargoRooms * shipType.CargoPerRoom
            values(5) = shipType.ShotsPerRoom & " * " & ship.ShotRooms & " = " & ship.ShotRooms * shipType.ShotsPerRoom
            Dim i As Integer
            For i = 0 To labels.Length - 1
                Calc.DrawText(g, labels(i), textFont, New RectangleF(320 + statusArea.Left, 0 + statusArea.Top + 25 * i, 70, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                Calc.DrawText(g, values(i), textFont, New RectangleF(320 + statusArea.Left + 70, 0 + statusArea.Top + 25 * i, 150, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
            Next
            ' The indexes follow the `roomNames` order: galley, recreation room, infirmary, powder
            ' room, workshop, material room.
            Dim hasRoom() As Boolean = New Boolean(5) {}
            With ship
                If .HasGalley Then
                    hasRoom(0) = True
                End If
                'とりあえず増設防衛室
                If .HasRecreationRoom Then
                    hasRoom(1) = True
                End If
                'とりあえず増設作業室
                If .HasInfirmary Then
                    hasRoom(2) = True
                End If
                If .HasPowderRoom Then
                    hasRoom(3) = True
                End If
                If .HasWorkshop Then
                    hasRoom(4) = True
                End If
                If .HasMaterialRoom Then
                    hasRoom(5) = True
                End If
            End With
            ' The special rooms go in a column 300 pixels to the right of the stats. Room i is
            ' drawn on row i+1, so an absent room leaves a blank row instead of shifting the ones
            ' below it.
            Calc.DrawText(g, "特殊室", textFont, New RectangleF(320 + statusArea.Left + 300, 0 + statusArea.Top + 0, 100, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
            For i = 0 To 5
                If hasRoom(i) = True Then
                    Calc.DrawText(g, roomNames(i), textFont, New RectangleF(320 + statusArea.Left + 300, 0 + statusArea.Top + 25 * (i + 1), 100, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                End If
            Next
            ' The font is created on every repaint and is released here before the graphics object
            ' is disposed.
            textFont.Dispose()
        End Using
        ' The drawing went into the bitmap behind `Disp.Image`, so `Refresh` is needed for it to
        ' appear on screen.
        Disp.Refresh()
    End Sub
    ''' <summary>
    ''' Fills `cList` with the works the current ship can take, each row carrying its cost and work
    ''' ID. When there is no ship, it hides the list and shows a message instead. Together, `Open`,
    ''' `cList_SelectionChanged`, `UpdateCost` and `cCMD_Pressed` act on the IDs these rows carry.
    ''' </summary>
    Private Sub BuildWorkList()
        '1の工事　2,3,4,5の拡張
        Dim rows As New ArrayList

        Dim current As PlayerStats
        ' Fresh stats are read from `CurrentVoyage` here, independently of the `ship` field, which
        ' `Open` sets only after this call.
        current = GameData.CurrentVoyage.GetShipStats()
        ' A `ShipTypeId` of 0 or below is treated as having no ship, and control goes to the
        ' message branch.
        If current.ShipTypeId > 0 Then
            Dim shipType As ProfileRecord
            shipType = GameData.Index.GetShipType(current.ShipTypeId)
            Dim i As Integer
            Dim used As Integer = 0
            ' `canRemove` follows the `extensionNames` order (crew, food, cargo, shot), and
            ' `hasRoom` follows the `roomNames` order.
            Dim canRemove(3) As Boolean
            Dim hasRoom(5) As Boolean

            Dim stats As PlayerStats = current

            Dim item As Row
            ' Cell 0 starts at 0 for every row, cell 1 is the label, cell 2 the cost and cell 3
            ' the work ID. This first row carries ID 25, the rename work, and is added whatever
            ' the ship's state.
            item = New Row(3)
            item.SetCell(0, 0)
            item.SetCell(1, "")
            item.SetCell(2, "")
            item.SetCell(3, 25)
            rows.Add(item)
            ' `used` totals all rooms, extension rooms plus special rooms, and is compared with
            ' `MaxRooms` to decide whether anything can be added.
            used += stats.CrewRooms

            ' Finds the smallest room count, from 1 to 5, whose crew capacity covers
            ' `RequiredCrew`. A crew room can be removed only while the ship has more rooms than
            ' that. For example, with `RequiredCrew` 30 and 20 crew per room, i is 2, so at least
            ' 3 crew rooms are needed to offer removal. If no count up to 5 covers the crew,
            ' removal is never offered.
            For i = 1 To 5
                If shipType.RequiredCrew <= shipType.CrewPerRoom * i Then
                    If (i) < stats.CrewRooms Then
                        canRemove(0) = True
                    End If
                    Exit For
                End If
            Next

            used += stats.FoodRooms
            ' At least one food room is always kept, so removal needs two or more.
            If stats.FoodRooms > 1 Then
                canRemove(1) = True
            End If

            used += stats.CargoRooms
            ' A cargo room can be removed only when the free space is at least one room's worth.
            ' For example, 3 rooms of 50 with 90 cargo leaves 60 free, so removal is allowed; with
            ' 110 cargo only 40 is free, so it is not.
            If stats.CargoRooms > 0 AndAlso shipType.CargoPerRoom * current.CargoRooms - GameData.CurrentVoyage.TotalCargo() >= shipType.CargoPerRoom Then
                canRemove(2) = True
            End If

            used += stats.ShotRooms
            ' Shot rooms can be removed down to zero.
            If stats.ShotRooms > 0 Then
                canRemove(3) = True
            End If

            ' Each special room counts as one room toward `used`.
            If stats.HasGalley = True Then
                used += 1
                hasRoom(0) = True
            End If
            ' HasRecreationRoom is the 娯楽室 (index 1) and HasInfirmary the 診察室 (index 2), as in DrawStatus and the
            ' shipyard.
            If stats.HasInfirmary = True Then
                used += 1
                hasRoom(2) = True
            End If
            If stats.HasRecreationRoom = True Then
                used += 1
                hasRoom(1) = True
            End If
            If stats.HasPowderRoom = True Then
                used += 1
                hasRoom(3) = True
            End If
            If stats.HasWorkshop = True Then
                used += 1
                hasRoom(4) = True
            End If
            If stats.HasMaterialRoom = True Then
                used += 1
                hasRoom(5) = True
            End If
            ' A repair row (ID 1) appears only when the ship is damaged. The cost per missing
            ' point is 100, 250 or 500 for `SizeClass` 1, 2 or 3; any other `SizeClass` adds no
            ' row. For example, class 2 at 40/50 costs 10 * 250 = 2500.
            If stats.Durability < shipType.MaxDurability Then
                Select Case shipType.SizeClass
                    Case 1
                        item = New Row(3)
                        item.SetCell(0, 0)
                        item.SetCell(1, "")
                        ' This formula must stay the same as the ones in `cList_SelectionChanged`
                        ' and `cCMD_Pressed`, which recompute the price instead of reading it from
                        ' the row.
                        item.SetCell(2, (shipType.MaxDurability - stats.Durability) * 100)
                        item.SetCell(3, 1)
                        rows.Add(item)
                    Case 2
                        item = New Row(3)
                        item.SetCell(0, 0)
                        item.SetCell(1, "")
                        item.SetCell(2, (shipType.MaxDurability - stats.Durability) * 250)
                        item.SetCell(3, 1)
                        rows.Add(item)
                    Case 3
                        item = New Row(3)
                        item.SetCell(0, 0)
                        item.SetCell(1, "")
                        item.SetCell(2, (shipType.MaxDurability - stats.Durability) * 500)
                        item.SetCell(3, 1)
                        rows.Add(item)
                End Select
            End If

            ' Additions are offered only while `MaxRooms` exceeds `used`. For example, with
            ' `MaxRooms` 10 and 10 rooms in use, no add or install rows appear.
            If shipType.MaxRooms > used Then
                For i = 0 To 3
                    item = New Row(3)
                    item.SetCell(0, 0)
                    item.SetCell(1, extensionNames(i) & "の増設")
                    item.SetCell(2, 500)
                    ' Extension additions get IDs 2–5 in `extensionNames` order, at a flat cost of
                    ' 500.
                    item.SetCell(3, i + 2)
                    rows.Add(item)
                Next
                For i = 0 To 5
                    If hasRoom(i) = False Then
                        item = New Row(3)
                        item.SetCell(0, 0)
                        item.SetCell(1, roomNames(i) & "の設置")
                        item.SetCell(2, roomCosts(i))
                        ' Installs of missing special rooms get IDs 6–11, and `roomCosts` at the
                        ' same index gives the price.
                        item.SetCell(3, i + 6)
                        rows.Add(item)
                    End If
                Next
            End If
            For i = 0 To 3
                If canRemove(i) = True Then
                    item = New Row(3)
                    item.SetCell(0, 0)
                    item.SetCell(1, extensionNames(i) & "の解体")
                    item.SetCell(2, 500)
                    ' Extension removals get IDs 12–15 and cost 500. That is a charge, not a
                    ' refund.
                    item.SetCell(3, i + 12)
                    rows.Add(item)
                End If
            Next
            For i = 0 To 5
                If hasRoom(i) = True Then
                    item = New Row(3)
                    item.SetCell(0, 0)
                    item.SetCell(1, roomNames(i) & "の解体")
                    item.SetCell(2, 500)
                    ' Removals of present special rooms get IDs 16–21, also charged 500.
                    item.SetCell(3, i + 16)
                    rows.Add(item)
                End If
            Next
            ' With no cannon mounted, only the install row (ID 22) appears, and its cost cell is
            ' left empty because the total depends on the cannon and the count chosen later.
            If stats.CannonId = 0 Then
                item = New Row(3)
                item.SetCell(0, 0)
                item.SetCell(1, "")
                item.SetCell(2, "")
                item.SetCell(3, 22)
                rows.Add(item)
            Else
                Dim cannon As Territory = GameData.Index.GetCannon(stats.CannonId)
                ' The add row (ID 23) appears only below `MaxCannons`, and the remove row (ID 24)
                ' only when at least one cannon is mounted. Both show the unit price of the
                ' mounted cannon.
                If stats.Cannons < shipType.MaxCannons Then
                    item = New Row(3)
                    item.SetCell(0, 0)
                    item.SetCell(1, "")
                    item.SetCell(2, cannon.Price)
                    item.SetCell(3, 23)
                    rows.Add(item)
                End If
                If stats.Cannons > 0 Then
                    item = New Row(3)
                    item.SetCell(0, 0)
                    item.SetCell(1, "")
                    item.SetCell(2, cannon.Price)
                    item.SetCell(3, 24)
                    rows.Add(item)
                End If
            End If
            ' The column layout comes from the "ドック" table definition, and the rows are replaced
            ' on every call.
            cList.SetItems(GameData.Table.GetColumns("ドック"), rows)
            cList.Visible = True


            ' The cannon catalogue is loaded here but kept hidden until the install work (ID 22)
            ' is selected.
            cGunList.SetItems(GameData.Table.GetColumns("大砲"), GameData.CurrentVoyage.GetCannonRows())
            cGunList.Visible = False

        Else
            ' Without a ship, the list is hidden and a message is drawn in `messageArea`, which is
            ' in screen coordinates, unlike `statusArea`.
            cList.Visible = False

            Dim messageFont As New Font("MS UI Gothic", 14)
            Using g As Graphics = Graphics.FromImage(Disp.Image)

                ' Clears the status area in the same way as `DrawStatus` does, so stats left from
                ' an earlier ship do not remain under the message.
                g.DrawImage(GameData.Images.GetImage("ドック"), 320 + statusArea.Left, 0 + statusArea.Top, statusArea, GraphicsUnit.Pixel)
                Calc.FillShade(g, messageArea.Location, messageArea.Size, Color.Black, 50)
                Calc.DrawText(g, "ここは船を持っている人が来るところだよ！", messageFont, CType(messageArea, RectangleF), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            End Using
            Disp.Refresh()
            messageFont.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Builds the whole screen on one bitmap sized to the owner form. The child controls get the
    ''' same image as their background. `Disp` starts disabled, so nothing responds until `Open`
    ''' enables it.
    ''' </summary>
    Public Sub New(ByRef owner As Form)
        MyBase.New()

        Disp = New PictureBox
        ' Every later drawing call on this screen writes into this bitmap through `Disp.Image`.
        Dim canvas As New Bitmap(owner.Width, owner.Height)
        Using g As Graphics = Graphics.FromImage(canvas)
            g.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, canvas.Width, canvas.Height), GraphicsUnit.Pixel)
            ' The dock picture fills an 800x600 area starting at x 320, which the other drawing
            ' offsets on this screen assume.
            g.DrawImage(GameData.Images.GetImage("ドック"), 320, 0, New Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = canvas
            ' Disabled until `Open` runs, so clicks are ignored while the screen is hidden behind
            ' others.
            .Enabled = False
            .Visible = True
        End With
        owner.Controls.Add(Disp)

        '増設する施設(船員室=CrewRooms, 食料室=FoodRooms, 貨物室=CargoRooms, 砲弾室=ShotRooms)
        extensionNames = New String() {"船員室", "食料室", "貨物室", "砲弾室"}
        '設置する施設と費用(造船所と同じ並び)
        roomNames = New String() {"調理室", "娯楽室", "診察室", "火薬室", "工作室", "資材室"}
        ' The costs are in the same order as `roomNames`, so index `workId` - 6 gives the install
        ' price. For example, ID 8 (infirmary) costs 5000.
        roomCosts = New Integer() {2500, 1500, 5000, 7500, 10000, 3000}

        ' statusArea is in background coordinates (drawn at 320 + Left); messageArea is in screen
        ' coordinates.
        statusArea = New Rectangle(25, 270, 420, 175)
        ' The message box is placed in screen coordinates, and `cPort_Pressed` converts it back by
        ' subtracting 320 when restoring the dock background.
        messageArea = New Rectangle(520, 250, 400, 100)
        spareArea = New Rectangle(380, 25, 400, 220)

        '閉じるボタン
        cPort = New ActionButton(New Point(965, 602), New Size(150, 25))
        With cPort
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "港に戻る"
        End With
        Disp.Controls.Add(cPort)

        '作成ボタン
        cCMD = New ActionButton(New Point(965, 562), New Size(150, 25))
        With cCMD
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "決定"
            ' Starts inactive, and only the selection handlers, `UpdateCost` and
            ' `txtShipName_TextChanged` enable it.
            .Active = False
        End With
        Disp.Controls.Add(cCMD)

        '作成工事
        cList = New ItemListBox(New Point(345, 25), Disp.Image, False)
        With cList
            .VisibleRows = 11
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
        End With
        Disp.Controls.Add(cList)

        '大砲の一覧
        cGunList = New ItemListBox(New Point(700, 25), Disp.Image, False)
        With cGunList
            .VisibleRows = 8
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
            .Visible = False
        End With
        Disp.Controls.Add(cGunList)

        '個数
        csGun = New ValueSlider(New Point(700, 230), New Size(250, 20))
        With csGun
            .Visible = False
            ' A placeholder limit; `cList_SelectionChanged` sets `Maximum` for works 22–24 before
            ' the slider is shown.
            .Maximum = 20
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
            .SetBackground(Disp.Image)
        End With
        Disp.Controls.Add(csGun)

        ' Kept inactive with no border, this button serves as a label showing the slider count.
        countButton = New ActionButton(New Point(950, 228), New Size(50, 25))
        With countButton
            .FontSize = 14
            .BorderWidth = 0
            .BackAlpha = 20
            .FillColor = Color.Black
            .TextColor = Color.White
            .Active = False
            .TextAlign = StringAlignment.Near
            .SetBackground(Disp.Image)
            .Caption = "0"
            .Visible = False
        End With
        Disp.Controls.Add(countButton)

        ' Kept inactive in the same way, this button shows the total cannon cost or refund
        ' computed by `UpdateCost`.
        costButton = New ActionButton(New Point(700, 200), New Size(250, 25))
        With costButton
            .FontSize = 14
            .BorderWidth = 0
            .BackAlpha = 20
            .FillColor = Color.Black
            .TextColor = Color.White
            .Active = False
            .TextAlign = StringAlignment.Far
            .SetBackground(Disp.Image)
            .Caption = "0"
            .Visible = False
        End With
        Disp.Controls.Add(costButton)

        '船の名前(8文字まで)
        txtShipName = New TextBox
        With txtShipName
            .Location = New Point(700, 25)
            .Size = New Size(200, 25)
            .Font = New Font("MS UI Gothic", 14)
            ' `MaxLength` limits typed input to 8 characters, matching the length check in
            ' `txtShipName_TextChanged` and `cCMD_Pressed`.
            .MaxLength = 8
            .Visible = False
        End With
        Disp.Controls.Add(txtShipName)
    End Sub

    ''' <summary>
    ''' Rebuilds the work list, reloads `ship`, repaints the status and voyage report, and then
    ''' enables the screen. `cCMD_Pressed` calls this again after every work to refresh everything.
    ''' </summary>
    Public Sub Open()
        BuildWorkList()

        '船の情報を取得　→　ステータス　＆　建設手段の表示
        ship = GameData.CurrentVoyage.GetShipStats()
        ' Without a ship, `BuildWorkList` has already drawn the message, so the status is not
        ' painted.
        If ship.ShipTypeId > 0 Then
            'ステータスを表示
            DrawStatus(0)
        End If

        GameData.DrawVoyageReport(Disp)
        ' Any earlier selection is treated as cleared, so the command button starts inactive.
        cCMD.Active = False
        With Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub


    'キャンセルボタン
    Private Sub cPort_Pressed() Handles cPort.Clicked

        ' Hides every secondary control so the screen reopens in its base state.
        cGunList.Visible = False
        csGun.Visible = False
        countButton.Visible = False
        costButton.Visible = False
        txtShipName.Visible = False
        ' A hidden `cList` means the no-ship message was drawn. That area is restored from the
        ' dock image, with 320 subtracted to turn screen x into dock-picture x.
        If cList.Visible = False Then
            Using g As Graphics = Graphics.FromImage(Disp.Image)
                g.DrawImage(GameData.Images.GetImage("ドック"), messageArea.Left, messageArea.Top, New Rectangle(messageArea.Left - 320, messageArea.Top - 0, messageArea.Width, messageArea.Height), GraphicsUnit.Pixel)
            End Using
            Disp.Refresh()
        End If

        ' `Disp` is disabled before `Closed` is raised, so it takes no input while the owner
        ' switches screens.
        Disp.Enabled = False
        RaiseEvent Closed()
    End Sub
    ''' <summary>
    ''' Repaints the ship's status when the pointer leaves the list.
    ''' </summary>
    Private Sub cList_PointerLeft() Handles cList.PointerLeft
        '選択した番号から　ステータスへの変更
        DrawStatus(selectedWork)
    End Sub
    Private Sub cList_ItemPointed(ByVal index As Integer, ByVal column As Integer) Handles cList.ItemPointed
        Dim workId As Integer
        ' Reads the work ID of the row under the pointer from the "ID" column.
        workId = CInt(cList.GetValue(index, "ID"))
        DrawStatus(workId)
    End Sub
    '作成工事選択
    Private Sub cList_SelectionChanged(ByVal index As Integer, ByVal column As Integer) Handles cList.SelectionChanged
        ' A check means a work was chosen. An uncheck falls to the `Else` branch, which clears the
        ' selection.
        If cList.IsChecked(index) = True Then

            '1の工事　2,3,4,5の拡張　6,7,8,9,10,11の設置
            selectedWork = CInt(cList.GetValue(index, "ID"))
            'ステータスの変更
            csGun.Visible = False
            ' Every secondary control is hidden first, and only the ones the new work needs are
            ' shown again below.
            cGunList.Visible = False
            countButton.Visible = False
            costButton.Visible = False
            txtShipName.Visible = False

            ' Works 22–25 leave `cost` at 0, which keeps `cCMD` off here. The cannon works are
            ' enabled later by `UpdateCost`, and rename by `txtShipName_TextChanged`.
            Dim cost As Integer = 0
            'とりあえず0
            Dim shipType As ProfileRecord = GameData.Index.GetShipType(ship.ShipTypeId)
            Select Case selectedWork
                Case 1
                    'IDが１のもの
                    '改修ドック
                    Dim current As PlayerStats = GameData.CurrentVoyage.GetShipStats()
                    With current
                        '工事に基づく費用を保管
                        Select Case shipType.SizeClass
                            Case 1
                                ' Must match the repair price in `BuildWorkList` and
                                ' `cCMD_Pressed`.
                                cost = (shipType.MaxDurability - .Durability) * 100
                            Case 2
                                cost = (shipType.MaxDurability - .Durability) * 250
                            Case 3
                                cost = (shipType.MaxDurability - .Durability) * 500
                        End Select
                    End With
                Case 2, 3, 4, 5
                    'IDが２～5のもの
                    '増設ドック
                    cost = 500
                Case 6, 7, 8, 9, 10, 11
                    'IDが6～11のもの
                    '設置
                    cost = roomCosts(selectedWork - 6)
                Case 12, 13, 14, 15
                    '増設ドックの解体
                    cost = 500
                ' Removals are charged 500 and need that much money to be enabled.
                Case 16, 17, 18, 19, 20, 21
                    '設置ドックの解体
                    cost = 500
                Case 22
                    '大砲の設置
                    csGun.Maximum = shipType.MaxCannons
                    ' Clears any earlier cannon choice, so `cGunList_SelectionChanged` runs again
                    ' and the slider appears only after a new pick.
                    If cGunList.SelectedRow >= 0 Then
                        cGunList.SetChecked(cGunList.SelectedRow, False)
                    End If

                    cGunList.Visible = True
                    countButton.Visible = False
                    costButton.Visible = False
                Case 23
                    '大砲の増設
                    csGun.Maximum = shipType.MaxCannons - ship.Cannons
                    csGun.Visible = True
                    countButton.Visible = True
                    costButton.Visible = True
                Case 24
                    '大砲の解体
                    csGun.Maximum = ship.Cannons
                    csGun.Visible = True
                    countButton.Visible = True
                    costButton.Visible = True
                Case 25
                    '改称
                    txtShipName.Visible = True
                    ' Clearing the text raises `TextChanged`, but the button is still set inactive
                    ' just below.
                    txtShipName.Text = ""
            End Select
            If selectedWork <> 25 Then
                ' Enabled only for a positive cost that `Money` covers. For example, a 2500 repair
                ' with 2000 money stays disabled.
                If cost > 0 AndAlso cost <= GameData.Text.Money Then
                    cCMD.Active = True
                Else
                    cCMD.Active = False
                End If
            Else
                cCMD.Active = False
            End If
        Else
            ' Resetting `selectedWork` to 0 makes `cCMD_Pressed` do nothing until another work is
            ' chosen.
            selectedWork = 0
            csGun.Visible = False
            cGunList.Visible = False
            countButton.Visible = False
            cCMD.Active = False

            costButton.Visible = False
            txtShipName.Visible = False
        End If
    End Sub

    Private Sub csGun_ValueChanged(ByRef value As Integer, ByRef cancel As Boolean) Handles csGun.ValueChanged

    End Sub
    '個数の増減
    Private Sub csGun_NumberChanged(ByVal index As Integer, ByVal count As Integer) Handles csGun.NumberChanged
        ' The slider's new count drives the cost display and the button state.
        UpdateCost(count)
    End Sub

    'あと個数の制限
    Private Sub UpdateCost(ByVal count As Integer)
        ' Shows the count on the label button.
        countButton.Caption = CStr(count)
        Dim cannonId As Integer = 0
        Dim cost As Integer = 0
        Dim checkMoney As New Boolean      '費用の制限
        checkMoney = True
        Select Case selectedWork
            Case 22
                '大砲の設置
                If cGunList.SelectedRow >= 0 Then
                    cannonId = CInt(cGunList.GetValue(cGunList.SelectedRow, "ID"))
                    Dim cannon As Territory = GameData.Index.GetCannon(cannonId)
                    cost = cannon.Price * count
                End If
            Case 23
                '大砲の増設
                Dim cannon As Territory = GameData.Index.GetCannon(ship.CannonId)
                ' Unit price times count. For example, a 300 cannon times 4 gives 1200, which
                ' needs 1200 in `Money`.
                cost = cannon.Price * count
                cannonId = ship.CannonId
            Case 24
                '大砲の解体
                Dim cannon As Territory = GameData.Index.GetCannon(ship.CannonId)
                cannonId = ship.CannonId
                cost = cannon.Price * count
                ' `cCMD_Pressed` turns this amount into a refund, so no funds are required.
                checkMoney = False
        End Select
        ' A count of 0 or a missing cannon disables the button, although the cost is still shown.
        If count > 0 AndAlso cannonId > 0 Then
            If checkMoney = False OrElse cost <= GameData.Text.Money Then
                cCMD.Active = True
                costButton.Caption = CStr(cost)
                Exit Sub
            End If
        End If
        cCMD.Active = False
        costButton.Caption = CStr(cost)

    End Sub
    '大砲を選択
    Private Sub cGunList_SelectionChanged(ByVal index As Integer, ByVal column As Integer) Handles cGunList.SelectionChanged
        If cGunList.IsChecked(index) = True Then
            csGun.Visible = True
            countButton.Visible = True
            costButton.Visible = True
            ' Stores the chosen cannon for `cCMD_Pressed` and prices the slider's current value
            ' right away.
            selectedCannon = CInt(cGunList.GetValue(index, "ID"))
            UpdateCost(csGun.Value)
        Else
            csGun.Visible = False
            countButton.Visible = False
            costButton.Visible = False
            ' 0 means no cannon chosen, and the install is refused on that value.
            selectedCannon = 0
        End If
    End Sub
    '作成実行
    Private Sub cCMD_Pressed() Handles cCMD.Clicked
        ' Applies the selected work to a fresh copy of the stats, charges or refunds money, saves
        ' the stats, and then resets the controls and calls `Open` to rebuild the screen.
        If selectedWork = 0 Then Exit Sub
        Dim current As PlayerStats = GameData.CurrentVoyage.GetShipStats()
        Dim shipType As ProfileRecord = GameData.Index.GetShipType(current.ShipTypeId)
        Dim cost As Integer = 0
        ' The slider value is read once here for the cannon works.
        Dim count As Integer = csGun.Value
        Dim cannon As Territory
        With current
            Select Case selectedWork
                Case 1
                    '船体の修理(費用は一覧と同じ)
                    Select Case shipType.SizeClass
                        Case 1
                            cost = (shipType.MaxDurability - .Durability) * 100
                        Case 2
                            cost = (shipType.MaxDurability - .Durability) * 250
                        Case 3
                            cost = (shipType.MaxDurability - .Durability) * 500
                    End Select
                    ' The repair restores full durability, priced from the damage before it is
                    ' overwritten.
                    .Durability = shipType.MaxDurability
                Case 2
                    cost = 500
                    .CrewRooms += 1
                Case 3
                    cost = 500
                    .FoodRooms += 1
                Case 4
                    cost = 500
                    .CargoRooms += 1
                Case 5
                    cost = 500
                    .ShotRooms += 1
                Case 6, 7, 8, 9, 10, 11
                    '設置(造船所と同じ対応: 1→HasRecreationRoom, 2→HasInfirmary)
                    cost = roomCosts(selectedWork - 6)
                    ' The index `selectedWork` - 6 follows the `roomNames` order, as `SetRoom`
                    ' expects.
                    SetRoom(current, selectedWork - 6, True)
                Case 12
                    cost = 500
                    .CrewRooms -= 1
                Case 13
                    cost = 500
                    .FoodRooms -= 1
                Case 14
                    cost = 500
                    .CargoRooms -= 1
                Case 15
                    cost = 500
                    .ShotRooms -= 1
                Case 16, 17, 18, 19, 20, 21
                    cost = 500
                    ' The index `selectedWork` - 16 uses the same order, here clearing the room.
                    SetRoom(current, selectedWork - 16, False)
                Case 22
                    '大砲の設置
                    If selectedCannon = 0 OrElse count = 0 Then Exit Sub
                    cannon = GameData.Index.GetCannon(selectedCannon)
                    cost = cannon.Price * count
                    .CannonId = selectedCannon
                    ' Install sets the count outright, not adding to it, together with the new
                    ' cannon type.
                    .Cannons = count
                Case 23
                    '大砲の増設
                    cannon = GameData.Index.GetCannon(.CannonId)
                    cost = cannon.Price * count
                    .Cannons += count
                Case 24
                    '大砲の解体(費用の制限なし: 大砲代が戻る)
                    cannon = GameData.Index.GetCannon(.CannonId)
                    ' Removal gives a negative cost, which is refunded below. For example, 2
                    ' cannons at 300 give -600, and 600 is added to `Money`.
                    cost = -cannon.Price * count
                    .Cannons -= count
                    ' Removing every cannon also clears the type, so `BuildWorkList` then offers
                    ' only the install row.
                    If .Cannons <= 0 Then
                        .Cannons = 0
                        .CannonId = 0
                    End If
                Case 25
                    '改称
                    If txtShipName.Text = "" OrElse txtShipName.Text.Length > 8 Then Exit Sub
                    cost = 100
                    .ShipName = txtShipName.Text
            End Select
        End With
        ' Positive costs are paid, negative ones refunded, and zero leaves `Money` unchanged.
        If cost > 0 Then
            GameData.Text.SubtractMoney(cost)
        ElseIf cost < 0 Then
            GameData.Text.AddMoney(-cost)
        End If
        ' The changes reach the game only here, when the edited copy is written back.
        GameData.CurrentVoyage.SetShipStats(current)

        '表示を戻す
        selectedWork = 0
        selectedCannon = 0
        csGun.Visible = False
        cGunList.Visible = False
        countButton.Visible = False
        costButton.Visible = False
        txtShipName.Visible = False
        cCMD.Active = False
        cCMD.ResetState()
        Open()
    End Sub

    '特殊室の有無(roomNames の並び)
    Private Sub SetRoom(ByVal stats As PlayerStats, ByVal index As Integer, ByVal value As Boolean)
        Select Case index
            Case 0 : stats.HasGalley = value
            Case 1 : stats.HasRecreationRoom = value
            Case 2 : stats.HasInfirmary = value
            Case 3 : stats.HasPowderRoom = value
            Case 4 : stats.HasWorkshop = value
            Case 5 : stats.HasMaterialRoom = value
        End Select
    End Sub

    Private Sub txtShipName_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles txtShipName.KeyPress
        ' Blocks six punctuation characters from being typed into the ship name.
        Select Case e.KeyChar
            Case "."c, ":"c, ";"c, ","c, "/"c, "\"c
                e.Handled = True
        End Select
    End Sub

    Private Sub txtShipName_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtShipName.TextChanged
        ' Enabled for 1–8 characters, but only when `Money` covers the 100 rename fee charged in
        ' `cCMD_Pressed`.
        If Me.txtShipName.Text <> "" AndAlso txtShipName.Text.Length <= 8 Then
            cCMD.Active = True
            If GameData.Text.Money < 100 Then
                cCMD.Active = False
            End If
        Else
            cCMD.Active = False
        End If

    End Sub

    ''' <summary>
    ''' Signature of the `Closed` event, which carries no arguments.
    ''' </summary>
    Public Delegate Sub ClosedHandler()
End Class
