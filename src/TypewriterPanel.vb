''' <summary>
''' 物語の文章を一文字ずつ表示するパネル。&lt;color=#rrggbb&gt;…&lt;/color&gt; で文字の色を変える。
''' AddStr は文章を出し終えて待ち時間が過ぎるまで戻らない。クリックで最後まで飛ばせる。
''' </summary>
Public Class TypewriterPanel
    Inherits PictureBox

    ''' <summary>文字の向き。</summary>
    Public Enum TextDirection
        Normal
    End Enum

    Public Font_Size As Single = 12
    Public Bold As Boolean = False
    Public Direction As TextDirection = TextDirection.Normal
    ''' <summary>影の濃さ (0 で影なし)。</summary>
    Public Col_shadow As Integer = 0

    ''' <summary>
    ''' backdrop is the cropped background. chars, colors and places are parallel lists with one
    ''' entry per laid-out character. shown counts the characters revealed, and drawn counts those
    ''' already painted onto layer.
    ''' </summary>
    Private backdrop As Bitmap
    Private chars As New List(Of String)
    Private colors As New List(Of Color)
    Private places As New List(Of PointF)
    Private shown As Integer = 0
    Private drawn As Integer = 0
    Private layer As Bitmap
    Private lineHeight As Single = 20
    Private skipped As Boolean = False

    Public Sub New(ByVal location As Point, ByVal size As Size)
        Me.Location = location
        Me.Size = size
        Me.BackColor = Color.Transparent
    End Sub

    ''' <summary>背景の画像から自分の位置の部分を写す。</summary>
    Public Sub AddObj(ByVal bg As Image)
        If backdrop IsNot Nothing Then backdrop.Dispose()
        backdrop = ActionButton.CropBackdrop(bg, New Rectangle(Me.Location, Me.Size))
        Redraw()
    End Sub

    ''' <summary>文章を interval ミリ秒に一文字ずつ出し、出し終えたら hold ミリ秒待って戻る。</summary>
    Public Sub AddStr(ByVal text As String, ByVal interval As Integer, ByVal hold As Integer)
        ' Layout resets the state. The first loop then reveals characters by elapsed time, pumping
        ' messages with DoEvents so OnMouseUp can set skipped. After that the whole text is shown,
        ' and the second loop waits hold milliseconds, which a click also cuts short.
        Overlays.ReleaseMouse(Me.TopLevelControl)
        Layout(If(text, ""))
        shown = 0
        skipped = False
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do While shown < chars.Count AndAlso Not skipped AndAlso Not Me.IsDisposed
            ' The count is elapsed / interval + 1, so the first character appears at once. For
            ' example, with interval 50, after 120 ms n = 3. An interval of 0 or less is treated
            ' as 1.
            Dim n As Integer = CInt(clock.ElapsedMilliseconds \ Math.Max(1, interval)) + 1
            If n <> shown Then
                shown = Math.Min(n, chars.Count)
                Redraw()
            End If
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Loop
        ' Whether the loop ended by finishing, by a click or by disposal, everything is revealed.
        ' skipped is cleared so the click that skipped the typing does not also skip the hold.
        shown = chars.Count
        Redraw()
        skipped = False
        clock.Restart()
        Do While clock.ElapsedMilliseconds < hold AndAlso Not skipped AndAlso Not Me.IsDisposed
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Each call makes a new Font, so callers dispose it with Using.
    ''' </summary>
    Private Function MakeFont() As Font
        Return New Font("MS UI Gothic", Font_Size, If(Bold, FontStyle.Bold, FontStyle.Regular))
    End Function

    ''' <summary>色の印を読み、一文字ずつ置き場所を決める (幅で折り返す)。</summary>
    Private Sub Layout(ByVal text As String)
        chars.Clear()
        colors.Clear()
        places.Clear()
        Dim current As Color = Color.White
        Dim x As Single = 0, y As Single = 0
        Using fnt As Font = MakeFont(), bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
            ' The line height is the font height plus 4 pixels. It is kept in lineHeight for
            ' Redraw's scrolling.
            Dim lineH As Single = fnt.GetHeight(g) + 4
            lineHeight = lineH
            Dim i As Integer = 0
            Do While i < text.Length
                ' A colour tag is taken only when a '>' follows it. Otherwise the text falls
                ' through and is laid out as ordinary characters.
                If text.Substring(i).StartsWith("<color=#", StringComparison.OrdinalIgnoreCase) Then
                    Dim close As Integer = text.IndexOf(">"c, i)
                    If close > 0 Then
                        ' The text between '<color=#' (8 characters) and '>' is read as hex. For
                        ' '<color=#ff0000>' at i = 0, close is 14, so the substring is the 6
                        ' characters 'ff0000'.
                        current = ParseColor(text.Substring(i + 8, close - i - 8))
                        i = close + 1
                        Continue Do
                    End If
                ElseIf text.Substring(i).StartsWith("</color>", StringComparison.OrdinalIgnoreCase) Then
                    ' A closing tag always returns to white, so tags do not nest.
                    current = Color.White
                    i += 8
                    Continue Do
                End If
                Dim c As String = text.Substring(i, 1)
                i += 1
                ' Carriage returns are dropped and line feeds start a new line, so both CRLF and
                ' LF breaks work.
                If c = vbCr Then Continue Do
                If c = vbLf Then
                    x = 0
                    y += lineH
                    Continue Do
                End If
                Dim w As Single = g.MeasureString(c, fnt, New PointF(0, 0), StringFormat.GenericTypographic).Width
                ' Wrapping is per character: a character that would cross the panel width moves to
                ' the next line, so a word can be split.
                If x + w > Me.Width Then
                    x = 0
                    y += lineH
                End If
                chars.Add(c)
                colors.Add(current)
                places.Add(New PointF(x, y))
                x += w
            Loop
            ' 文字を描きためる層 (文章の高さ全部)
            If layer IsNot Nothing Then layer.Dispose()
            ' The layer holds all the laid-out text plus one panel height, so Redraw can copy a
            ' panel-sized window at any scroll offset. drawn is reset because the new layer is
            ' empty.
            layer = New Bitmap(Math.Max(1, Me.Width), CInt(y + lineH) + Me.Height, Imaging.PixelFormat.Format32bppArgb)
            drawn = 0
        End Using
    End Sub

    Private Function ParseColor(ByVal hex As String) As Color
        Try
            ' Parses the hex as a 24-bit RGB value with full alpha; for example, 'ff8000' gives
            ' 255, 128, 0. Text that is not hex falls back to white.
            Dim v As Integer = Convert.ToInt32(hex, 16)
            Return Color.FromArgb(255, (v >> 16) And &HFF, (v >> 8) And &HFF, v And &HFF)
        Catch ex As Exception
            Return Color.White
        End Try
    End Function

    Private Sub Redraw()
        If Me.Width <= 0 OrElse Me.Height <= 0 Then Return
        Dim bmp As New Bitmap(Me.Width, Me.Height, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp), fnt As Font = MakeFont()
            If backdrop IsNot Nothing Then g.DrawImage(backdrop, 0, 0, backdrop.Width, backdrop.Height)
            If shown > 0 Then
                ' まだ描いていない文字だけを文字の層に足す
                Using lg As Graphics = Graphics.FromImage(layer)
                    ' Only characters from drawn to shown - 1 are painted, so each character goes
                    ' onto the layer once even though Redraw runs many times.
                    For i As Integer = drawn To shown - 1
                        If Col_shadow > 0 Then
                            ' Col_shadow is a percentage. For example, 40 gives alpha 40 * 255 \
                            ' 100 = 102, and values above 100 are capped at 255.
                            Using sb As New SolidBrush(Color.FromArgb(Math.Min(255, Col_shadow * 255 \ 100), Color.Black))
                                lg.DrawString(chars(i), fnt, sb, places(i).X + 1, places(i).Y + 1, StringFormat.GenericTypographic)
                            End Using
                        End If
                        Using b As New SolidBrush(colors(i))
                            lg.DrawString(chars(i), fnt, b, places(i).X, places(i).Y, StringFormat.GenericTypographic)
                        End Using
                    Next
                End Using
                drawn = shown
                ' 最後の文字が見えるように、はみ出した分だけ上に送る
                Dim offset As Integer = CInt(Math.Max(0, places(shown - 1).Y + lineHeight - Me.Height))
                g.DrawImage(layer, New Rectangle(0, 0, Me.Width, Me.Height), New Rectangle(0, offset, Me.Width, Me.Height), GraphicsUnit.Pixel)
            End If
        End Using
        ' The new bitmap is set before the old one is disposed, so the PictureBox never holds a
        ' disposed image. Refresh paints at once because AddStr is blocking in its own loop.
        Dim old As Image = Me.Image
        Me.Image = bmp
        If old IsNot Nothing Then old.Dispose()
        Me.Refresh()
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Any mouse release sets skipped, which ends whichever of AddStr's two loops is running.
        skipped = True
    End Sub
End Class
