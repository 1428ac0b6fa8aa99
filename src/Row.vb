''' <summary>
''' 表の一行 (リストに並べる行、また汎用の記録)。New(上限) で 上限+1 個のセルを持つ。
''' セルの番号は表の列の位置と同じ (チェック列とキー列も数える)。
''' </summary>
Public Class Row
    ''' <summary>
    ''' Holds the text of each cell. colors always has the same length, because the constructor and
    ''' SetCell size both arrays together.
    ''' </summary>
    Private cells() As String
    Private colors() As String

    ''' <summary>
    ''' upper is the highest index, so New(10) gives eleven cells, 0 to 10. A negative value becomes
    ''' 0, which leaves one cell.
    ''' </summary>
    Public Sub New(ByVal upper As Integer)
        If upper < 0 Then upper = 0
        ReDim cells(upper)
        ReDim colors(upper)
        For i As Integer = 0 To upper
            cells(i) = ""
            colors(i) = ""
        Next
    End Sub

    ''' <summary>セルの値 (文字列で保存)。範囲外は空文字。</summary>
    Public Function Cell(ByVal index As Integer) As String
        If index < 0 OrElse index >= cells.Length Then Return ""
        Return cells(index)
    End Function

    ''' <summary>セルに値を入れる。Nothing は空文字。</summary>
    Public Sub SetCell(ByVal index As Integer, ByVal value As Object)
        If index < 0 Then Return
        ' Writing past the end grows both arrays: on a Row(2), SetCell(5, "a") gives length 6,
        ' with cells 3 and 4 set to "".
        If index >= cells.Length Then
            Dim oldLength As Integer = cells.Length
            ReDim Preserve cells(index)
            ReDim Preserve colors(index)
            For i As Integer = oldLength To index
                cells(i) = ""
                colors(i) = ""
            Next
        End If
        If value Is Nothing Then
            cells(index) = ""
        Else
            cells(index) = CStr(value)
        End If
    End Sub

    ''' <summary>セルの文字色 ("ff0000" など。"" で白に戻す)。</summary>
    Public Sub SetColor(ByVal index As Integer, ByVal hex As String)
        ' Unlike SetCell, this never grows the arrays; an index past the last cell is ignored.
        If index < 0 OrElse index >= colors.Length Then Return
        colors(index) = If(hex, "")
    End Sub

    ''' <summary>セルの文字色。色が付いていなければ既定の色。</summary>
    Public Function CellColor(ByVal index As Integer, ByVal defaultColor As Color) As Color
        If index < 0 OrElse index >= colors.Length Then Return defaultColor
        ' "#FF0000" and " ff0000 " both reduce to "ff0000".
        Dim hex As String = colors(index).Trim().TrimStart("#"c)
        If hex = "" Then Return defaultColor
        Try
            Dim v As Integer = Convert.ToInt32(hex, 16)
            ' "ff0000" parses to 16711680, giving red 255, green 0, blue 0. Alpha is always 255,
            ' so the top byte of an eight-digit value is dropped.
            Return Color.FromArgb(255, (v >> 16) And &HFF, (v >> 8) And &HFF, v And &HFF)
        Catch ex As Exception
            ' Non-hex text such as "red", or more than eight digits, makes Convert.ToInt32 throw,
            ' and the default color is used.
            Return defaultColor
        End Try
    End Function
End Class
