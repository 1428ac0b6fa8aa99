' Runs a sell screen drawn onto the owner form: one full-size PictureBox whose bitmap is painted
' once from two backgrounds, with a port button, a sell button and a multi-check item list as its
' child controls. Each later update repaints one strip of that bitmap by copying the same region
' of the buyer background, 320 px to the right, and then drawing text over it. Show must be called
' after construction to fill the list and enable the picture. Pointing at a row draws its affixes,
' and changing the checks updates the total and the sell button. Confirming a sale removes the
' checked items, adds the money and rebuilds the list, while the port button disables the screen
' and raises Closed.
Partial Public Class SellWindow
    Public Delegate Sub SaleCompletedHandler()

    ''' <summary>
    ''' Raised only from the port button handler, and it carries no information about what was sold.
    ''' </summary>
    Public Event Closed As SaleCompletedHandler

    Private WithEvents Disp As PictureBox

    'ポート
    Private WithEvents cPort As ActionButton
    'アイテムリスト
    Private WithEvents cList As ItemListBox
    '売却
    Private WithEvents cSell As ActionButton

    Private 売却マス矩形 As Rectangle
    Private 選択表示矩形 As Rectangle

    ''' <summary>
    ''' Reloads the list from the player's unequipped rows, hiding it when there are none, then
    ''' rewrites the status line at y 530 with either a warning or the count of sellable items.
    ''' </summary>
    Private Sub 売却物更新()
        Dim list As ArrayList = GameData.Player.BuildUnequippedRows()
        If list.Count > 0 Then
            cList.SetItems(GameData.Table.GetColumns("買い取り屋"), GameData.Player.BuildUnequippedRows())
            cList.Visible = True
        Else
            cList.Visible = False
        End If

        Dim f As New Font("MS UI Gothic", 14)
        Using cg As Graphics = Graphics.FromImage(Disp.Image)

            ' Background x 20 to 620 at y 530 lands at screen x 340 to 940, which is the same 320
            ' px shift the other redraws use.
            cg.DrawImage(GameData.Images.GetImage("買い取り屋"), 340, 530, New Rectangle(20, 530, 600, 20), GraphicsUnit.Pixel)

            If list.Count = 0 Then
                Calc.DrawText(cg, "所持アイテムがありません(装備しているものは売却できません)", f, New RectangleF(340, 530, 600, 40), Color.Yellow, StringAlignment.Near, StringAlignment.Near, False)
            Else
                Calc.DrawText(cg, "売却可能アイテム" & list.Count & "個(装備しているものは売却できません)", f, New RectangleF(340, 530, 600, 40), Color.White, StringAlignment.Near, StringAlignment.Near, False)
            End If

        End Using
        f.Dispose()

        Disp.Refresh()

    End Sub

    ''' <summary>
    ''' An ID of 0 or less only clears the affix area. Otherwise each affix row gets a 27x40 icon
    ''' and its translated name 30 px to the right. For example, with cnt 2 the icon is drawn at x
    ''' 345, y 380.
    ''' </summary>
    Private Sub 売却対象描画(ByVal ID As Integer)

        Using cg As Graphics = Graphics.FromImage(Disp.Image)
            cg.DrawImage(GameData.Images.GetImage("買い取り屋"), 320 + 売却マス矩形.Left, 0 + 売却マス矩形.Top, New Rectangle(売却マス矩形.Left, 売却マス矩形.Top, 売却マス矩形.Width, 売却マス矩形.Height), GraphicsUnit.Pixel)
            If ID > 0 Then
                Dim f As New Font("MS UI Gothic", 14)
                Dim affixRows As ArrayList = GameData.Player.BuildAffixRows(ID)
                If affixRows.Count > 0 Then
                    Dim cnt As Integer = 0
                    For Each item As Row In affixRows
                        cg.DrawImage(GameData.Images.GetImage("錬金" & item.Cell(1)),
                                     320 + 売却マス矩形.Left, 0 + 売却マス矩形.Top + cnt * 40, New Rectangle(0, 0, 27, 40), GraphicsUnit.Pixel)
                        Calc.DrawText(cg, GameData.Player.TranslateAffix(item.Cell(1)), f, New RectangleF(320 + 売却マス矩形.Left + 30, 0 + 売却マス矩形.Top + 40 * cnt, 売却マス矩形.Width - 30, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        cnt += 1
                    Next
                End If
                f.Dispose()
            End If
        End Using
        Disp.Refresh()
    End Sub



    Public Sub New(ByRef owner As Form)
        MyBase.New()

        Disp = New PictureBox
        Dim canvas As New Bitmap(owner.Width, owner.Height)
        Using cg As Graphics = Graphics.FromImage(canvas)
            cg.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, canvas.Width, canvas.Height), GraphicsUnit.Pixel)
            ' The buyer picture fills an 800x600 area starting at x 320, which the other drawing
            ' offsets on this screen assume.
            cg.DrawImage(GameData.Images.GetImage("買い取り屋"), 320, 0, New Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = canvas
            ' The picture stays disabled until Show, so its child controls take no input before
            ' the list has been filled.
            .Enabled = False
            .Visible = True
        End With
        owner.Controls.Add(Disp)

        'ポート
        cPort = New ActionButton(New Point(965, 602), New Size(150, 25))
        With cPort
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "港に戻る"
        End With
        Disp.Controls.Add(cPort)

        '売却
        cSell = New ActionButton(New Point(965, 562), New Size(150, 25))
        With cSell
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "売却"
            ' Sell stays inactive until at least one row is checked, as set by the selection
            ' handler.
            .Active = False
        End With
        Disp.Controls.Add(cSell)

        'アイテムリスト(複数チェック)
        cList = New ItemListBox(New Point(345, 25), Disp.Image, True)
        With cList
            .VisibleRows = 12
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
        End With
        Disp.Controls.Add(cList)

        ' Both areas are in background coordinates and are drawn 320 px to the right: the affix
        ' rows under the list, and the sale total above the status strip at y 530.
        売却マス矩形 = New Rectangle(25, 300, 400, 190)
        選択表示矩形 = New Rectangle(20, 500, 600, 25)
    End Sub

    ''' <summary>
    ''' The list and status line are redrawn before the voyage report, and the screen is enabled
    ''' only after it has been brought to the front.
    ''' </summary>
    Public Sub Show()
        売却物更新()
        GameData.DrawVoyageReport(Disp)
        Disp.BringToFront()
        Disp.Enabled = True
    End Sub

    Private Sub 売却ポートクリック() Handles cPort.Clicked
        cSell.Active = False
        ' The window is disabled before Closed is raised, so the handler finds it inactive.
        Disp.Enabled = False
        RaiseEvent Closed()
    End Sub


    Private Sub アイテムクリック(ByVal index As Integer, ByVal column As Integer) Handles cList.ItemPointed
        Dim ID As Integer
        ' Reads the row's "ID" column, which is the key used for both affix lookup and TakeEntry.
        ID = CInt(cList.GetValue(index, "ID"))
        売却対象描画(ID)

    End Sub

    ''' <summary>
    ''' Recomputes the preview from scratch on every check change. For example, if rows priced 100
    ''' and 250 are checked, the strip shows "2個売却 合計売却金額350エニス" and Sell becomes active, while no
    ''' checks give 0 and 0 and disable it.
    ''' </summary>
    Private Sub アイテム毎確認値段の更新(ByVal index As Integer, ByVal column As Integer) Handles cList.SelectionChanged

        Dim amount As Integer = 0 '売却収入
        Dim itemcount As Integer = 0 '売却数
        Dim hasselect As Boolean = False
        For i As Integer = 0 To cList.LastIndex
            If cList.IsChecked(i) Then ' 売却する場合
                If hasselect = False Then
                    hasselect = True
                End If
                amount += CInt(cList.GetValue(i, "値段"))
                itemcount += 1
            End If
        Next
        cSell.Active = hasselect

        Using g As Graphics = Graphics.FromImage(Disp.Image)

            Dim f As New Font("MS UI Gothic", 14)
            ' The source rectangle is the strip itself, so background (20,500) is copied to screen
            ' (340,500).
            g.DrawImage(GameData.Images.GetImage("買い取り屋"), 320 + 選択表示矩形.Left, 0 + 選択表示矩形.Top, 選択表示矩形, GraphicsUnit.Pixel)
            Calc.DrawText(g, itemcount & "個売却 合計売却金額" & amount & "エニス", f, New RectangleF(320 + 選択表示矩形.Left, 0 + 選択表示矩形.Top, 選択表示矩形.Width, 選択表示矩形.Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            f.Dispose()
        End Using
        Disp.Refresh()

    End Sub

    ''' <summary>
    ''' Sells every checked row by its ID first, and only then rebuilds the list, so the sold items
    ''' drop out of it. amount starts at 0 as the Integer default.
    ''' </summary>
    Private Sub 売却確定クリック() Handles cSell.Clicked
        Dim amount As Integer
        For i As Integer = 0 To cList.LastIndex
            If cList.IsChecked(i) = True Then ' 売却する場合
                ' The sale total comes from what TakeEntry returns for each item, not from the "値段"
                ' column summed in the preview.
                amount += GameData.Player.TakeEntry(CInt(cList.GetValue(i, "ID")))
            End If
        Next
        GameData.Text.AddMoney(amount)
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            ' Only clears the total strip, because after the rebuild no rows are checked and no
            ' total applies.
            g.DrawImage(GameData.Images.GetImage("買い取り屋"), 320 + 選択表示矩形.Left, 0 + 選択表示矩形.Top, 選択表示矩形, GraphicsUnit.Pixel)
        End Using
        Disp.Refresh()

        cSell.Active = False
        ' Resets the button because the rebuilt list has no checks, so no SelectionChanged event
        ' re-enables it.
        cSell.ResetState()
        売却物更新()
        GameData.DrawVoyageReport(Disp)
    End Sub

End Class
