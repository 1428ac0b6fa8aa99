Imports System.Drawing.Drawing2D

''' <summary>
''' どの画面からも使う計算と描画の道具。乱数、文字と枠の描画、文字列とバイト列の加工。
''' </summary>
Public Module Calc
    ''' <summary>
    ''' One shared generator used by RandomBetween and by every seed-0 call, so those calls continue
    ''' a single sequence.
    ''' </summary>
    Private ReadOnly shared乱数 As New Random()

    ''' <summary>種が 0 なら共有の乱数、それ以外は種から毎回同じ並びを作る乱数。</summary>
    Private Function MakeRandom(ByVal seed As Integer) As Random
        ' Seed 0 returns the shared generator, so results differ on each call. Any other seed
        ' makes a new Random whose sequence is the same every time for that seed.
        If seed = 0 Then Return shared乱数
        Return New Random(seed)
    End Function

    ''' <summary>
    ''' min 以上 max 以下の乱数。max が min より小さいときは min を返すので、(0, 件数 - 1) は件数が
    ''' 0 でも 0 になる。
    ''' </summary>
    Public Function RandomBetween(ByVal min As Integer, ByVal max As Integer) As Integer
        If max < min Then Return min
        ' The upper bound of Random.Next is exclusive, hence max + 1. For example, (1, 6) gives 1
        ' to 6.
        Return shared乱数.Next(min, max + 1)
    End Function

    ''' <summary>種から作る count 個の乱数 (min 以上 max 以下)。</summary>
    Public Function RandomInts(ByVal count As Integer, ByVal min As Integer, ByVal max As Integer, ByVal seed As Integer) As Integer()
        Dim rnd As Random = MakeRandom(seed)
        If max < min Then
            ' Reversed bounds are swapped here, so (10, 3) draws from 3 to 10. RandomBetween
            ' instead returns min in that case.
            Dim t As Integer = min : min = max : max = t
        End If
        ' The array's upper bound is count − 1, so a count of 0 or less gives an empty array.
        Dim values(Math.Max(count, 0) - 1) As Integer
        For i As Integer = 0 To values.Length - 1
            values(i) = rnd.Next(min, max + 1)
        Next
        Return values
    End Function

    ''' <summary>first から last までの昇順の並び。</summary>
    Public Function Sequence(ByVal first As Integer, ByVal last As Integer) As Integer()
        ' Sequence(3, 5) gives {3, 4, 5}. When last is below first the length works out to zero or
        ' less, and the result is empty.
        Dim values(Math.Max(last - first + 1, 0) - 1) As Integer
        For i As Integer = 0 To values.Length - 1
            values(i) = first + i
        Next
        Return values
    End Function

    ''' <summary>並びを混ぜた新しい配列 (元の配列はそのまま)。</summary>
    Public Function Shuffle(ByVal values As Integer(), ByVal seed As Integer) As Integer()
        Dim rnd As Random = MakeRandom(seed)
        ' Works on a clone, so the caller's array is never reordered.
        Dim result As Integer() = CType(values.Clone(), Integer())
        For i As Integer = result.Length - 1 To 1 Step -1
            ' Fisher–Yates step: each position, from the end down, swaps with a random position at
            ' or before it. Using i + 1 as the bound lets an element stay where it is.
            Dim j As Integer = rnd.Next(0, i + 1)
            Dim t As Integer = result(i) : result(i) = result(j) : result(j) = t
        Next
        Return result
    End Function

    ''' <summary>
    ''' min から max までの札を種で混ぜて count 枚配る。札が尽きたら混ぜ直して配り続けるので、
    ''' count が範囲の数以下なら値は重ならない。
    ''' </summary>
    Public Function RandomSpread(ByVal count As Integer, ByVal min As Integer, ByVal max As Integer, ByVal seed As Integer) As Integer()
        Dim rnd As Random = MakeRandom(seed)
        Dim values(Math.Max(count, 0) - 1) As Integer
        ' The deck starts empty, so the first pass shuffles a fresh deck.
        Dim deck As Integer() = {}
        Dim pos As Integer = 0
        For i As Integer = 0 To values.Length - 1
            If pos >= deck.Length Then
                ' Each refill draws its Shuffle seed from rnd, between 1 and MaxValue − 1. It is
                ' never 0, so a fixed seed repeats the whole result. For count 5 over 1..3, the
                ' first three values are a permutation of 1..3 and the last two come from a new
                ' permutation.
                deck = Shuffle(Sequence(Math.Min(min, max), Math.Max(min, max)), rnd.Next(1, Integer.MaxValue))
                pos = 0
            End If
            values(i) = deck(pos)
            pos += 1
        Next
        Return values
    End Function

    ''' <summary>矩形の中に文字を描く。最初の配置が横方向、次が縦方向。</summary>
    Public Sub DrawText(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal layout As RectangleF, ByVal color As Color, ByVal hAlign As StringAlignment, ByVal vAlign As StringAlignment, Optional ByVal flag As Boolean = False)
        If text Is Nothing Then Return
        ' The brush and StringFormat are made and disposed on every call.
        Using brush As New SolidBrush(color), format As New StringFormat()
            format.Alignment = hAlign
            format.LineAlignment = vAlign
            g.DrawString(text, font, brush, layout, format)
        End Using
    End Sub

    ''' <summary>矩形とフォントの順が逆の呼び方。</summary>
    Public Sub DrawText(ByVal g As Graphics, ByVal text As String, ByVal layout As RectangleF, ByVal font As Font, ByVal color As Color, ByVal hAlign As StringAlignment, ByVal vAlign As StringAlignment, Optional ByVal flag As Boolean = False)
        DrawText(g, text, font, layout, color, hAlign, vAlign, flag)
    End Sub

    ''' <summary>半透明の塗り。alpha は百分率 (50 で半分)。</summary>
    Public Sub FillShade(ByVal g As Graphics, ByVal location As Point, ByVal size As Size, ByVal color As Color, ByVal alpha As Integer)
        ' Converts the percentage to 0..255 with integer division, so 50 gives 127 and 30 gives
        ' 76. Values outside 0..100 are clamped, so 150 gives 255 and −10 gives 0.
        Using brush As New SolidBrush(Color.FromArgb(Math.Max(0, Math.Min(255, alpha * 255 \ 100)), color))
            g.FillRectangle(brush, New Rectangle(location, size))
        End Using
    End Sub

    Public Sub FillShade(ByVal bmp As Bitmap, ByVal location As Point, ByVal size As Size, ByVal color As Color, ByVal alpha As Integer)
        Using g As Graphics = Graphics.FromImage(bmp)
            FillShade(g, location, size, color, alpha)
        End Using
    End Sub

    ''' <summary>FillShade と同じ箱の外枠。</summary>
    Public Sub DrawFrame(ByVal bmp As Bitmap, ByVal location As Point, ByVal size As Size, ByVal color As Color, ByVal penWidth As Integer)
        Using g As Graphics = Graphics.FromImage(bmp), pen As New Pen(color, penWidth)
            ' The − 1 makes the frame cover exactly the pixels FillShade fills for the same
            ' location and size.
            g.DrawRectangle(pen, location.X, location.Y, size.Width - 1, size.Height - 1)
        End Using
    End Sub

    ''' <summary>(0,0) から (right,bottom) までの枠。</summary>
    Public Sub DrawFrame(ByVal g As Graphics, ByVal right As Integer, ByVal bottom As Integer, ByVal penWidth As Integer, ByVal color As Color)
        Using pen As New Pen(color, penWidth)
            ' Width equals right and height equals bottom, so the frame runs through pixel columns
            ' 0 to right inclusive.
            g.DrawRectangle(pen, 0, 0, right, bottom)
        End Using
    End Sub

    ''' <summary>二つの角 (両端を含む) の間の枠。</summary>
    Public Sub DrawFrame(ByVal g As Graphics, ByVal corner1 As Point, ByVal corner2 As Point, ByVal penWidth As Integer, ByVal color As Color)
        Using pen As New Pen(color, penWidth)
            ' Width and height are the differences between the corners, so the pixels of both
            ' corners lie on the frame.
            g.DrawRectangle(pen, corner1.X, corner1.Y, corner2.X - corner1.X, corner2.Y - corner1.Y)
        End Using
    End Sub

    Public Sub FillImage(ByVal bmp As Bitmap, ByVal color As Color)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(color)
        End Using
    End Sub

    ''' <summary>改行をはさんで行を足す。どちらかが空ならもう一方を返す。</summary>
    Public Function AppendLine(ByVal text As String, ByVal line As String) As String
        ' When text is empty the result is line, with Nothing turned into "".
        If String.IsNullOrEmpty(text) Then Return If(line, "")
        If String.IsNullOrEmpty(line) Then Return text
        Return text & vbCrLf & line
    End Function

    ''' <summary>最後の一文字を落とす (区切りの ":" など)。</summary>
    Public Function TrimLastChar(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        ' A one-character string gives "".
        Return s.Substring(0, s.Length - 1)
    End Function

    ''' <summary>first から last まで (last を含む) の写し。データの長さを超える分は切る。</summary>
    Public Function Slice(ByVal data As Byte(), ByVal first As Integer, ByVal last As Integer) As Byte()
        ' last is clipped to the end of the data. If first then exceeds last, including when first
        ' is past the end, the result is an empty array.
        last = Math.Min(last, data.Length - 1)
        If first > last Then Return New Byte() {}
        ' The VB upper bound makes the length last − first + 1. For example, first 2 and last 4
        ' copy 3 bytes.
        Dim result(last - first) As Byte
        Array.Copy(data, first, result, 0, result.Length)
        Return result
    End Function

    ''' <summary>
    ''' 暗号化されたデータの復号。この版の鍵と方式は残っていないので、バイト列をそのまま返す。
    ''' </summary>
    Public Function Decrypt(ByVal data As Byte(), ByVal key As String) As Byte()
        ' key is not read, and the same array instance comes back, not a copy.
        Return data
    End Function
End Module
