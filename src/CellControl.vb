''' <summary>
''' チェックボックス、ラジオボタン、またはアイコンのメニューボタン。
''' 背景の自分の位置を写し、その上に箱と文字 (またはアイコン) を自分の Image に描く。
''' </summary>
Public Class CellControl
    Inherits PictureBox

    ''' <summary>チェックボックス、ラジオボタン、アイコンのボタン。</summary>
    Public Enum CheckBoxStyle
        Check
        Radio
        Button
    End Enum

    ''' <summary>クリック (チェックの状態が変わった後に起きる)。</summary>
    Public Event Clicked(ByVal sender As Object, ByVal e As MouseEventArgs)
    ''' <summary>アイコンのボタンがクリックされた (name は 画像設置 の名前)。</summary>
    Public Event クリックされた(ByVal name As String)
    ''' <summary>アイコンのボタンにマウスが来た。</summary>
    Public Event マウスが来た(ByVal name As String)
    ''' <summary>アイコンのボタンからマウスが去った。</summary>
    Public Event マウスが去った()

    ''' <summary>
    ''' Fixed by the constructor. It chooses between DrawButton and DrawCheck and decides how the
    ''' mouse handlers behave.
    ''' </summary>
    Private style As CheckBoxStyle
    Private backdrop As Bitmap
    ''' <summary>
    ''' Stretched into the box when checked. Only the reference is kept, and this class does not
    ''' dispose it.
    ''' </summary>
    Private checkImage As Bitmap
    Private caption As String = ""
    Private mChecked As Boolean = False
    Private mFontSize As Single = 14
    Private mTextColor As Color = Color.White
    Private mBackAlpha As Integer = 50
    Private mFillColor As Color = Color.Black
    ''' <summary>
    ''' Only Button style ever sets this.
    ''' </summary>
    Private hover As Boolean = False
    ' アイコンのボタン
    Private baseImage As Bitmap
    ''' <summary>
    ''' Drawn in place of baseImage while hovered, when it is set.
    ''' </summary>
    Private overImage As Bitmap
    ''' <summary>
    ''' The cell of the base or over sheet that the button shows; 画像設置 computes it.
    ''' </summary>
    Private cellRect As Rectangle
    Private buttonName As String = ""

    Public Sub New(ByVal location As Point, ByVal size As Size, ByVal style As CheckBoxStyle, ByVal tagValue As Integer)
        Me.Location = location
        Me.Size = size
        Me.style = style
        ' tagValue goes into Tag so handlers can tell cells apart.
        Me.Tag = tagValue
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

    Public Property TextColor() As Color
        Get
            Return mTextColor
        End Get
        Set(ByVal v As Color)
            mTextColor = v
            Redraw()
        End Set
    End Property

    ''' <summary>箱の塗りの濃さ (百分率)。</summary>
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

    ''' <summary>チェックの状態。描き直すだけでイベントは起きない。</summary>
    Public Property Checked() As Boolean
        Get
            Return mChecked
        End Get
        Set(ByVal v As Boolean)
            mChecked = v
            Redraw()
        End Set
    End Property

    ''' <summary>チェックボックス・ラジオボタンの設定: 背景、チェックの画像、文字、初めの状態。</summary>
    Public Sub SetCheck(ByVal bg As Image, ByVal checkImg As Bitmap, ByVal caption As String, ByVal initialChecked As Boolean, ByVal flag2 As Boolean)
        If backdrop IsNot Nothing Then backdrop.Dispose()
        ' Reuses ActionButton's crop, so the backdrop is the part of bg under this control's
        ' position.
        backdrop = ActionButton.CropBackdrop(bg, New Rectangle(Me.Location, Me.Size))
        checkImage = checkImg
        Me.caption = If(caption, "")
        ' Sets the state directly; neither Clicked nor any other event is raised.
        mChecked = initialChecked
        Redraw()
    End Sub

    ''' <summary>アイコンのボタンの設定: base (普通) と over (マウスが来た時) の、(col, row) 番目の cellW×cellH の絵。</summary>
    Public Sub 画像設置(ByVal bg As Image, ByVal base As Bitmap, ByVal over As Bitmap, ByVal cellW As Integer, ByVal cellH As Integer, ByVal col As Integer, ByVal row As Integer, ByVal name As String)
        If backdrop IsNot Nothing Then backdrop.Dispose()
        backdrop = ActionButton.CropBackdrop(bg, New Rectangle(Me.Location, Me.Size))
        baseImage = base
        overImage = over
        ' col and row count cells. For example, col 2 and row 1 with 32×32 cells select the 32×32
        ' rectangle at (64, 32).
        cellRect = New Rectangle(col * cellW, row * cellH, cellW, cellH)
        buttonName = If(name, "")
        Redraw()
    End Sub

    Private Sub Redraw()
        ' Same zero-size guard as ActionButton, for the same reason.
        If Me.Width <= 0 OrElse Me.Height <= 0 Then Return
        Dim bmp As New Bitmap(Me.Width, Me.Height, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            If backdrop IsNot Nothing Then g.DrawImage(backdrop, 0, 0, backdrop.Width, backdrop.Height)
            If style = CheckBoxStyle.Button Then
                DrawButton(g)
            Else
                DrawCheck(g)
            End If
        End Using
        Dim old As Image = Me.Image
        Me.Image = bmp
        If old IsNot Nothing Then old.Dispose()
    End Sub

    Private Sub DrawButton(ByVal g As Graphics)
        ' Hover uses a fixed 70 percent, whatever BackAlpha is.
        Calc.FillShade(g, New Point(0, 0), Me.Size, mFillColor, If(hover, 70, mBackAlpha))
        Dim img As Bitmap = If(hover AndAlso overImage IsNot Nothing, overImage, baseImage)
        ' The chosen cell is scaled to fill the whole control.
        If img IsNot Nothing Then g.DrawImage(img, New Rectangle(0, 0, Me.Width, Me.Height), cellRect, GraphicsUnit.Pixel)
        Using pen As New Pen(Color.Gold, 1)
            g.DrawRectangle(pen, 0, 0, Me.Width - 1, Me.Height - 1)
        End Using
        Using fnt As New Font("MS UI Gothic", 9)
            ' The name is drawn centred over the icon at a fixed size 9, gold while hovered.
            Calc.DrawText(g, buttonName, fnt, New RectangleF(0, 0, Me.Width, Me.Height), If(hover, Color.Gold, mTextColor), StringAlignment.Center, StringAlignment.Center, False)
        End Using
    End Sub

    Private Sub DrawCheck(ByVal g As Graphics)
        ' The box is the control height capped at 20 and centred vertically. A height of 30 gives
        ' a 20px box at y 5.
        Dim box As Integer = Math.Min(Me.Height, 20)
        Dim boxRect As New Rectangle(0, (Me.Height - box) \ 2, box, box)
        Calc.FillShade(g, boxRect.Location, boxRect.Size, mFillColor, mBackAlpha)
        Using pen As New Pen(Color.Gold, 1)
            If style = CheckBoxStyle.Radio Then
                ' Drawing at box − 1 keeps the outline inside the box, matching the filled area.
                g.DrawEllipse(pen, boxRect.X, boxRect.Y, box - 1, box - 1)
            Else
                g.DrawRectangle(pen, boxRect.X, boxRect.Y, box - 1, box - 1)
            End If
            If mChecked Then
                If checkImage IsNot Nothing Then g.DrawImage(checkImage, boxRect)
                ' 画像が空でも見えるように印を描く
                g.DrawLine(pen, boxRect.X + 4, boxRect.Y + box \ 2, boxRect.X + 8, boxRect.Y + box - 5)
                ' With a 20px box, the tick runs from (4, 10) to (8, 15) and then up to (16, 4),
                ' measured from the box's corner.
                g.DrawLine(pen, boxRect.X + 8, boxRect.Y + box - 5, boxRect.X + box - 4, boxRect.Y + 4)
            End If
        End Using
        Using fnt As New Font("MS UI Gothic", mFontSize)
            ' The caption starts 4px to the right of the box, is left-aligned, and takes the rest
            ' of the width.
            Calc.DrawText(g, caption, fnt, New RectangleF(box + 4, 0, Me.Width - box - 4, Me.Height), mTextColor, StringAlignment.Near, StringAlignment.Center, False)
        End Using
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        MyBase.OnMouseEnter(e)
        ' Only icon buttons react to hover. Checkboxes and radio buttons always look the same.
        If style = CheckBoxStyle.Button Then
            hover = True
            Redraw()
            ' Raised after the redraw, carrying the button's name.
            RaiseEvent マウスが来た(buttonName)
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        If style = CheckBoxStyle.Button Then
            hover = False
            Redraw()
            RaiseEvent マウスが去った()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Other mouse buttons, and clicks on a disabled control, change nothing and raise no
        ' event.
        If e.Button <> MouseButtons.Left OrElse Not Me.Enabled Then Return
        If Not Me.ClientRectangle.Contains(e.Location) Then Return
        Select Case style
            Case CheckBoxStyle.Check
                ' A checkbox flips its state on each click.
                mChecked = Not mChecked
                Redraw()
            Case CheckBoxStyle.Radio
                ' A radio button only turns itself on. Clicking it again leaves it checked.
                mChecked = True
                Redraw()
            Case CheckBoxStyle.Button
                RaiseEvent クリックされた(buttonName)
        End Select
        ' Raised for every style after the state change, so handlers read the new Checked value.
        ' For icon buttons it follows クリックされた.
        RaiseEvent Clicked(Me, e)
    End Sub
End Class
