''' <summary>
''' 全てのUI_Listシーン管理を行うクラス
''' </summary>
Public Class MapDetailPanel

    ''' <summary>
    ''' カーソルがクリックされたときに発生します。
    ''' </summary>
    Public Event Closed As ActionHandler

    ''' <summary>
    ''' リスト表示用ピクチャボックス
    ''' </summary>
    Private WithEvents Disp As PictureBox
    ''' <summary>
    ''' マウスカーソル
    ''' </summary>
    Private WithEvents cPort As ActionButton
    ''' <summary>
    ''' リスト用コントロール
    ''' </summary>
    Private WithEvents cList As ItemListBox
    ''' <summary>
    ''' 1～Xまで表示するためのリストコントロール
    ''' </summary>
    Private categoryButtons() As CellControl
    ''' <summary>
    ''' 現在表示中のリスト名
    ''' </summary>
    Private currentListName As String

    ''' <summary>
    ''' 矩形の定数群
    ''' </summary>
    Private islandRect As Rectangle, goodsRect As Rectangle, shipRect As Rectangle, memberRect As Rectangle, itemRect As Rectangle, requestRect As Rectangle

    ''' <summary>
    ''' 情報画面を作ります。背景は「出航」だけで、左側に詳細、右側の上に種類のボタン、その下にリストを置きます。
    ''' </summary>
    Public Sub New(ByRef owner As Form)
        ' Disp is the full-size panel that holds every other control, and its bitmap is the
        ' surface that DrawDetails paints into; it starts disabled, so ListChange ignores category
        ' clicks until ClearSelection enables it.
        Disp = New PictureBox

        Dim canvas As New Bitmap(owner.Width, owner.Height)
        Using g As Graphics = Graphics.FromImage(canvas)
            ' The background is copied one-to-one from its own (0, 0) origin, so any later copy of
            ' a rectangle from the same image at the same screen position restores exactly the
            ' pixels that were there.
            g.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, canvas.Width, canvas.Height), GraphicsUnit.Pixel)
        End Using

        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = canvas
            .Enabled = False
            .Visible = True
        End With
        owner.Controls.Add(Disp)

        ' 詳細の描画領域（画面の座標）。島はその下 (100, 470) にミニマップも描く
        islandRect = New Rectangle(10, 2, 300, 466)
        ' Every detail area except the island one starts at (10, 10) and is 300 px wide; only the
        ' height differs, and that height is the region DrawDetails erases and shades for the
        ' category.
        memberRect = New Rectangle(10, 10, 300, 370)
        shipRect = New Rectangle(10, 10, 300, 300)
        goodsRect = New Rectangle(10, 10, 300, 50)
        itemRect = New Rectangle(10, 10, 300, 240)
        requestRect = New Rectangle(10, 10, 300, 200)

        '港に戻る
        cPort = New ActionButton(New Point(965, 602), New Size(150, 25))
        With cPort
            .FontSize = 14
            ' The button gets the panel bitmap as its background so it blends with the scene drawn
            ' behind it.
            .SetBackground(Disp.Image)
            .Caption = "港に戻る"
        End With
        Disp.Controls.Add(cPort)

        'リスト
        cList = New ItemListBox(New Point(345, 35), Disp.Image, False)
        With cList
            .FlickEnabled = False
            .VisibleRows = 20
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
            ' The list stays hidden until ListChange finds at least one row for a category.
            .Visible = False
        End With
        Disp.Controls.Add(cList)

        '種類のボタン（Tag にリスト名）
        Dim names() As String = {"島", "船", "仲間", "アイテム", "依頼", "特産品"}
        ReDim categoryButtons(names.Length - 1)
        For i As Integer = 0 To names.Length - 1
            ' Buttons are spaced 110 px apart and are 105 px wide, leaving a 5 px gap; the sixth
            ' button (i = 5) starts at x = 895.
            categoryButtons(i) = New CellControl(New Point(345 + i * 110, 5), New Size(105, 25), CellControl.CheckBoxStyle.Radio, 0)
            With categoryButtons(i)
                .FontSize = 14
                .SetCheck(Disp.Image, GameData.Images.GetImage("check"), names(i), False, True)
                .Tag = names(i)
                ' All six buttons share one handler, which tells them apart only by their Tag.
                AddHandler .Clicked, AddressOf OptionClicked
            End With
            Disp.Controls.Add(categoryButtons(i))
        Next i

        Disp.Refresh()
    End Sub

    ''' <summary>
    ''' 種類のボタンを押したとき、そのボタンだけを選んだ状態にしてリストを替えます。
    ''' </summary>
    Private Sub OptionClicked(ByVal sender As Object, ByVal e As MouseEventArgs)
        For Each opt As CellControl In categoryButtons
            ' The buttons behave as radio buttons, but exclusivity is kept here by hand: only the
            ' sender stays checked.
            opt.Checked = (opt Is sender)
        Next opt
        ' The Tag string both selects the row source in ListChange and prefixes the column table
        ' name.
        ListChange(CStr(CType(sender, CellControl).Tag))
    End Sub

    ''' <summary>
    ''' リストを非表示にし、表示領域を前面に出します。
    ''' </summary>
    Public Sub ClearSelection()
        cList.Visible = False  'リスト非表示
        ' With the name cleared, DrawDetails matches no category and draws nothing until a new
        ' list is chosen.
        currentListName = ""    '現在表示中のリスト名を削除
        With Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub
    ''' <summary>
    ''' カーソルをクリックしたときの反応
    ''' </summary>
    Private Sub cPort_Clicked() Handles cPort.Clicked
        ' Disabling the panel makes ListChange return early, so category clicks do nothing until
        ' ClearSelection is called again.
        Disp.Enabled = False
        RaiseEvent Closed()   '----クリアシーンへ
    End Sub

    ''' <summary>
    ''' リストを更新し、表示します。
    ''' </summary>
    ''' <param name="listName">リスト内容を指定します「 島・仲間・船・特産品・依頼・アイテム 」</param>
    Private Sub ListChange(ByVal listName As String)
        If Disp.Visible Then
            If Disp.Enabled = False Then Exit Sub

            Disp.Enabled = False

            ' Example: "船" reads its columns from the table "船リスト".
            Dim tableName As String = listName & "リスト"
            ' The name is stored before the rows are fetched, so DrawDetails uses this category
            ' even when the list turns out empty.
            currentListName = listName

            Dim rows As ArrayList
            Select Case listName
                Case "島" : rows = GameData.Master.GetIslandListRows()
                Case "船" : rows = GameData.CurrentVoyage.BuildShipTypeRows()
                Case "仲間" : rows = GameData.Progress.BuildPartyRows()
                Case "アイテム" : rows = GameData.Player.BuildItemRows()
                Case "依頼" : rows = GameData.Text.BuildReport()
                Case "特産品" : rows = GameData.Master.GetSpecialtyListRows()
                ' An unknown name yields an empty list, which hides the list control below.
                Case Else : rows = New ArrayList
            End Select

            ' With no rows the list is hidden rather than shown empty, and the previous details
            ' stay on screen.
            If rows.Count > 0 Then
                cList.SetItems(GameData.Table.GetColumns(tableName), rows)
                cList.Visible = True
            Else
                cList.Visible = False
            End If

            Disp.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' 要素選択時のリストの更新
    ''' </summary>
    Private Sub ListChange(ByVal index As Integer, ByVal column As Integer) Handles cList.ItemPointed
        ' The pointed row's "ID" column is the record key that DrawDetails uses for every
        ' category.
        Dim recordId As Integer = CInt(cList.GetValue(index, "ID"))
        DrawDetails(recordId)
    End Sub

    ''' <summary>
    ''' 選択項目の詳細を描画します。
    ''' </summary>
    Private Sub DrawDetails(ByVal recordId As Integer)
        ' Drawing goes straight into the panel's bitmap, so nothing appears until the Refresh at
        ' the end.
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            Dim hasArea As Boolean = False
            Dim miniMapPos As New Point(100, 470)
            Dim detailRect As Rectangle
            Select Case currentListName
                Case "島" : hasArea = True : detailRect = islandRect
                Case "仲間" : hasArea = True : detailRect = memberRect
                Case "船" : hasArea = True : detailRect = shipRect
                Case "特産品" : hasArea = True : detailRect = goodsRect
                Case "アイテム" : hasArea = True : detailRect = itemRect
                Case "依頼" : hasArea = True : detailRect = requestRect
            End Select

            If hasArea = True Then
                ' Copying the matching background region over the detail area erases whatever an
                ' earlier call drew there.
                g.DrawImage(GameData.Images.GetImage("出航"), detailRect.Left, detailRect.Top, detailRect, GraphicsUnit.Pixel)

                ' Islands also clear the 250x150 mini-map area below the detail column, since only
                ' they draw there.
                If currentListName = "島" Then g.DrawImage(GameData.Images.GetImage("出航"), miniMapPos.X, miniMapPos.Y, New Rectangle(miniMapPos.X, miniMapPos.Y, 250, 150), GraphicsUnit.Pixel)

                ' A record id of 0, as sent when the pointer leaves the list, leaves only the
                ' cleared background.
                If recordId > 0 Then
                    Dim mFont As New Font("MS UI Gothic", 14)
                    ' The area is darkened with a black shade so the white text stays readable on
                    ' the background.
                    Calc.FillShade(g, detailRect.Location, detailRect.Size, Color.Black, 50)
                    Select Case currentListName
                        Case "島"
                            Dim islandInfo As Row = GameData.Master.BuildIslandDetailRow(recordId)
                            Dim island As ExtendedRecord = GameData.Index.GetIsland(recordId)
                            Dim arrowImage As String = "矢印"
                            Dim arrowPos As Point

                            ' The map position is divided by 20 to fit the 250x150 mini-map,
                            ' so 2500 and 1500 are its centre lines. The arrow image is picked
                            ' by quadrant, and on the right or lower side it is shifted back
                            ' by its 25 px size. Example: MapX = 3000, MapY = 400 gives
                            ' the upper-right arrow at (125, 20).
                            If island.MapX <= 2500 AndAlso island.MapY <= 1500 Then
                                arrowImage &= "左上" : arrowPos = New Point(island.MapX \ 20, island.MapY \ 20)
                            ElseIf island.MapX > 2500 AndAlso island.MapY <= 1500 Then
                                arrowImage &= "右上" : arrowPos = New Point(island.MapX \ 20 - 25, island.MapY \ 20)
                            ElseIf island.MapX <= 2500 AndAlso island.MapY > 1500 Then
                                arrowImage &= "左下" : arrowPos = New Point(island.MapX \ 20, island.MapY \ 20 - 25)
                            Else
                                arrowImage &= "右下" : arrowPos = New Point(island.MapX \ 20 - 25, island.MapY \ 20 - 25)
                            End If
                            g.DrawImage(GameData.Images.GetImage("ミニマップ"), miniMapPos.X, miniMapPos.Y, New Rectangle(0, 0, 250, 150), GraphicsUnit.Pixel)
                            g.DrawImage(GameData.Images.GetImage(arrowImage), miniMapPos.X + arrowPos.X, miniMapPos.Y + arrowPos.Y, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)

                            ' The cells come in five groups of three (image name, output, storage)
                            ' at i = 0, 3, 6, 9, 12; each group uses a 49 px row, so i = 9 draws
                            ' at Top + 148, and a group with an empty image name leaves its row
                            ' blank.
                            For i = 0 To 12 Step 3
                                If islandInfo.Cell(i) <> "" Then
                                    g.DrawImage(GameData.Images.GetImage(islandInfo.Cell(i)), detailRect.Left + 1, detailRect.Top + 1 + 49 * (i \ 3), New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)

                                    Calc.DrawText(g, "生産量 = " & islandInfo.Cell(i + 1), mFont, New RectangleF(detailRect.Left + 50, detailRect.Top + 1 + 49 * (i \ 3), detailRect.Width - 50, 24), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                    Calc.DrawText(g, "倉庫数 = " & islandInfo.Cell(i + 2), mFont, New RectangleF(detailRect.Left + 50, detailRect.Top + 25 + 49 * (i \ 3), detailRect.Width - 50, 24), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                End If
                            Next

                            ' shipOffset grows by 48, 72 and 96 to 48, 120 and 216. Each image is
                            ' bottom-aligned to Top + 250 + shipOffset whatever its height, and its
                            ' label sits in the 20 px band just above that line.
                            Dim shipSteps() As Integer = {48, 72, 96}
                            Dim imageSize As Size, shipOffset As Integer = 0
                            For i = 15 To 17
                                ' Cells 15 to 17 hold ship type names; the "東" suffix picks the
                                ' image facing east, and its size is needed for bottom alignment.
                                imageSize = GameData.Images.GetImageSize(islandInfo.Cell(i) & "東")
                                shipOffset += shipSteps(i - 15)
                                g.DrawImage(GameData.Images.GetImage(islandInfo.Cell(i) & "東"), detailRect.Left + 1, detailRect.Top + 250 + shipOffset - imageSize.Height, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
                                Calc.DrawText(g, islandInfo.Cell(i), mFont, New RectangleF(detailRect.Left + imageSize.Width + 2, detailRect.Top + 250 + shipOffset - 20, detailRect.Width - imageSize.Width - 2, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Next i
                        Case "仲間"
                            Dim member As StatBlock = GameData.Progress.GetSailor(recordId)
                            Dim job As StatBlock3 = GameData.Index.GetJob(member.RaceId)
                            Dim portraitName As String = "", imageSize As Size

                            ' Record 100 always uses the player portrait; everyone else uses the
                            ' image of the job looked up by RaceId.
                            If recordId = 100 Then portraitName = "プレイヤー" Else portraitName = job.ImageKey
                            imageSize = GameData.Images.GetImageSize("縮小" & portraitName)
                            ' The portrait is bottom-aligned to Top + 49: for a 40 px tall image
                            ' it is drawn at Top + 9.
                            g.DrawImage(GameData.Images.GetImage("縮小" & portraitName), detailRect.Left, detailRect.Top + (49 - imageSize.Height), New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)

                            ' lines has 11 entries (indices 0 to 10); entries left empty are
                            ' skipped when drawn.
                            Dim lines(10) As String, sailor As StatBlock = GameData.Progress.GetSailor(recordId)

                            lines(0) = GameData.Progress.GetTraitName(CType(sailor.DietTrait, PartyRoster.Trait))
                            lines(1) = GameData.Progress.GetTraitName(CType(sailor.CombatTrait, PartyRoster.Trait))
                            lines(2) = GameData.Progress.GetTraitName(CType(sailor.RoleTrait, PartyRoster.Trait))

                            ' The three trait names go in a 95 px column at Left + 100, 20 px
                            ' apart, to the right of the portrait.
                            Calc.DrawText(g, GameData.Progress.GetTraitName(CType(sailor.DietTrait, PartyRoster.Trait)), mFont, New RectangleF(detailRect.Left + 100, detailRect.Top + 0, 95, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Calc.DrawText(g, GameData.Progress.GetTraitName(CType(sailor.CombatTrait, PartyRoster.Trait)), mFont, New RectangleF(detailRect.Left + 100, detailRect.Top + 20, 95, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Calc.DrawText(g, GameData.Progress.GetTraitName(CType(sailor.RoleTrait, PartyRoster.Trait)), mFont, New RectangleF(detailRect.Left + 100, detailRect.Top + 40, 95, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                            Dim equipmentNames(3) As String
                            Dim slotTitles() As String = {"武器", " 鎧 ", " 兜 ", " 盾 "}
                            Dim equipType As Integer
                            For i = 0 To 3
                                ' Slots 0 to 3 are cast to ResourceKind in the same order as
                                ' slotTitles; a category of 0 or less means the sailor cannot use
                                ' that slot.
                                equipType = GameData.Progress.GetEquipableCategory(recordId, CType(i, PartyRoster.ResourceKind))
                                If 0 < equipType Then
                                    Dim equipTypeRecord As IdLabelPair = GameData.Index.GetEquipmentCategory(equipType)
                                    Dim itemName As String = "", power As Integer, weight As Integer, hit As Integer
                                    Dim entryId As Integer = GameData.Player.FindEquippedEntryId(recordId, CType(i, PartyRoster.ResourceKind))
                                    ' When nothing is equipped in a usable slot, the name stays
                                    ' unset and only the slot title is printed.
                                    If 0 < entryId Then
                                        GameData.Player.ReadEntryStats(entryId, itemName, power, weight, hit)
                                        equipmentNames(i) = itemName
                                    End If
                                Else
                                    equipmentNames(i) = "装備不可"
                                End If
                            Next i
                            For i = 0 To 3
                                ' The four equipment rows start at Top + 65, 20 px apart, so the
                                ' shield row sits at Top + 125.
                                Calc.DrawText(g, slotTitles(i) & " : " & equipmentNames(i), mFont, New RectangleF(detailRect.Left + 1, detailRect.Top + 65 + i * 20, detailRect.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                            Next i

                            ' From here lines(0) to lines(2) hold the job name and the two skill
                            ' names from GetSkillNames, replacing the trait names stored earlier.
                            lines(0) = "職種 : " & job.Name
                            GameData.Progress.GetSkillNames(recordId, lines(1), lines(2))
                            Dim perkRows As ArrayList = GameData.Progress.GetPerkRows(recordId), perkIndex As Integer = 0
                            If perkRows.Count > 0 Then
                                For Each perkRow As Row In perkRows
                                    ' Perks fill lines(3) onward; the array has room for eight
                                    ' perks (indices 3 to 10), and a ninth perk would index past
                                    ' the end and throw.
                                    lines(3 + perkIndex) = perkRow.Cell(0)
                                    perkIndex += 1
                                Next perkRow
                            End If

                            For i = 0 To lines.Length - 1
                                If lines(i) <> "" Then
                                    ' Rows keep their index position even when earlier entries are
                                    ' empty: lines(3) is always drawn at Top + 205.
                                    Calc.DrawText(g, lines(i), mFont, New RectangleF(detailRect.Left + 1, detailRect.Top + 145 + i * 20, detailRect.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                                End If
                            Next
                        Case "船"
                            Dim shipImage As String = GameData.CurrentVoyage.GetShipTypeName(recordId) & "東"
                            Dim imageSize As Size = GameData.Images.GetImageSize(shipImage)
                            ' The ship is centred in the 300x300 area: a 200x100 image lands at
                            ' offset (50, 100).
                            g.DrawImage(GameData.Images.GetImage(shipImage), detailRect.Left + (detailRect.Width - imageSize.Width) \ 2, detailRect.Top + (detailRect.Height - imageSize.Height) \ 2, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
                        Case "特産品"
                            ' The good's name doubles as its image key, and only a 48x48 icon is
                            ' drawn.
                            g.DrawImage(GameData.Images.GetImage(GameData.Master.GetGoodName(recordId)), detailRect.Left + 1, detailRect.Top + 1, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                        Case "アイテム"
                            If recordId > 0 Then
                                Dim affixRows As ArrayList = GameData.Player.BuildAffixRows(recordId)
                                If affixRows.Count > 0 Then
                                    Dim affixRow As Row, affixIndex As Integer = 0
                                    For Each affixRow In affixRows
                                        ' Each affix takes a 40 px row with a 27x40 icon keyed by
                                        ' "錬金" plus the affix code; the 240 px item area fits six
                                        ' rows.
                                        g.DrawImage(GameData.Images.GetImage("錬金" & affixRow.Cell(1)), itemRect.Left, itemRect.Top + affixIndex * 40, New Rectangle(0, 0, 27, 40), GraphicsUnit.Pixel)
                                        ' The text starts 30 px in, just right of the 27 px icon,
                                        ' and is centred vertically within the row.
                                        Calc.DrawText(g, GameData.Player.TranslateAffix(affixRow.Cell(1)), mFont, New RectangleF(itemRect.Left + 30, itemRect.Top + 40 * affixIndex, itemRect.Width - 30, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                        affixIndex += 1
                                    Next affixRow
                                End If
                            End If
                        Case "依頼"
                            If recordId > 0 Then
                                Calc.DrawText(g, GameData.Text.DescribeEntry(recordId), mFont, New RectangleF(detailRect.Left + 1, detailRect.Top + 1, detailRect.Width, detailRect.Height), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                            End If
                    End Select
                    ' The font is created and disposed only inside the recordId > 0 branch, so
                    ' clearing calls never allocate one.
                    mFont.Dispose()
                End If
            End If
        End Using

        ' Refresh makes the PictureBox repaint the bitmap that was changed above.
        Disp.Refresh()
    End Sub

    ''' <summary>
    ''' 項目なにもなしのリスト描画
    ''' </summary>
    Private Sub DrawDetails() Handles cList.PointerLeft
        ' Leaving the list redraws with id 0, which erases the detail area, and the mini-map area
        ' for islands, without drawing new content.
        DrawDetails(0)
    End Sub

    ''' <summary>
    ''' Closed uses this parameterless signature, so its handlers receive no sender or arguments.
    ''' </summary>
    Public Delegate Sub ActionHandler()

End Class
