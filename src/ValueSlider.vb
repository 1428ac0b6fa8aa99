''' <summary>
''' 数値を選ぶスライダー。背景の上に溝とつまみを描く (数値は呼び出し側が表示する)。
''' クリックかドラッグで値が変わる。Value に入れても値の変化のイベントが起きる。
''' </summary>
Public Class ValueSlider
    Inherits PictureBox

    ''' <summary>値が変わった。ByRef の引数は呼び出し側の Handles と合わせてある。</summary>
    Public Event ValueChanged(ByRef value As Integer, ByRef cancel As Boolean)
    ''' <summary>値が変わった (SlotIndex と新しい値)。</summary>
    Public Event NumberChanged(ByVal index As Integer, ByVal value As Integer)

    ''' <summary>
    ''' The knob is 12 pixels wide, so its left edge moves over Width - 12 pixels. KnobLeft and
    ''' ValueAt both use this range.
    ''' </summary>
    Private Const KnobWidth As Integer = 12

    Private backdrop As Bitmap
    Private scrollImage As Bitmap
    ''' <summary>
    ''' The value starts at 0 within 0 to 20 until Maximum, Minimum or PercentMode change it.
    ''' </summary>
    Private mValue As Integer = 0
    Private mMaximum As Integer = 20
    Private mMinimum As Integer = 0
    Private mPercentMode As Boolean = False
    Private dragging As Boolean = False

    ''' <summary>NumberChanged の最初の引数。</summary>
    Public SlotIndex As Integer

    Public Sub New(ByVal location As Point, ByVal size As Size)
        Me.Location = location
        Me.Size = size
        Me.BackColor = Color.Transparent
    End Sub

    ''' <summary>値。範囲に収めて描き直し、ValueChanged と NumberChanged を起こす。</summary>
    Public Property Value() As Integer
        Get
            Return mValue
        End Get
        Set(ByVal v As Integer)
            ' Clamps to the range, then raises both events even when the value is unchanged. The
            ' ByRef arguments are local copies and cancel is not read afterwards, so a handler's
            ' changes do not reach mValue.
            mValue = Math.Max(mMinimum, Math.Min(mMaximum, v))
            Redraw()
            Dim changed As Integer = mValue
            Dim cancel As Boolean = False
            RaiseEvent ValueChanged(changed, cancel)
            RaiseEvent NumberChanged(SlotIndex, mValue)
        End Set
    End Property

    Public Property Maximum() As Integer
        Get
            Return mMaximum
        End Get
        Set(ByVal v As Integer)
            mMaximum = v
            ' Lowering Maximum below Minimum pulls Minimum down with it, so Minimum never exceeds
            ' Maximum.
            If mMinimum > mMaximum Then mMinimum = mMaximum
            ' 範囲の外に出た値は Value で動かす (ValueChanged と NumberChanged が起きる)
            If mValue > mMaximum Then Value = mMaximum
            Redraw()
        End Set
    End Property

    Public Property Minimum() As Integer
        Get
            Return mMinimum
        End Get
        Set(ByVal v As Integer)
            mMinimum = v
            If mMaximum < mMinimum Then mMaximum = mMinimum
            ' Raising Minimum past the current value moves the value through Value, so both events
            ' fire. For example, value 3 with Minimum set to 5 becomes 5.
            If mValue < mMinimum Then Value = mMinimum
            Redraw()
        End Set
    End Property

    ''' <summary>音量用: 範囲を 0 から 100 にする (初めは 50)。</summary>
    Public Property PercentMode() As Boolean
        Get
            Return mPercentMode
        End Get
        Set(ByVal v As Boolean)
            mPercentMode = v
            If v Then
                ' Sets the fields directly, so unlike Value no events fire. Turning the mode off
                ' leaves the range and value as they are.
                mMinimum = 0
                mMaximum = 100
                mValue = 50
                Redraw()
            End If
        End Set
    End Property

    ''' <summary>つまみの画像 ("スクロール")。</summary>
    Public Sub SetScrollImage(ByVal img As Bitmap)
        scrollImage = img
        Redraw()
    End Sub

    ''' <summary>背景の画像から自分の位置の部分を写して、描き直す。</summary>
    Public Sub SetBackground(ByRef bg As Image)
        If backdrop IsNot Nothing Then backdrop.Dispose()
        backdrop = ActionButton.CropBackdrop(bg, New Rectangle(Me.Location, Me.Size))
        Redraw()
    End Sub

    Private Function KnobLeft() As Integer
        Dim span As Integer = Math.Max(1, mMaximum - mMinimum)
        ' Maps the value linearly onto the track. Width 112, range 0 to 20 and value 10 give (112
        ' - 12) * 10 \ 20 = 50. A zero span counts as 1, so there is no division by zero.
        Return (Me.Width - KnobWidth) * (mValue - mMinimum) \ span
    End Function

    Private Sub Redraw()
        If Me.Width <= 0 OrElse Me.Height <= 0 Then Return
        Dim bmp As New Bitmap(Me.Width, Me.Height, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            If backdrop IsNot Nothing Then g.DrawImage(backdrop, 0, 0, backdrop.Width, backdrop.Height)
            ' 溝
            Dim trackTop As Integer = Me.Height \ 2 - 3
            Calc.FillShade(g, New Point(0, trackTop), New Size(Me.Width, 6), Color.Black, 50)
            Using pen As New Pen(Color.Gold, 1)
                g.DrawRectangle(pen, 0, trackTop, Me.Width - 1, 5)
            End Using
            ' つまみ
            Dim knob As New Rectangle(KnobLeft(), 0, KnobWidth, Me.Height)
            Calc.FillShade(g, knob.Location, knob.Size, Color.Black, 70)
            If scrollImage IsNot Nothing Then g.DrawImage(scrollImage, knob)
            Using pen As New Pen(Color.Gold, 1)
                g.DrawRectangle(pen, knob.X, knob.Y, knob.Width - 1, knob.Height - 1)
            End Using
        End Using
        Dim old As Image = Me.Image
        Me.Image = bmp
        If old IsNot Nothing Then old.Dispose()
    End Sub

    ''' <summary>x の位置の値。</summary>
    Private Function ValueAt(ByVal x As Integer) As Integer
        Dim usable As Integer = Math.Max(1, Me.Width - KnobWidth)
        ' Inverse of KnobLeft, measured from the knob's centre. Width 112, range 0 to 20 and x =
        ' 56 give (56 - 6) / 100 * 20 = 10. The result can fall outside the range, so MoveTo
        ' clamps it.
        Dim v As Double = (x - KnobWidth / 2) / usable * (mMaximum - mMinimum) + mMinimum
        Return CInt(Math.Round(v))
    End Function

    Private Sub MoveTo(ByVal x As Integer)
        Dim v As Integer = Math.Max(mMinimum, Math.Min(mMaximum, ValueAt(x)))
        ' Setting Value only on a real change keeps mouse moves within the same value from raising
        ' events.
        If v <> mValue Then Me.Value = v
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Only a left press on an enabled slider starts dragging and jumps the value to the click.
        ' Moves then keep following until the button is released.
        If e.Button <> MouseButtons.Left OrElse Not Me.Enabled Then Return
        dragging = True
        MoveTo(e.X)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If dragging Then MoveTo(e.X)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        dragging = False
    End Sub
End Class
