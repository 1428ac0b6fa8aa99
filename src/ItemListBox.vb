''' <summary>
''' TableBuilder の表で行を並べるリスト。チェック列とスクロールバーを持つ。
''' 幅は列の幅の合計とスクロールバー、高さは見出しを含めた行数 (VisibleRows まで) で決まる。
''' </summary>
Public Class ItemListBox
    Inherits PictureBox

    ''' <summary>行を指した (詳細の表示用)。column はマウスの下の列。</summary>
    Public Event ItemPointed(ByVal index As Integer, ByVal column As Integer)
    ''' <summary>マウスが行から離れた。</summary>
    Public Event PointerLeft()
    ''' <summary>クリックで行のチェックが変わった (変わった後に起きる)。</summary>
    Public Event SelectionChanged(ByVal index As Integer, ByVal column As Integer)

    ''' <summary>
    ''' Height of the header line and of a one-line row. A two-line row is twice this, 40.
    ''' </summary>
    Private Const LineHeight As Integer = 20

    Private background As Image
    Private multiSelect As Boolean
    Private columns As New List(Of TableBuilder.Column)
    ''' <summary>
    ''' Each element is cast to Row when drawn or read, so every entry given to SetItems must be a
    ''' Row.
    ''' </summary>
    Private rows As New ArrayList
    ''' <summary>
    ''' One flag per row, kept parallel to rows. SetItems rebuilds it so both always have the same
    ''' count.
    ''' </summary>
    Private checks As New List(Of Boolean)
    Private scrollImage As Bitmap
    ''' <summary>
    ''' Index of the first row drawn under the header. ScrollTo keeps it between 0 and rows.Count -
    ''' PageRows, and it stays 0 when every row fits.
    ''' </summary>
    Private topRow As Integer = 0
    Private hoverRow As Integer = -1
    Private scrollDragging As Boolean = False
    ''' <summary>
    ''' Counted in LineHeight units and includes the header line, so 11 leaves 10 lines for rows.
    ''' </summary>
    Private mVisibleRows As Integer = 11
    Private mScrollWidth As Integer = 25

    ''' <summary>フリックでのスクロール (マウスでは使わない)。</summary>
    Public FlickEnabled As Boolean = True
    ''' <summary>一行を二行の高さで描く。</summary>
    Protected mTwoLine As Boolean = False

    Public Sub New(ByVal location As Point, ByVal background As Image, ByVal multiSelect As Boolean)
        Me.Location = location
        Me.background = background
        Me.multiSelect = multiSelect
        Me.BackColor = Color.Transparent
        Me.Size = New Size(100, LineHeight)
        Redraw()
    End Sub

    ''' <summary>見出しを含めて表示する行数。これより多い行はスクロールする。</summary>
    Public Property VisibleRows() As Integer
        Get
            Return mVisibleRows
        End Get
        Set(ByVal v As Integer)
            ' At least 2, so at least one line is left below the header.
            mVisibleRows = Math.Max(2, v)
            Redraw()
        End Set
    End Property

    Public Property ScrollWidth() As Integer
        Get
            Return mScrollWidth
        End Get
        Set(ByVal v As Integer)
            mScrollWidth = v
            Redraw()
        End Set
    End Property

    Public Sub SetScrollImage(ByVal img As Bitmap)
        scrollImage = img
        Redraw()
    End Sub

    ''' <summary>表の列と行 (Row) を入れる。スクロール、チェック、指した行は元に戻る。</summary>
    Public Sub SetItems(ByVal cols As List(Of TableBuilder.Column), ByVal rows As ArrayList)
        ' Nothing becomes an empty list, so the drawing and hit-test code never meets a null list.
        Me.columns = If(cols, New List(Of TableBuilder.Column))
        Me.rows = If(rows, New ArrayList)
        checks = New List(Of Boolean)
        For i As Integer = 0 To Me.rows.Count - 1
            checks.Add(False)
        Next
        topRow = 0
        hoverRow = -1
        Redraw()
    End Sub

    ''' <summary>index 行目 (0 から) の、名前が col の列のセル。</summary>
    Public Function GetValue(ByVal index As Integer, ByVal col As String) As String
        ' Returns "" for an out-of-range index or when no column matches. The first matching
        ' column wins. Key columns are never drawn but can still be read here, while a Check
        ' column is never matched.
        If index < 0 OrElse index >= rows.Count Then Return ""
        For i As Integer = 0 To columns.Count - 1
            If columns(i).Name = col AndAlso columns(i).Kind <> TableBuilder.ColumnKind.Check Then
                Return CType(rows(index), Row).Cell(i)
            End If
        Next
        Return ""
    End Function

    Public Function IsChecked(ByVal index As Integer) As Boolean
        If index < 0 OrElse index >= checks.Count Then Return False
        Return checks(index)
    End Function

    ''' <summary>チェックを付け外しする (イベントは起きない)。</summary>
    Public Sub SetChecked(ByVal index As Integer, ByVal value As Boolean)
        If index < 0 OrElse index >= checks.Count Then Return
        ' In single-select mode, checking a row clears the others first. Passing False only clears
        ' this row.
        If value AndAlso Not multiSelect Then ClearChecks()
        checks(index) = value
        Redraw()
    End Sub

    ''' <summary>最後の行の番号 (行数 - 1)。</summary>
    Public ReadOnly Property LastIndex() As Integer
        Get
            Return rows.Count - 1
        End Get
    End Property

    ''' <summary>チェックされた行 (無ければ -1)。</summary>
    Public ReadOnly Property SelectedRow() As Integer
        Get
            ' Returns the lowest checked index, so in multi-select mode later checked rows are not
            ' reported.
            Return checks.IndexOf(True)
        End Get
    End Property

    Private Sub ClearChecks()
        For i As Integer = 0 To checks.Count - 1
            checks(i) = False
        Next
    End Sub

    Private ReadOnly Property HasCheckColumn() As Boolean
        Get
            ' Clicks toggle checks only when the first column is a Check column.
            Return columns.Count > 0 AndAlso columns(0).Kind = TableBuilder.ColumnKind.Check
        End Get
    End Property

    Private ReadOnly Property RowHeight() As Integer
        Get
            Return If(mTwoLine, LineHeight * 2, LineHeight)
        End Get
    End Property

    ''' <summary>一度に見える行 (見出しを除く)。</summary>
    Private ReadOnly Property PageRows() As Integer
        Get
            ' Converts the body lines into rows. With VisibleRows 11, one-line rows give
            ' (10*20)\20 = 10 and two-line rows give (10*20)\40 = 5. The result is never less than
            ' 1.
            Return Math.Max(1, ((mVisibleRows - 1) * LineHeight) \ RowHeight)
        End Get
    End Property

    Private ReadOnly Property NeedsScroll() As Boolean
        Get
            Return rows.Count > PageRows
        End Get
    End Property

    Private ReadOnly Property TableWidth() As Integer
        Get
            Dim w As Integer = 0
            For Each c As TableBuilder.Column In columns
                ' Key columns take no width. An empty table is still 20 pixels wide.
                If c.Kind <> TableBuilder.ColumnKind.Key Then w += c.Width
            Next
            Return Math.Max(w, 20)
        End Get
    End Property

    ''' <summary>コントロールの中の点にある行 (無ければ -1)。</summary>
    Protected Function RowAt(ByVal p As Point) As Integer
        ' The header line, the scrollbar and anything right of the table map to no row.
        If p.X < 0 OrElse p.X >= TableWidth OrElse p.Y < LineHeight Then Return -1
        ' With topRow 3 and one-line rows, y=65 gives 3 + 45\20 = 5.
        Dim i As Integer = topRow + (p.Y - LineHeight) \ RowHeight
        ' Also rejects positions past the last row or below the visible page.
        If i < 0 OrElse i >= rows.Count OrElse i >= topRow + PageRows Then Return -1
        Return i
    End Function

    ''' <summary>コントロールの中の x にある列の番号 (無ければ -1)。</summary>
    Private Function ColumnAt(ByVal x As Integer) As Integer
        Dim left As Integer = 0
        For i As Integer = 0 To columns.Count - 1
            ' Key columns are skipped in the x layout, but the returned index still counts them,
            ' so it matches the k used with Row.Cell.
            If columns(i).Kind = TableBuilder.ColumnKind.Key Then Continue For
            If x >= left AndAlso x < left + columns(i).Width Then Return i
            left += columns(i).Width
        Next
        Return -1
    End Function

    Protected Sub Redraw()
        ' The control resizes itself to its content. With 25 rows and VisibleRows 11 in one-line
        ' mode, 10 rows are shown, the height is 20 + 200 = 220 and the width is TableWidth plus
        ' the scrollbar.
        Dim shown As Integer = Math.Min(rows.Count, PageRows)
        Dim w As Integer = TableWidth + If(NeedsScroll, mScrollWidth, 0)
        Dim h As Integer = LineHeight + shown * RowHeight
        If Me.Size.Width <> w OrElse Me.Size.Height <> h Then Me.Size = New Size(w, h)

        ' Uses the control's own bounds, so Location must be set before the first Redraw, as the
        ' constructor does.
        Dim bmp As Bitmap = ActionButton.CropBackdrop(background, New Rectangle(Me.Location, Me.Size))
        Using g As Graphics = Graphics.FromImage(bmp), fnt As New Font("MS UI Gothic", 12)
            Calc.FillShade(g, New Point(0, 0), Me.Size, Color.Black, 50)
            Using pen As New Pen(Color.Gold, 1)
                g.DrawRectangle(pen, 0, 0, Me.Width - 1, Me.Height - 1)
                g.DrawLine(pen, 0, LineHeight - 1, TableWidth, LineHeight - 1)
            End Using
            ' 見出し
            Dim left As Integer = 0
            For Each c As TableBuilder.Column In columns
                If c.Kind = TableBuilder.ColumnKind.Key Then Continue For
                Calc.DrawText(g, c.Name, fnt, New RectangleF(left, 0, c.Width, LineHeight), Color.Gold, c.Align, StringAlignment.Center, False)
                left += c.Width
            Next
            ' 行
            For i As Integer = topRow To Math.Min(rows.Count, topRow + PageRows) - 1
                Dim y As Integer = LineHeight + (i - topRow) * RowHeight
                ' A checked row's gold shade takes priority over the hover shade.
                If checks(i) Then
                    Calc.FillShade(g, New Point(0, y), New Size(TableWidth, RowHeight), Color.Gold, 30)
                ElseIf i = hoverRow Then
                    Calc.FillShade(g, New Point(0, y), New Size(TableWidth, RowHeight), Color.White, 20)
                End If
                Dim rw As Row = CType(rows(i), Row)
                left = 0
                For k As Integer = 0 To columns.Count - 1
                    Dim c As TableBuilder.Column = columns(k)
                    If c.Kind = TableBuilder.ColumnKind.Key Then Continue For
                    If c.Kind = TableBuilder.ColumnKind.Check Then
                        If checks(i) Then
                            Dim img As Bitmap = GameData.Table.CheckImage
                            ' Draws the optional check image as a c.Width square centered in the
                            ' row, then a gold tick on top whether or not the image exists.
                            If img IsNot Nothing Then g.DrawImage(img, New Rectangle(left, y + (RowHeight - c.Width) \ 2, c.Width, c.Width))
                            Using pen As New Pen(Color.Gold, 1)
                                g.DrawLine(pen, left + 4, y + RowHeight \ 2, left + 8, y + RowHeight \ 2 + 5)
                                g.DrawLine(pen, left + 8, y + RowHeight \ 2 + 5, left + 15, y + RowHeight \ 2 - 6)
                            End Using
                        End If
                    Else
                        Calc.DrawText(g, rw.Cell(k), fnt, New RectangleF(left, y, c.Width, RowHeight), rw.CellColor(k, Color.White), c.Align, StringAlignment.Center, False)
                    End If
                    left += c.Width
                Next
            Next
            ' スクロールバー
            If NeedsScroll Then
                Dim track As New Rectangle(TableWidth, 0, mScrollWidth, Me.Height)
                Calc.FillShade(g, track.Location, track.Size, Color.Black, 50)
                ' With height 220, PageRows 10 and 25 rows, the thumb is 220*10\25 = 88 pixels
                ' high, and it is never under 10.
                Dim thumbH As Integer = Math.Max(10, track.Height * PageRows \ rows.Count)
                ' With topRow at its maximum of 15, (220-88)*15\15 = 132, which puts the thumb at
                ' the bottom. Math.Max guards the division when rows.Count equals PageRows.
                Dim thumbY As Integer = (track.Height - thumbH) * topRow \ Math.Max(1, rows.Count - PageRows)
                Dim thumb As New Rectangle(track.Left + 2, thumbY, mScrollWidth - 4, thumbH)
                If scrollImage IsNot Nothing Then g.DrawImage(scrollImage, thumb)
                Using pen As New Pen(Color.Gold, 1)
                    g.DrawRectangle(pen, thumb.X, thumb.Y, thumb.Width - 1, thumb.Height - 1)
                End Using
            End If
        End Using
        Dim old As Image = Me.Image
        Me.Image = bmp
        ' The previous bitmap is disposed only after the new one is assigned, so the control never
        ' shows a disposed image.
        If old IsNot Nothing Then old.Dispose()
    End Sub

    Private Sub ScrollTo(ByVal first As Integer)
        ' Clamped to 0..rows.Count - PageRows. With 25 rows and 10 per page, asking for 20 gives
        ' 15 and asking for -3 gives 0.
        Dim v As Integer = Math.Max(0, Math.Min(first, rows.Count - PageRows))
        If v <> topRow Then
            topRow = v
            Redraw()
        End If
    End Sub

    Private Sub ScrollToPointer(ByVal y As Integer)
        ' Maps y over the whole height onto 0..rows.Count - PageRows. With y 110 of 220 and 25
        ' rows, Math.Round(0.5*15) = 8.
        ScrollTo(CInt(Math.Round(y / Math.Max(1, Me.Height) * (rows.Count - PageRows))))
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' While the thumb is being dragged, hover tracking and its events are skipped.
        If scrollDragging Then
            ScrollToPointer(e.Y)
            Return
        End If
        Dim i As Integer = RowAt(e.Location)
        ' Events fire only when the row under the pointer changes, so moving across columns of the
        ' same row does not raise ItemPointed again.
        If i = hoverRow Then Return
        hoverRow = i
        Redraw()
        If i >= 0 Then
            RaiseEvent ItemPointed(i, ColumnAt(e.X))
        Else
            RaiseEvent PointerLeft()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        If hoverRow >= 0 Then
            hoverRow = -1
            Redraw()
            RaiseEvent PointerLeft()
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' A press of any button on the scrollbar strip starts a drag and jumps to that position at
        ' once.
        If NeedsScroll AndAlso e.X >= TableWidth Then
            scrollDragging = True
            ScrollToPointer(e.Y)
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If scrollDragging Then
            scrollDragging = False
            ' A release that ends a scrollbar drag never toggles a check.
            Return
        End If
        If e.Button <> MouseButtons.Left OrElse Not HasCheckColumn Then Return
        Dim i As Integer = RowAt(e.Location)
        If i < 0 Then Return
        ' Clicking a checked row unchecks it, so even single-select mode can end with no row
        ' checked.
        If checks(i) Then
            checks(i) = False
        Else
            If Not multiSelect Then ClearChecks()
            checks(i) = True
        End If
        Redraw()
        ' Raised after the redraw, so handlers see the updated checks.
        RaiseEvent SelectionChanged(i, ColumnAt(e.X))
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Each wheel step scrolls three rows. A positive Delta moves toward the top.
        ScrollTo(topRow - Math.Sign(e.Delta) * 3)
    End Sub
End Class
