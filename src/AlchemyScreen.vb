Imports System.Drawing
''' <summary>
''' Screen for attaching an alchemy stone to an equipment item. Cancelled, Beginning and Completed
''' let the owner switch screens around it.
''' </summary>
Public Class AlchemyScreen

    Private WithEvents Disp As PictureBox
    Private WithEvents cPort As ActionButton  '港へ戻る
    Private WithEvents cList As ItemListBox '錬金可能リスト
    Private WithEvents cSubList As ItemListBox  '錬金用リスト（錬金石）
    Private WithEvents cCMD As ActionButton  '錬金する
    Private pClip As Rectangle
    Private pSubID As Integer  '選択された錬金に使う錬金石
    Private pSelectID As Integer '要素を指定
    Private WithEvents cMSG As Overlays.ConfirmDialog
    Private pFlag As Boolean
    Public Event Cancelled As CancelHandler
    Public Event Beginning As BeginHandler
    Public Event Completed As CompleteHandler

    ''' <summary>
    ''' Rebuilds both lists. A list with no entries is hidden and a message is drawn in its place.
    ''' </summary>
    Private Sub ListUpdate()
        Dim alist1 As ArrayList = GameData.Player.BuildEnhanceableRows
        Dim alist2 As ArrayList = GameData.Player.BuildMaterialRows


        If alist1.Count > 0 Then  'アイテム一覧を更新
            With cList
                .SetItems(GameData.Table.GetColumns("錬金可能アイテム"), alist1)
            End With

            If cList.Visible = False Then
                cList.Visible = True
            End If

        ElseIf alist1.Count = 0 Then
            cList.Visible = False
        End If

        If alist2.Count > 0 Then
            cSubList.SetItems(GameData.Table.GetColumns("錬金用アイテム"), alist2)

            If cSubList.Visible = False Then
                cSubList.Visible = True
            End If

        Else
            cSubList.Visible = False
        End If

        Dim fnt As New Font("MS UI Gothic", 14.0!)

        Dim _rect As New Rectangle(300, 360, 500, 100)

        Using g2 As Graphics = Graphics.FromImage(Disp.Image)

            ' Restores the message area before drawing. The background is offset 320 pixels, so
            ' source (300, 360) lands at (620, 360).
            g2.DrawImage(GameData.Images.GetImage("錬金"), 320 + _rect.Left, 0 + _rect.Top, _rect, GraphicsUnit.Pixel)

            If alist1.Count = 0 Then

                Call Calc.drawText(g2, "錬金できる装備アイテムがありません" + vbCrLf + "装備しているアイテム、スロットがないアイテムは錬金できません", fnt, New RectangleF(320 + _rect.Left, 0 + _rect.Top, _rect.Width, 40), Color.White, StringAlignment.Near, StringAlignment.Near, False)
            End If

            If alist2.Count = 0 Then
                ' Drawn 40 pixels below the first message so both can show together.
                Call Calc.drawText(g2, "錬金に使う錬金石がありません" + vbCrLf + "錬金石は洞窟を探検すると見つかることがあります", fnt, New RectangleF(320 + _rect.Left, 0 + _rect.Top + 40, _rect.Width, 40), Color.White, StringAlignment.Near, StringAlignment.Near, False)

            End If

        End Using
        fnt.Dispose()

        Disp.Refresh()

    End Sub
    ''' <summary>
    ''' An idCounter of zero only restores the background, which clears the preview.
    ''' </summary>
    Private Sub Drawing(ByVal 錬金ID As Integer)

        Dim alist As ArrayList
        Dim fnt As Font

        Using g As Graphics = Graphics.FromImage(Disp.Image)
            g.DrawImage(GameData.Images.GetImage("錬金"), 320 + pClip.Left, 0 + pClip.Top, New Rectangle(pClip.Left, pClip.Top, pClip.Width, pClip.Height), GraphicsUnit.Pixel)

            If 錬金ID > 0 Then

                fnt = New Font("MS UI Gothic", 14.0!)

                alist = GameData.Player.BuildAffixRows(錬金ID)

                If alist.Count > 0 Then

                    Dim i As Integer = 0
                    Dim pData As Row
                    For Each pData In alist
                        ' Each row is 40 pixels tall, with a 27-pixel icon and the text 30 pixels
                        ' in, so the third row (i = 2) starts at pClip.Top + 80.
                        g.DrawImage(GameData.Images.GetImage("錬金" + pData.Cell(1)), 320 + pClip.Left, 0 + pClip.Top + (i * 40), New Rectangle(0, 0, 27, 40), GraphicsUnit.Pixel)

                        Call Calc.drawText(g, GameData.Player.TranslateAffix(pData.Cell(1)), fnt, New RectangleF(320 + pClip.Left + 30, 0 + pClip.Top + 40 * i, pClip.Width - 30, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)


                        i = i + 1
                    Next

                End If

                ' Disposed here because the font is created only when an idCounter is given.
                fnt.Dispose()
            End If

        End Using
        Disp.Refresh()


    End Sub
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
    Public Sub New(ByRef pForm As Form)

        Disp = New PictureBox

        Dim xBitmap As New Bitmap(pForm.Width, pForm.Height)

        Using g As Graphics = Graphics.FromImage(xBitmap)
            g.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, xBitmap.Width, xBitmap.Height), GraphicsUnit.Pixel)
            ' 錬金の画像は x 320 から 800x600 で置く
            g.DrawImage(GameData.Images.GetImage("錬金"), 320, 0, New Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using

        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(pForm.Width, pForm.Height)
            .Image = xBitmap
            .Enabled = False
            .Visible = True
        End With

        pForm.Controls.Add(Disp)

        ' 錬金の付与一覧（40px 一行）を描く領域。錬金画像の座標で、リストの右側
        pClip = New Rectangle(590, 25, 200, 320)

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
            .Active = False
        End With
        Disp.Controls.Add(cCMD)

        Disp.Refresh()

    End Sub

    ''' <summary>
    ''' The selection is cleared and the preview wiped before control goes back to the owner.
    ''' </summary>
    Private Sub フレーム_Clicked() Handles cPort.Clicked
        pSelectID = 0

        Call Drawing(0)


        Disp.Enabled = False

        RaiseEvent Cancelled()

    End Sub




    '************************************************************************
    '錬金（クラフト）
    '************************************************************************
    Private Sub リスト_ProcClicked_Rist() Handles cList.PointerLeft
        ' Returns the preview to the chosen item after a drag-over showed another row.
        Call Drawing(pSelectID)

    End Sub

    Private Sub リスト_ProcDragOver(ByVal intID As Integer, ByVal intY As Integer) Handles cList.ItemPointed

        ' This is a hover preview only, and pSelectID is left unchanged.
        Dim xid As Integer = CInt(cList.GetValue(intID, "ID"))

        Call Drawing(xid)

    End Sub

    Private Sub リスト_ProcClicked(ByVal intID As Integer, ByVal intY As Integer) Handles cList.SelectionChanged

        If cList.IsChecked(intID) Then
            pSelectID = CInt(cList.GetValue(intID, "ID"))

            ' The command is enabled only when both an item and a stone are chosen.
            If pSubID > 0 Then

                cCMD.Active = True
            End If


        Else
            '選択を解除した場合は戻す
            pSelectID = 0

            cCMD.Active = False

        End If
    End Sub
    Private Sub リスト_ProcClicked_Subrist(ByVal intID As Integer, ByVal intY As Integer) Handles cSubList.SelectionChanged

        If cSubList.IsChecked(intID) Then

            pSubID = CInt(cSubList.GetValue(intID, "ID"))

            If pSelectID > 0 Then
                cCMD.Active = True
            End If

        Else
            pSubID = 0

            cCMD.Active = False

        End If
    End Sub


    Private Sub コマンド_Clicked() Handles cCMD.Clicked
        ' The returned string keys both the result icon and the name shown beside it.
        Dim xStr As String = GameData.Player.TryEnhanceItem(pSelectID, pSubID)
        Disp.Enabled = False

        RaiseEvent Beginning()


        '############################################


        '錬金する
        Dim xSize As New Size(480, 360)
        ' Centred in an 800 by 600 area that starts 320 pixels in: (320 + 160, 120) = (480, 120).
        Dim xPos As Point = New Point(320 + (800 - xSize.Width) \ 2, 0 + (600 - xSize.Height) \ 2)

        Dim xBmp As Bitmap = Overlays.CaptureImage(Disp)
        Calc.FillShade(xBmp, xPos, xSize, Color.Black, 50)
        Calc.DrawFrame(xBmp, xPos, xSize, Color.Gold, 1)


        Using g As Graphics = Graphics.FromImage(xBmp)

            Dim fnt As New Font("MS UI Gothic", 14.0!)
            g.DrawImage(GameData.Images.GetImage("錬金" + xStr), xPos.X + 50, xPos.Y + 20, New Rectangle(0, 0, 27, 40), GraphicsUnit.Pixel)
            Call Calc.drawText(g, GameData.Player.TranslateAffix(xStr) + "が付与されました", fnt, New RectangleF(xPos.X + 80, xPos.Y + 20, 300, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            fnt.Dispose()

        End Using

        ' Set before the dialog is created so that any later Closed event ends the wait below.
        pFlag = True

        cMSG = New Overlays.ConfirmDialog(GameData.MainForm, xPos, xSize, xBmp, "はい", "いいえ")

        cMSG.ShowMessage("", False, False, 10)
        Application.DoEvents()
        ' Blocks this handler until the dialog closes, pumping messages every 100 ms so the dialog
        ' still gets input. Disp was disabled above, so this screen takes none meanwhile.
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While pFlag
        Application.DoEvents()
        ' Disposed only after the wait, since the dialog was given this bitmap.
        xBmp.Dispose()

        Disp.BringToFront()


        cMSG.CloseDialog()
        cMSG = Nothing

        RaiseEvent Completed()
        Disp.Enabled = True

        cCMD.Active = False
        cCMD.ResetState()

        ' Both choices are cleared so the next run needs a fresh item and stone. The lists are
        ' then rebuilt from the player's current items.
        pSelectID = 0
        pSubID = 0

        Drawing(0)
        ListUpdate()
        GameData.DrawVoyageReport(Disp)

    End Sub

    Private Sub メッセージ_Closed() Handles cMSG.Closed
        pFlag = False
    End Sub

    Public Delegate Sub CancelHandler()
    Public Delegate Sub BeginHandler()
    Public Delegate Sub CompleteHandler()

End Class
