''' <summary>
''' Row を SortKeys のキーの順に比べる (ArrayList.Sort 用)。数値のセルは数として比べる。
''' </summary>
Public Class RowComparer
    Implements IComparer

    Private keys As SortKeys

    Public Sub New(ByVal keys As SortKeys)
        Me.keys = keys
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim a As Row = CType(x, Row)
        Dim b As Row = CType(y, Row)
        ' Keys are tried in order, and the first non-zero result decides; rows equal on every key
        ' give 0.
        For i As Integer = 0 To keys.Count - 1
            Dim c As Integer = CompareCell(a.Cell(keys.Column(i)), b.Cell(keys.Column(i)))
            If keys.Descending(i) Then c = -c
            If c <> 0 Then Return c
        Next
        Return 0
    End Function

    Private Function CompareCell(ByVal a As String, ByVal b As String) As Integer
        ' When both cells are numeric, "9" sorts before "10", where ordinal order would put "10"
        ' first. Mixed pairs such as "9" and "-", and empty cells, fall back to ordinal order.
        If IsNumeric(a) AndAlso IsNumeric(b) Then
            Return CDbl(a).CompareTo(CDbl(b))
        End If
        Return String.CompareOrdinal(a, b)
    End Function
End Class
