''' <summary>
''' 画面の上に重ねる確認ダイアログと、画面の画像の写し。
''' </summary>
Public Module Overlays

    ''' <summary>PictureBox の画像 (子のコントロールは含まない) の新しい写し。呼び出し側が描いて破棄する。</summary>
    Public Function CaptureImage(ByVal pb As PictureBox) As Bitmap
        ' Provides a picture-copy helper, a mouse-release helper and a dialog laid over an owner
        ' control. A caller can copy the owner's picture with CaptureImage, pass it as the dialog
        ' background and call one ShowMessage overload. It then waits for Closed, reads IsAccepted
        ' and SelectValue, and calls CloseDialog. The dialog draws its text straight into its own
        ' copy of the background and places its buttons and optional list on that image inside the
        ' rectangle box.
        If pb.Image Is Nothing Then Return New Bitmap(Math.Max(1, pb.Width), Math.Max(1, pb.Height))
        ' This copies the current image. The 1-pixel minimum above keeps an empty or zero-sized
        ' PictureBox from making the Bitmap constructor throw.
        Return New Bitmap(pb.Image)
    End Function

    ''' <summary>
    ''' c とその子のどれかが持つマウスのキャプチャを外す。クリックの中で待ち (ダイアログや文章) に
    ''' 入るときに呼ぶ: Windows は画面を無効にすると外すが、Mono は外さず、次のクリックがクリックされた
    ''' コントロールに戻ってしまう。
    ''' </summary>
    Public Sub ReleaseMouse(ByVal c As Control)
        c.Capture = False
        ' Recurses through every descendant, because the control holding the capture may be nested
        ' several levels down.
        For Each child As Control In c.Controls
            ReleaseMouse(child)
        Next
    End Sub

    ''' <summary>
    ''' はい/いいえ の確認、または表からの選択のダイアログ。owner の上に背景ごと重ねて表示し、
    ''' ボタンが押されたら結果を覚えて隠れ、Closed を一度だけ起こす。呼び出し側はそれを待って
    ''' IsAccepted と SelectValue を読み、CloseDialog で片付ける。
    ''' </summary>
    Public Class ConfirmDialog
        ''' <summary>ボタンが押されてダイアログが閉じた。</summary>
        Public Event Closed()

        Private owner As Control
        Private box As Rectangle
        Private okText As String
        Private cancelText As String
        Private view As PictureBox
        Private WithEvents okButton As ActionButton
        Private WithEvents cancelButton As ActionButton
        Private WithEvents list As ItemListBox
        Private keyColumn As String = "ID"
        Private accepted As Boolean = False
        Private selected As String = ""
        Private finished As Boolean = False

        Public Sub New(ByVal owner As Control, ByVal location As Point, ByVal size As Size, ByVal background As Bitmap, ByVal okText As String, ByVal cancelText As String)
            Me.owner = owner
            Me.box = New Rectangle(location, size)
            Me.okText = okText
            Me.cancelText = cancelText
            view = New PictureBox
            With view
                .Location = New Point(0, 0)
                If background IsNot Nothing Then
                    ' 呼び出し側は背景をすぐ破棄するので写しを持つ
                    .Image = New Bitmap(background)
                    .Size = background.Size
                Else
                    ' With no background, a blank bitmap the size of the owner's client area is
                    ' used, and the 1-pixel minimum avoids an exception for a collapsed owner.
                    .Image = New Bitmap(Math.Max(1, owner.ClientSize.Width), Math.Max(1, owner.ClientSize.Height))
                    .Size = owner.ClientSize
                End If
                .Visible = False
            End With
        End Sub

        ''' <summary>文章の確認。askYesNo が True なら いいえ も出す。</summary>
        Public Sub ShowMessage(ByVal message As String, ByVal askYesNo As Boolean, ByVal flag2 As Boolean, ByVal n As Integer)
            ' The text starts 20 px inside box and stops 80 px above its bottom, leaving room for
            ' the button row.
            DrawMessage(message, New Rectangle(box.Left + 20, box.Top + 20, box.Width - 40, box.Height - 80))
            AddButtons(askYesNo)
            Present()
        End Sub

        ''' <summary>表 (tableName の列) の行 (Row) から選ぶ。n は見出しを含めた表示行数。</summary>
        Public Sub ShowMessage(ByVal message As String, ByVal rows As ArrayList, ByVal tableName As String, ByVal keyColumn As String, ByVal multiSelect As Boolean, ByVal allowCancel As Boolean, ByVal n As Integer)
            Me.keyColumn = keyColumn
            DrawMessage(message, New Rectangle(box.Left + 20, box.Top + 10, box.Width - 40, 30))
            list = New ItemListBox(New Point(box.Left + 20, box.Top + 45), view.Image, multiSelect)
            list.VisibleRows = n
            list.SetScrollImage(GameData.Images.GetImage("スクロール"))
            list.SetItems(GameData.Table.GetColumns(tableName), rows)
            view.Controls.Add(list)
            AddButtons(allowCancel)
            ' 選べる行が無いときは はい で閉じられるようにしておく (結果は「選ばれていない」)
            okButton.Active = (rows Is Nothing OrElse rows.Count = 0)
            Present()
        End Sub

        ''' <summary>はい が押されたか (選択のときは何か選ばれていることも)。</summary>
        Public Function IsAccepted() As Boolean
            ' With a list, pressing OK is not enough: an empty selection, including the no-rows
            ' case, counts as not accepted.
            If Not accepted Then Return False
            If list IsNot Nothing Then Return selected <> ""
            Return True
        End Function

        ''' <summary>選ばれた行のキー列の値 (複数なら ":" でつなぐ)。無ければ ""。</summary>
        Public Function SelectValue() As String
            Return selected
        End Function

        ''' <summary>ダイアログのコントロールを owner から外して破棄する。</summary>
        Public Sub CloseDialog()
            If view Is Nothing Then Return
            If owner IsNot Nothing Then owner.Controls.Remove(view)
            Dim img As Image = view.Image
            ' The image is detached first so the PictureBox and its bitmap are disposed
            ' separately. Clearing view makes a second call return at the top, and setting the
            ' WithEvents fields to Nothing unhooks their handlers.
            view.Image = Nothing
            view.Dispose()
            If img IsNot Nothing Then img.Dispose()
            view = Nothing
            okButton = Nothing
            cancelButton = Nothing
            list = Nothing
        End Sub

        Private Sub DrawMessage(ByVal message As String, ByVal area As Rectangle)
            If String.IsNullOrEmpty(message) Then Return
            Using g As Graphics = Graphics.FromImage(view.Image), fnt As New Font("MS UI Gothic", 14)
                Calc.DrawText(g, message, fnt, area, Color.White, StringAlignment.Near, StringAlignment.Near, False)
            End Using
        End Sub

        Private Sub AddButtons(ByVal withCancel As Boolean)
            ' The buttons sit 40 px above the box bottom, aligned to the right. For box
            ' (100,100,600,300), y = 360, OK is at x = 530 and cancel at x = 360, leaving 20 px
            ' between them.
            Dim y As Integer = box.Bottom - 40
            okButton = New ActionButton(New Point(box.Right - 170, y), New Size(150, 25))
            With okButton
                .FontSize = 14
                .SetBackground(view.Image)
                .Caption = okText
            End With
            view.Controls.Add(okButton)
            If withCancel Then
                cancelButton = New ActionButton(New Point(box.Right - 340, y), New Size(150, 25))
                With cancelButton
                    .FontSize = 14
                    .SetBackground(view.Image)
                    .Caption = cancelText
                End With
                view.Controls.Add(cancelButton)
            End If
        End Sub

        Private Sub Present()
            ' Capture is released across the owner's whole control tree before the view is added
            ' and brought to the front, so the dialog covers the owner and gets the next click.
            ReleaseMouse(owner)
            owner.Controls.Add(view)
            view.Visible = True
            view.BringToFront()
        End Sub

        Private Sub list_SelectionChanged(ByVal index As Integer, ByVal column As Integer) Handles list.SelectionChanged
            Dim keys As New List(Of String)
            ' Rebuilds the selection from every checked row, so unchecking also removes a key.
            ' With rows 3 and 8 checked, selected becomes "3:8", and OK is disabled again when
            ' nothing is checked.
            For i As Integer = 0 To list.LastIndex
                If list.IsChecked(i) Then keys.Add(list.GetValue(i, keyColumn))
            Next
            selected = String.Join(":", keys)
            okButton.Active = selected <> ""
        End Sub

        Private Sub okButton_Clicked() Handles okButton.Clicked
            Finish(True)
        End Sub

        Private Sub cancelButton_Clicked() Handles cancelButton.Clicked
            Finish(False)
        End Sub

        ''' <summary>結果を覚えて隠れ、Closed を一度だけ起こす。</summary>
        Private Sub Finish(ByVal yes As Boolean)
            ' The finished flag keeps a second click from raising Closed again. Cancel clears any
            ' selection so SelectValue returns "".
            If finished Then Return
            finished = True
            accepted = yes
            If Not yes Then selected = ""
            If view IsNot Nothing Then view.Visible = False
            RaiseEvent Closed()
        End Sub
    End Class
End Module
