''' <summary>
''' 全てのUI_Listシーン管理を行うクラス
''' </summary>
Public Class MapDetailPanel

    ''' <summary>
    ''' カーソルがクリックされたときに発生します。
    ''' </summary>
    Public Event Selected As ActionHandler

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
    Private cOptionList() As CellControl
    ''' <summary>
    ''' 現在表示中のリスト名
    ''' </summary>
    Private StrList As String

    ''' <summary>
    ''' 矩形の定数群
    ''' </summary>
    Private P_Land_Rct As Rectangle, P_Tokusan_Rct As Rectangle, P_Ship_Rct As Rectangle, P_Zing_Rct As Rectangle, P_Arm_Rct As Rectangle, P_Irai_Rct As Rectangle

    ''' <summary>
    ''' 情報画面を作ります。背景は「出航」だけで、左側に詳細、右側の上に種類のボタン、その下にリストを置きます。
    ''' </summary>
    Public Sub New(ByRef pForm As Form)
        Disp = New PictureBox

        Dim xBitmap As New Bitmap(pForm.Width, pForm.Height)
        Using g As Graphics = Graphics.FromImage(xBitmap)
            g.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, xBitmap.Width, xBitmap.Height), GraphicsUnit.Pixel)
        End Using

        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(pForm.Width, pForm.Height)
            .Image = xBitmap
            .Enabled = False
            .Visible = True
        End With
        pForm.Controls.Add(Disp)

        ' 詳細の描画領域（画面の座標）。島はその下 (100, 470) にミニマップも描く
        P_Land_Rct = New Rectangle(10, 2, 300, 466)
        P_Zing_Rct = New Rectangle(10, 10, 300, 370)
        P_Ship_Rct = New Rectangle(10, 10, 300, 300)
        P_Tokusan_Rct = New Rectangle(10, 10, 300, 50)
        P_Arm_Rct = New Rectangle(10, 10, 300, 240)
        P_Irai_Rct = New Rectangle(10, 10, 300, 200)

        '港に戻る
        cPort = New ActionButton(New Point(965, 602), New Size(150, 25))
        With cPort
            .FontSize = 14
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
            .Visible = False
        End With
        Disp.Controls.Add(cList)

        '種類のボタン（Tag にリスト名）
        Dim names() As String = {"島", "船", "仲間", "アイテム", "依頼", "特産品"}
        ReDim cOptionList(names.Length - 1)
        For i As Integer = 0 To names.Length - 1
            cOptionList(i) = New CellControl(New Point(345 + i * 110, 5), New Size(105, 25), CellControl.CheckBoxStyle.Radio, 0)
            With cOptionList(i)
                .FontSize = 14
                .SetCheck(Disp.Image, GameData.Images.GetImage("check"), names(i), False, True)
                .Tag = names(i)
                AddHandler .Clicked, AddressOf OptionClicked
            End With
            Disp.Controls.Add(cOptionList(i))
        Next i

        Disp.Refresh()
    End Sub

    ''' <summary>
    ''' 種類のボタンを押したとき、そのボタンだけを選んだ状態にしてリストを替えます。
    ''' </summary>
    Private Sub OptionClicked(ByVal sender As Object, ByVal e As MouseEventArgs)
        For Each opt As CellControl In cOptionList
            opt.Checked = (opt Is sender)
        Next opt
        ListChange(CStr(CType(sender, CellControl).Tag))
    End Sub

    ''' <summary>
    ''' リストを非表示にし、表示領域を前面に出します。
    ''' </summary>
    Public Sub ClearSelection()
        cList.Visible = False  'リスト非表示
        ' With no list name, later detail drawing matches no case and draws nothing.
        StrList = ""    '現在表示中のリスト名を削除
        With Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub
    ''' <summary>
    ''' カーソルをクリックしたときの反応
    ''' </summary>
    Private Sub ListClick() Handles cPort.Clicked
        ' Disabled before raising the event, so list changes are ignored until ClearSelection
        ' enables the display again.
        Disp.Enabled = False
        RaiseEvent Selected()   '----クリアシーンへ
    End Sub

    ''' <summary>
    ''' リストを更新し、表示します。
    ''' </summary>
    ''' <param name="TypeName">リスト内容を指定します「 島・仲間・船・特産品・依頼・アイテム 」</param>
    Private Sub ListChange(ByVal TypeName As String)
        If Disp.Visible Then
            ' A disabled display means a rebuild or a click is in progress, so the request is
            ' ignored. Nothing changes while the display is hidden.
            If Disp.Enabled = False Then Exit Sub

            ' Disabled while the list is rebuilt and enabled again below, so a second change
            ' cannot start in between.
            Disp.Enabled = False

            Dim ListTitle As String = TypeName & "リスト"
            ' Set before the list is built, because the detail drawing picks its area and
            ' layout from this name. An unknown name gives an empty list, and the detail
            ' drawing then draws nothing.
            StrList = TypeName

            Dim dList As ArrayList
            Select Case TypeName
                Case "島" : dList = GameData.Master.GetIslandListRows()
                Case "船" : dList = GameData.CurrentVoyage.BuildShipTypeRows()
                Case "仲間" : dList = GameData.Progress.BuildPartyRows()
                Case "アイテム" : dList = GameData.Player.BuildItemRows()
                Case "依頼" : dList = GameData.Text.BuildReport()
                Case "特産品" : dList = GameData.Master.GetSpecialtyListRows()
                Case Else : dList = New ArrayList
            End Select

            ' An empty result hides the list instead of writing it with no rows.
            If dList.Count > 0 Then
                cList.SetItems(GameData.Table.GetColumns(ListTitle), dList)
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
    Private Sub ListChange(ByVal id As Integer, ByVal OptInt As Integer) Handles cList.ItemPointed
        ' The event gives a row index. The record idCounter is read from that row's "idCounter" column, and
        ' CInt throws if the value is not numeric.
        Dim mID As Integer = CInt(cList.GetValue(id, "ID"))
        LisMakeDraw(mID)
    End Sub

    ''' <summary>
    ''' 選択項目の詳細を描画します。
    ''' </summary>
    Private Sub LisMakeDraw(ByVal mID As Integer)
        ' Draws straight into the display image, so Disp.Image must already be set. Refresh at
        ' the end shows the result.
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            Dim DrawFlag As Boolean = False
            Dim DrawPos As New Point(100, 470)
            Dim DrawBackRct As Rectangle
            Select Case StrList
                Case "島" : DrawFlag = True : DrawBackRct = P_Land_Rct
                Case "仲間" : DrawFlag = True : DrawBackRct = P_Zing_Rct
                Case "船" : DrawFlag = True : DrawBackRct = P_Ship_Rct
                Case "特産品" : DrawFlag = True : DrawBackRct = P_Tokusan_Rct
                Case "アイテム" : DrawFlag = True : DrawBackRct = P_Arm_Rct
                Case "依頼" : DrawFlag = True : DrawBackRct = P_Irai_Rct
            End Select

            If DrawFlag = True Then
                ' Copies the same area from the "出航" image onto itself, which wipes the
                ' previous details before new ones are drawn.
                g.DrawImage(GameData.Images.GetImage("出航"), DrawBackRct.Left, DrawBackRct.Top, DrawBackRct, GraphicsUnit.Pixel)

                ' Islands also use the mini-map area, so that area is wiped too.
                If StrList = "島" Then g.DrawImage(GameData.Images.GetImage("出航"), DrawPos.X, DrawPos.Y, New Rectangle(DrawPos.X, DrawPos.Y, 250, 150), GraphicsUnit.Pixel)

                ' An idCounter of 0, sent when an item is selected, only clears the area.
                If mID > 0 Then
                    Dim mFont As New Font("MS UI Gothic", 14)
                    Calc.FillShade(g, DrawBackRct.Location, DrawBackRct.Size, Color.Black, 50)
                    Select Case StrList
                        Case "島"
                            Dim PBInfo As Row = GameData.Master.BuildIslandDetailRow(mID)
                            Dim MriInfo As ExtendedRecord = GameData.Index.GetIsland(mID)
                            Dim ArrowStr As String = "矢印"
                            Dim DrawArrowPos As Point

                            ' The map position is divided by 20 to fit the 250x150 mini-map,
                            ' so 2500 and 1500 are its centre lines. The arrow image is picked
                            ' by quadrant, and on the right or lower side it is shifted back
                            ' by its 25 px size. Example: MapX = 3000, MapY = 400 gives
                            ' the upper-right arrow at (125, 20).
                            If MriInfo.MapX <= 2500 AndAlso MriInfo.MapY <= 1500 Then
                                ArrowStr &= "左上" : DrawArrowPos = New Point(MriInfo.MapX \ 20, MriInfo.MapY \ 20)
                            ElseIf MriInfo.MapX > 2500 AndAlso MriInfo.MapY <= 1500 Then
                                ArrowStr &= "右上" : DrawArrowPos = New Point(MriInfo.MapX \ 20 - 25, MriInfo.MapY \ 20)
                            ElseIf MriInfo.MapX <= 2500 AndAlso MriInfo.MapY > 1500 Then
                                ArrowStr &= "左下" : DrawArrowPos = New Point(MriInfo.MapX \ 20, MriInfo.MapY \ 20 - 25)
                            Else
                                ArrowStr &= "右下" : DrawArrowPos = New Point(MriInfo.MapX \ 20 - 25, MriInfo.MapY \ 20 - 25)
                            End If
                            g.DrawImage(GameData.Images.GetImage("ミニマップ"), DrawPos.X, DrawPos.Y, New Rectangle(0, 0, 250, 150), GraphicsUnit.Pixel)
                            g.DrawImage(GameData.Images.GetImage(ArrowStr), DrawPos.X + DrawArrowPos.X, DrawPos.Y + DrawArrowPos.Y, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)

                            ' Production data comes in triples: image name at i, output at i +
                            ' 1, stock at i + 2. i = 0, 3, 6, 9 and 12 gives five rows, each
                            ' 49 px high (48 px icon plus a 1 px gap). An empty name skips its
                            ' row but keeps the row's place.
                            For i = 0 To 12 Step 3
                                If PBInfo.Cell(i) <> "" Then
                                    g.DrawImage(GameData.Images.GetImage(PBInfo.Cell(i)), DrawBackRct.Left + 1, DrawBackRct.Top + 1 + 49 * (i \ 3), New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)

                                    Calc.DrawText(g, "生産量 = " & PBInfo.Cell(i + 1), mFont, New RectangleF(DrawBackRct.Left + 50, DrawBackRct.Top + 1 + 49 * (i \ 3), DrawBackRct.Width - 50, 24), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                    Calc.DrawText(g, "倉庫数 = " & PBInfo.Cell(i + 2), mFont, New RectangleF(DrawBackRct.Left + 50, DrawBackRct.Top + 25 + 49 * (i \ 3), DrawBackRct.Width - 50, 24), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                End If
                            Next

                            ' Pos grows by 48, 72 and 96 to 48, 120 and 216. Each image is
                            ' bottom-aligned to Top + 250 + Pos whatever its height, and its
                            ' label sits in the 20 px band just above that line.
                            Dim HaffHeight() As Integer = {48, 72, 96}
                            Dim jSize As Size, Pos As Integer = 0
                            For i = 15 To 17
                                jSize = GameData.Images.GetImageSize(PBInfo.Cell(i) & "東")
                                Pos += HaffHeight(i - 15)
                                g.DrawImage(GameData.Images.GetImage(PBInfo.Cell(i) & "東"), DrawBackRct.Left + 1, DrawBackRct.Top + 250 + Pos - jSize.Height, New Rectangle(0, 0, jSize.Width, jSize.Height), GraphicsUnit.Pixel)
                                Calc.DrawText(g, PBInfo.Cell(i), mFont, New RectangleF(DrawBackRct.Left + jSize.Width + 2, DrawBackRct.Top + 250 + Pos - 20, DrawBackRct.Width - jSize.Width - 2, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Next i
                        Case "仲間"
                            Dim PiInfo As StatBlock = GameData.Progress.GetSailor(mID)
                            Dim hInfo As StatBlock3 = GameData.Index.GetJob(PiInfo.RaceId)
                            Dim gStr As String = "", jSize As Size

                            ' idCounter 100 uses the player portrait. Other IDs use the note of their
                            ' job header.
                            If mID = 100 Then gStr = "プレイヤー" Else gStr = hInfo.ImageKey
                            jSize = GameData.Images.GetImageSize("縮小" & gStr)
                            ' The portrait is bottom-aligned within the first 49 px.
                            g.DrawImage(GameData.Images.GetImage("縮小" & gStr), DrawBackRct.Left, DrawBackRct.Top + (49 - jSize.Height), New Rectangle(0, 0, jSize.Width, jSize.Height), GraphicsUnit.Pixel)

                            ' Slots 0 to 2 get the job and skill names below. Perks fill slot
                            ' 3 upward, and the array has room for eight of them.
                            Dim StrData(10) As String, m As StatBlock = GameData.Progress.GetSailor(mID)

                            StrData(0) = GameData.Progress.GetTraitName(CType(m.DietTrait, PartyRoster.Trait))
                            StrData(1) = GameData.Progress.GetTraitName(CType(m.CombatTrait, PartyRoster.Trait))
                            StrData(2) = GameData.Progress.GetTraitName(CType(m.RoleTrait, PartyRoster.Trait))

                            Calc.DrawText(g, GameData.Progress.GetTraitName(CType(m.DietTrait, PartyRoster.Trait)), mFont, New RectangleF(DrawBackRct.Left + 100, DrawBackRct.Top + 0, 95, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Calc.DrawText(g, GameData.Progress.GetTraitName(CType(m.CombatTrait, PartyRoster.Trait)), mFont, New RectangleF(DrawBackRct.Left + 100, DrawBackRct.Top + 20, 95, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            Calc.DrawText(g, GameData.Progress.GetTraitName(CType(m.RoleTrait, PartyRoster.Trait)), mFont, New RectangleF(DrawBackRct.Left + 100, DrawBackRct.Top + 40, 95, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                            Dim mEItem(3) As String
                            Dim ItemTitle() As String = {"武器", " 鎧 ", " 兜 ", " 盾 "}
                            Dim ArmorID As Integer
                            For i = 0 To 3
                                ArmorID = GameData.Progress.GetEquipableCategory(mID, CType(i, PartyRoster.ResourceKind))
                                ' A non-positive idCounter marks a slot that cannot be equipped. If
                                ' the slot is allowed but nothing is equipped, the entry stays
                                ' Nothing and only the title is drawn.
                                If 0 < ArmorID Then
                                    Dim aInfo As IdLabelPair = GameData.Index.GetEquipmentCategory(ArmorID)
                                    Dim StateStr As String = "", rAtk As Integer, rDef As Integer, rAgl As Integer
                                    Dim pwID As Integer = GameData.Player.FindEquippedEntryId(mID, CType(i, PartyRoster.ResourceKind))
                                    If 0 < pwID Then
                                        GameData.Player.ReadEntryStats(pwID, StateStr, rAtk, rDef, rAgl)
                                        mEItem(i) = StateStr
                                    End If
                                Else
                                    mEItem(i) = "装備不可"
                                End If
                            Next i
                            For i = 0 To 3
                                Calc.DrawText(g, ItemTitle(i) & " : " & mEItem(i), mFont, New RectangleF(DrawBackRct.Left + 1, DrawBackRct.Top + 65 + i * 20, DrawBackRct.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                            Next i

                            StrData(0) = "職種 : " & hInfo.Name
                            GameData.Progress.GetSkillNames(mID, StrData(1), StrData(2))
                            Dim ItemList As ArrayList = GameData.Progress.GetPerkRows(mID), ic As Integer = 0
                            If ItemList.Count > 0 Then
                                For Each ai As Row In ItemList
                                    StrData(3 + ic) = ai.Cell(0)
                                    ic += 1
                                Next ai
                            End If

                            ' Empty entries are skipped but keep their 20 px row, so the lines
                            ' stay at fixed places.
                            For i = 0 To StrData.Length - 1
                                If StrData(i) <> "" Then
                                    Calc.DrawText(g, StrData(i), mFont, New RectangleF(DrawBackRct.Left + 1, DrawBackRct.Top + 145 + i * 20, DrawBackRct.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                                End If
                            Next
                        Case "船"
                            Dim ustr As String = GameData.CurrentVoyage.GetShipTypeName(mID) & "東"
                            Dim jSize As Size = GameData.Images.GetImageSize(ustr)
                            ' The ship image is centred in the area by its own size.
                            g.DrawImage(GameData.Images.GetImage(ustr), DrawBackRct.Left + (DrawBackRct.Width - jSize.Width) \ 2, DrawBackRct.Top + (DrawBackRct.Height - jSize.Height) \ 2, New Rectangle(0, 0, jSize.Width, jSize.Height), GraphicsUnit.Pixel)
                        Case "特産品"
                            g.DrawImage(GameData.Images.GetImage(GameData.Master.GetGoodName(mID)), DrawBackRct.Left + 1, DrawBackRct.Top + 1, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                        Case "アイテム"
                            If mID > 0 Then
                                Dim ArmList As ArrayList = GameData.Player.BuildAffixRows(mID)
                                If ArmList.Count > 0 Then
                                    Dim ai As Row, cc As Integer = 0
                                    For Each ai In ArmList
                                        ' Each alchemy part takes a 40 px row: a 27x40 icon
                                        ' with its name to the right.
                                        g.DrawImage(GameData.Images.GetImage("錬金" & ai.Cell(1)), P_Arm_Rct.Left, P_Arm_Rct.Top + cc * 40, New Rectangle(0, 0, 27, 40), GraphicsUnit.Pixel)
                                        Calc.DrawText(g, GameData.Player.TranslateAffix(ai.Cell(1)), mFont, New RectangleF(P_Arm_Rct.Left + 30, P_Arm_Rct.Top + 40 * cc, P_Arm_Rct.Width - 30, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                        cc += 1
                                    Next ai
                                End If
                            End If
                        Case "依頼"
                            If mID > 0 Then
                                Calc.DrawText(g, GameData.Text.DescribeEntry(mID), mFont, New RectangleF(DrawBackRct.Left + 1, DrawBackRct.Top + 1, DrawBackRct.Width, DrawBackRct.Height), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                            End If
                    End Select
                    mFont.Dispose()
                End If
            End If
        End Using

        Disp.Refresh()
    End Sub

    ''' <summary>
    ''' 項目なにもなしのリスト描画
    ''' </summary>
    Private Sub LisMakeDraw() Handles cList.PointerLeft
        LisMakeDraw(0)
    End Sub

    Public Delegate Sub ActionHandler()

End Class
