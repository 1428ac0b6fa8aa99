' Builds a full-window PictureBox canvas whose background is painted once, then lets two item
' lists, two buttons and a modal result dialog draw over it. ListUpdate refills the equipment and
' stone lists from GameData.Player and repaints the message strip. DrawAffixes repaints the affix
' panel. Both first copy the matching patch of the alchemy image back over the canvas. Checking a
' row in each list stores selectedItemId and selectedStoneId, and the command button turns active
' only when both are set. Pressing it enhances the item, waits in a message-pumping loop until the
' dialog's Closed event clears waitingForDialog, then resets both selections and redraws
' everything.
Imports System.Drawing
''' <summary>
''' Screen for attaching an alchemy stone to an equipment item. Closed, DialogOpening and DialogClosed
''' let the owner switch screens around it.
''' </summary>
Public Class AlchemyScreen

    ''' <summary>
    ''' Owns the canvas bitmap that every drawing call in this class targets; its Enabled flag
    ''' decides whether the screen reacts, and it is switched off when leaving and while the result
    ''' dialog is up.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    Private WithEvents cPort As ActionButton  '港へ戻る
    Private WithEvents cList As ItemListBox '錬金可能リスト
    Private WithEvents cSubList As ItemListBox  '錬金用リスト（錬金石）
    Private WithEvents cCMD As ActionButton  '錬金する
    ''' <summary>
    ''' Panel area in alchemy-image coordinates; drawing adds 320 to X because that image sits at x
    ''' 320 on the canvas, so the panel's left edge lands at canvas x 910.
    ''' </summary>
    Private affixRect As Rectangle
    ''' <summary>
    ''' Both IDs are 0 when nothing is selected, and the command button is activated only when both
    ''' are above 0.
    ''' </summary>
    Private selectedStoneId As Integer  '選択された錬金に使う錬金石
    Private selectedItemId As Integer '要素を指定
    Private WithEvents cMSG As Overlays.ConfirmDialog
    ''' <summary>
    ''' Set True just before the result dialog appears and cleared only by that dialog's Closed
    ''' handler; コマンド_Clicked waits on it.
    ''' </summary>
    Private waitingForDialog As Boolean
    Public Event Closed As CancelHandler
    Public Event DialogOpening As BeginHandler
    Public Event DialogClosed As CompleteHandler

    ''' <summary>
    ''' An empty list is hidden rather than refilled, and its explanation is written into the strip
    ''' below the lists; the strip is repainted from the background first, so a message from an
    ''' earlier call disappears once that list has entries again.
    ''' </summary>
    Private Sub ListUpdate()
        Dim usableItems As ArrayList = GameData.Player.BuildEnhanceableRows
        Dim stones As ArrayList = GameData.Player.BuildMaterialRows


        If usableItems.Count > 0 Then  'アイテム一覧を更新
            With cList
                .SetItems(GameData.Table.GetColumns("錬金可能アイテム"), usableItems)
            End With

            If cList.Visible = False Then
                cList.Visible = True
            End If

        ElseIf usableItems.Count = 0 Then
            cList.Visible = False
        End If

        If stones.Count > 0 Then
            cSubList.SetItems(GameData.Table.GetColumns("錬金用アイテム"), stones)

            If cSubList.Visible = False Then
                cSubList.Visible = True
            End If

        Else
            cSubList.Visible = False
        End If

        Dim fnt As New Font("MS UI Gothic", 14.0!)

        Dim messageRect As New Rectangle(300, 360, 500, 100)

        Using g2 As Graphics = Graphics.FromImage(Disp.Image)

            ' Copies source rectangle (300,360,500,100) of the alchemy image to canvas (620,360),
            ' the same place that region occupies since New, which wipes any earlier message text.
            g2.DrawImage(GameData.Images.GetImage("錬金"), 320 + messageRect.Left, 0 + messageRect.Top, messageRect, GraphicsUnit.Pixel)

            ' Each message has its own 40-pixel band, the equipment note at y 360 and the stone
            ' note at y 400, so both can show at once.
            If usableItems.Count = 0 Then

                Call Calc.drawText(g2, "錬金できる装備アイテムがありません" + vbCrLf + "装備しているアイテム、スロットがないアイテムは錬金できません", fnt, New RectangleF(320 + messageRect.Left, 0 + messageRect.Top, messageRect.Width, 40), Color.White, StringAlignment.Near, StringAlignment.Near, False)
            End If

            If stones.Count = 0 Then
                Call Calc.drawText(g2, "錬金に使う錬金石がありません" + vbCrLf + "錬金石は洞窟を探検すると見つかることがあります", fnt, New RectangleF(320 + messageRect.Left, 0 + messageRect.Top + 40, messageRect.Width, 40), Color.White, StringAlignment.Near, StringAlignment.Near, False)

            End If

        End Using
        fnt.Dispose()

        Disp.Refresh()

    End Sub
    ''' <summary>
    ''' Passing 0 only restores the blank panel, which is how the handlers below erase it; a
    ''' positive ID also lists the affix rows GameData.Player builds for it.
    ''' </summary>
    Private Sub DrawAffixes(ByVal 錬金ID As Integer)

        Dim affixRows As ArrayList
        Dim fnt As Font

        Using g As Graphics = Graphics.FromImage(Disp.Image)
            ' The source rectangle equals affixRect, so the untouched background under the panel
            ' is restored before any new rows are drawn.
            g.DrawImage(GameData.Images.GetImage("錬金"), 320 + affixRect.Left, 0 + affixRect.Top, New Rectangle(affixRect.Left, affixRect.Top, affixRect.Width, affixRect.Height), GraphicsUnit.Pixel)

            If 錬金ID > 0 Then

                fnt = New Font("MS UI Gothic", 14.0!)

                affixRows = GameData.Player.BuildAffixRows(錬金ID)

                If affixRows.Count > 0 Then

                    Dim i As Integer = 0
                    Dim affixRow As Row
                    For Each affixRow In affixRows
                        ' Each row is 40 pixels tall, with a 27-pixel icon and the text 30 pixels
                        ' in, so the third row (i = 2) starts at affixRect.Top + 80.
                        g.DrawImage(GameData.Images.GetImage("錬金" + affixRow.Cell(1)), 320 + affixRect.Left, 0 + affixRect.Top + (i * 40), New Rectangle(0, 0, 27, 40), GraphicsUnit.Pixel)

                        ' The label is the translation of the same cell that picked the icon,
                        ' vertically centred in its 40-pixel row.
                        Call Calc.drawText(g, GameData.Player.TranslateAffix(affixRow.Cell(1)), fnt, New RectangleF(320 + affixRect.Left + 30, 0 + affixRect.Top + 40 * i, affixRect.Width - 30, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)


                        i = i + 1
                    Next

                End If

                ' The font is created only in this branch, so it is disposed here rather than
                ' after the Using block.
                fnt.Dispose()
            End If

        End Using
        Disp.Refresh()


    End Sub
    ''' <summary>
    ''' New leaves Disp disabled, so the screen ignores input until this rebuilds the lists and
    ''' voyage report and enables it.
    ''' </summary>
    Public Sub Show()
        '#############################################################################
        '錬金（クラフト）
        '#############################################################################
        ListUpdate()
        Call GameData.DrawVoyageReport(Disp)

        With Disp
            .BringToFront()
            .Enabled = True


        End With


    End Sub

    ''' <summary>
    ''' 錬金画面を作ります。背景の上に各コントロールが自分を描きます。
    ''' </summary>
    Public Sub New(ByRef owner As Form)

        Disp = New PictureBox

        ' The canvas matches the owner's size, and the alchemy art comes from the image's top-left
        ' 800x600 placed at x 320; every later repaint copies patches of that image with the same
        ' 320 offset.
        Dim canvas As New Bitmap(owner.Width, owner.Height)

        Using g As Graphics = Graphics.FromImage(canvas)
            g.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, canvas.Width, canvas.Height), GraphicsUnit.Pixel)
            ' 錬金の画像は x 320 から 800x600 で置く
            g.DrawImage(GameData.Images.GetImage("錬金"), 320, 0, New Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using

        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = canvas
            .Enabled = False
            .Visible = True
        End With

        owner.Controls.Add(Disp)

        ' 錬金の付与一覧（40px 一行）を描く領域。錬金画像の座標で、リストの右側
        affixRect = New Rectangle(590, 25, 200, 320)

        '港に戻る
        cPort = New ActionButton(New Point(965, 602), New Size(150, 25))
        With cPort
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "港に戻る"
        End With
        Disp.Controls.Add(cPort)

        '錬金可能リスト
        cList = New ItemListBox(New Point(345, 25), Disp.Image, False)
        With cList
            .FlickEnabled = False
            .VisibleRows = 11
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
            ' Stays hidden until ListUpdate finds at least one entry.
            .Visible = False
        End With
        Disp.Controls.Add(cList)

        '錬金用リスト（錬金石）
        cSubList = New ItemListBox(New Point(345, 360), Disp.Image, False)
        With cSubList
            .FlickEnabled = False
            .VisibleRows = 6
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
            .Visible = False
        End With
        Disp.Controls.Add(cSubList)

        '錬金する
        cCMD = New ActionButton(New Point(965, 562), New Size(150, 25))
        With cCMD
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "錬金する"
            ' Inactive until both an item and a stone are selected.
            .Active = False
        End With
        Disp.Controls.Add(cCMD)

        Disp.Refresh()

    End Sub

    ''' <summary>
    ''' Clears the item selection and the affix panel so the screen reopens blank, then hands
    ''' control back through Closed.
    ''' </summary>
    Private Sub フレーム_Clicked() Handles cPort.Clicked
        selectedItemId = 0

        Call DrawAffixes(0)


        Disp.Enabled = False

        RaiseEvent Closed()

    End Sub




    '************************************************************************
    '錬金（クラフト）
    '************************************************************************
    Private Sub リスト_ProcClicked_Rist() Handles cList.PointerLeft
        ' When the pointer leaves the list, the hover preview is replaced by the affixes of the
        ' checked item, or cleared when selectedItemId is 0.
        Call DrawAffixes(selectedItemId)

    End Sub

    Private Sub リスト_ProcDragOver(ByVal index As Integer, ByVal column As Integer) Handles cList.ItemPointed

        ' This is a hover preview only, and selectedItemId is left unchanged.
        Dim entryId As Integer = CInt(cList.GetValue(index, "ID"))

        Call DrawAffixes(entryId)

    End Sub

    ''' <summary>
    ''' Unchecking clears the item and deactivates the command; checking stores the row's ID but
    ''' activates the command only if a stone is already chosen, so the two lists can be picked in
    ''' either order.
    ''' </summary>
    Private Sub リスト_ProcClicked(ByVal index As Integer, ByVal column As Integer) Handles cList.SelectionChanged

        If cList.IsChecked(index) Then
            selectedItemId = CInt(cList.GetValue(index, "ID"))

            If selectedStoneId > 0 Then

                cCMD.Active = True
            End If


        Else
            '選択を解除した場合は戻す
            selectedItemId = 0

            cCMD.Active = False

        End If
    End Sub
    ''' <summary>
    ''' Mirror of the item-list handler for the stone list; either handler can enable the command
    ''' once both IDs are set.
    ''' </summary>
    Private Sub リスト_ProcClicked_Subrist(ByVal index As Integer, ByVal column As Integer) Handles cSubList.SelectionChanged

        If cSubList.IsChecked(index) Then

            selectedStoneId = CInt(cSubList.GetValue(index, "ID"))

            If selectedItemId > 0 Then
                cCMD.Active = True
            End If

        Else
            selectedStoneId = 0

            cCMD.Active = False

        End If
    End Sub


    Private Sub コマンド_Clicked() Handles cCMD.Clicked
        ' The enhancement happens before any screen change, and the returned name supplies both
        ' the icon image key and the translated text shown in the dialog.
        Dim affixName As String = GameData.Player.TryEnhanceItem(selectedItemId, selectedStoneId)
        ' Keeps the canvas lists and buttons from reacting while the dialog is up.
        Disp.Enabled = False

        RaiseEvent DialogOpening()


        '############################################


        '錬金する
        Dim dialogSize As New Size(480, 360)
        ' Centres the 480x360 dialog inside the 800x600 alchemy area: X = 320 + (800 - 480) \ 2 =
        ' 480, Y = (600 - 360) \ 2 = 120.
        Dim dialogPos As Point = New Point(320 + (800 - dialogSize.Width) \ 2, 0 + (600 - dialogSize.Height) \ 2)

        ' The dialog image is a snapshot of the current canvas, shaded with black and framed in
        ' gold only within the dialog rectangle.
        Dim dialogImage As Bitmap = Overlays.CaptureImage(Disp)
        Calc.FillShade(dialogImage, dialogPos, dialogSize, Color.Black, 50)
        Calc.DrawFrame(dialogImage, dialogPos, dialogSize, Color.Gold, 1)


        Using g As Graphics = Graphics.FromImage(dialogImage)

            Dim fnt As New Font("MS UI Gothic", 14.0!)
            ' With dialogPos at (480,120) the icon goes to (530,140) and the text starts at
            ' (560,140), the same 27x40 icon and 30-pixel text indent as the affix panel.
            g.DrawImage(GameData.Images.GetImage("錬金" + affixName), dialogPos.X + 50, dialogPos.Y + 20, New Rectangle(0, 0, 27, 40), GraphicsUnit.Pixel)
            Call Calc.drawText(g, GameData.Player.TranslateAffix(affixName) + "が付与されました", fnt, New RectangleF(dialogPos.X + 80, dialogPos.Y + 20, 300, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            fnt.Dispose()

        End Using

        ' Set before the dialog exists, so its Closed handler can only ever clear it afterwards.
        waitingForDialog = True

        cMSG = New Overlays.ConfirmDialog(GameData.MainForm, dialogPos, dialogSize, dialogImage, "はい", "いいえ")

        cMSG.ShowMessage("", False, False, 10)
        Application.DoEvents()
        ' Blocks this handler but keeps the window responsive: DoEvents runs the dialog's input
        ' every 100 ms until メッセージ_Closed sets the flag to False.
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While waitingForDialog
        Application.DoEvents()
        dialogImage.Dispose()

        Disp.BringToFront()


        cMSG.CloseDialog()
        ' Assigning Nothing to a WithEvents field also detaches the Closed handler from the old
        ' dialog; the next press creates a new one.
        cMSG = Nothing

        RaiseEvent DialogClosed()
        Disp.Enabled = True

        ' Button and both IDs are reset together so the command cannot fire again with the
        ' previous selection.
        cCMD.Active = False
        cCMD.ResetState()

        selectedItemId = 0
        selectedStoneId = 0

        DrawAffixes(0)
        ' Rebuilt from GameData.Player, so the lists reflect the state after TryEnhanceItem.
        ListUpdate()
        GameData.DrawVoyageReport(Disp)

    End Sub

    Private Sub メッセージ_Closed() Handles cMSG.Closed
        ' The only place that sets waitingForDialog to False, which ends the wait loop in
        ' コマンド_Clicked.
        waitingForDialog = False
    End Sub

    ''' <summary>
    ''' Parameterless, so the owner learns only that the screen closed or that a dialog started or
    ''' ended.
    ''' </summary>
    Public Delegate Sub CancelHandler()
    Public Delegate Sub BeginHandler()
    Public Delegate Sub CompleteHandler()

End Class
