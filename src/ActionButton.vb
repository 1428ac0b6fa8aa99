''' <summary>
''' 画面の上に置くボタン。Active が False のときは表示だけのラベルになる。
''' 背景 (画面の画像) の自分の位置を写し、黒の半透明の塗り、白い文字、金の 1px の枠を
''' 自分の Image に描く。
''' </summary>
Public Class ActionButton
    Inherits PictureBox

    ''' <summary>クリック (Active のときだけ)。value は Value。</summary>
    Public Event Clicked(ByVal value As Integer)

    ''' <summary>
    ''' Copy of the part of the screen image that lies under this control. SetBackground makes it.
    ''' Redraw paints it first, so the shade and the text sit on top of the real picture.
    ''' </summary>
    Private backdrop As Bitmap
    Private mCaption As String = ""
    Private mActive As Boolean = True
    ''' <summary>
    ''' True only while the mouse is over an active button. While true, the fill gets 30 points
    ''' darker and the text turns gold. Setting Active to False clears it.
    ''' </summary>
    Private mHover As Boolean = False
    Private mFontSize As Single = 14
    Private mBorderWidth As Integer = 1
    Private mBackAlpha As Integer = 50
    Private mFillColor As Color = Color.Black
    Private mTextColor As Color = Color.White
    ''' <summary>
    ''' Marks that TextColor was set on purpose. An inactive button then keeps that colour instead
    ''' of falling back to gray.
    ''' </summary>
    Private mTextColorSet As Boolean = False
    Private mTextAlign As StringAlignment = StringAlignment.Center

    ''' <summary>クリックで Clicked に渡す値。</summary>
    Public Value As Integer

    Public Sub New(ByVal location As Point, ByVal size As Size)
        Me.Location = location
        Me.Size = size
        ' Location and Size set here decide which part of the background SetBackground crops.
        ' After moving or resizing, the backdrop matches only after another SetBackground call.
        Me.BackColor = Color.Transparent
    End Sub

    Public Property FontSize() As Single
        Get
            Return mFontSize
        End Get
        Set(ByVal v As Single)
            mFontSize = v
            Redraw()
        End Set
    End Property

    ''' <summary>表示する文字。</summary>
    Public Property Caption() As String
        Get
            Return mCaption
        End Get
        Set(ByVal v As String)
            mCaption = If(v, "")
            Redraw()
        End Set
    End Property

    ''' <summary>False ならクリックもマウスの反応もしない。</summary>
    Public Property Active() As Boolean
        Get
            Return mActive
        End Get
        Set(ByVal v As Boolean)
            mActive = v
            If Not v Then mHover = False
            Redraw()
        End Set
    End Property

    ''' <summary>金の枠の太さ (0 で枠なし)。</summary>
    Public Property BorderWidth() As Integer
        Get
            Return mBorderWidth
        End Get
        Set(ByVal v As Integer)
            mBorderWidth = v
            Redraw()
        End Set
    End Property

    ''' <summary>塗りの濃さ (百分率)。</summary>
    Public Property BackAlpha() As Integer
        Get
            Return mBackAlpha
        End Get
        Set(ByVal v As Integer)
            mBackAlpha = v
            Redraw()
        End Set
    End Property

    Public Property FillColor() As Color
        Get
            Return mFillColor
        End Get
        Set(ByVal v As Color)
            mFillColor = v
            Redraw()
        End Set
    End Property

    Public Property TextColor() As Color
        Get
            Return mTextColor
        End Get
        Set(ByVal v As Color)
            mTextColor = v
            mTextColorSet = True
            Redraw()
        End Set
    End Property

    Public Property TextAlign() As StringAlignment
        Get
            Return mTextAlign
        End Get
        Set(ByVal v As StringAlignment)
            mTextAlign = v
            Redraw()
        End Set
    End Property

    ''' <summary>背景の画像から自分の位置の部分を写して、描き直す。</summary>
    Public Sub SetBackground(ByRef bg As Image)
        ' The control owns its crop, so the previous one is disposed before it is replaced.
        If backdrop IsNot Nothing Then backdrop.Dispose()
        backdrop = CropBackdrop(bg, New Rectangle(Me.Location, Me.Size))
        Redraw()
    End Sub

    ''' <summary>マウスの乗っていない普通の状態で描き直す (クリックやダイアログの後)。</summary>
    Public Sub ResetState()
        mHover = False
        Redraw()
    End Sub

    ''' <summary>背景の画像の rect の部分の写し。画像が無ければ透明。</summary>
    Friend Shared Function CropBackdrop(ByVal bg As Image, ByVal rect As Rectangle) As Bitmap
        ' Each side is at least 1 because a Bitmap cannot have zero size. For a 0×5 rect this
        ' returns a transparent 1×5 bitmap.
        Dim bmp As New Bitmap(Math.Max(1, rect.Width), Math.Max(1, rect.Height), Imaging.PixelFormat.Format32bppArgb)
        If bg IsNot Nothing Then
            Try
                Using g As Graphics = Graphics.FromImage(bmp)
                    ' The source rectangle is in the background's pixels and the target starts at
                    ' the origin. The crop therefore lines up with where the control sits on the
                    ' screen image.
                    g.DrawImage(bg, New Rectangle(0, 0, rect.Width, rect.Height), rect, GraphicsUnit.Pixel)
                End Using
            Catch ex As ArgumentException
                ' 破棄された画像などは写さない
            End Try
        End If
        Return bmp
    End Function

    Private Sub Redraw()
        ' A zero-size control cannot back a Bitmap, so nothing is drawn and the current Image
        ' stays.
        If Me.Width <= 0 OrElse Me.Height <= 0 Then Return
        Dim bmp As New Bitmap(Me.Width, Me.Height, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            If backdrop IsNot Nothing Then g.DrawImage(backdrop, 0, 0, backdrop.Width, backdrop.Height)
            Dim fill As Color = mFillColor
            Dim alpha As Integer = mBackAlpha
            ' Hover adds 30 percentage points, capped at 100. For example, BackAlpha 50 becomes
            ' 80, and 85 becomes 100.
            If mHover Then alpha = Math.Min(100, alpha + 30)
            Calc.FillShade(g, New Point(0, 0), Me.Size, fill, alpha)
            If mBorderWidth > 0 Then
                Using pen As New Pen(Color.Gold, mBorderWidth)
                    ' Width − 1 and Height − 1 keep the right and bottom edges of the frame inside
                    ' the bitmap.
                    g.DrawRectangle(pen, 0, 0, Me.Width - 1, Me.Height - 1)
                End Using
            End If
            Dim fore As Color = mTextColor
            ' Text colour is chosen in this order: hover gold first, then gray for an inactive
            ' button with no explicit TextColor, then TextColor.
            If Not mActive AndAlso Not mTextColorSet Then fore = Color.Gray
            If mHover Then fore = Color.Gold
            Using fnt As New Font("MS UI Gothic", mFontSize)
                ' A 2px margin on each side keeps the text off the frame. Vertical alignment is
                ' always centred.
                Calc.DrawText(g, mCaption, fnt, New RectangleF(2, 0, Me.Width - 4, Me.Height), fore, mTextAlign, StringAlignment.Center, False)
            End Using
        End Using
        ' The new image is assigned before the old one is disposed, so the PictureBox never shows
        ' a disposed image.
        Dim old As Image = Me.Image
        Me.Image = bmp
        If old IsNot Nothing Then old.Dispose()
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        MyBase.OnMouseEnter(e)
        ' Inactive buttons never take hover. The mHover test skips a redraw when the button is
        ' already lit.
        If mActive AndAlso Not mHover Then
            mHover = True
            Redraw()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        ' Redraws only when the button was lit, so leaving an unlit button costs nothing.
        If mHover Then
            mHover = False
            Redraw()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button <> MouseButtons.Left Then Return
        If Not mActive OrElse Not Me.Enabled Then Return
        ' A press that ends outside the control, such as a drag off the button, does not count as
        ' a click.
        If Not Me.ClientRectangle.Contains(e.Location) Then Return
        ' Passing Value lets one handler serve many buttons and tell them apart.
        RaiseEvent Clicked(Me.Value)
    End Sub
End Class
