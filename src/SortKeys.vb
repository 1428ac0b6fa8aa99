''' <summary>
''' RowComparer に渡す並べ替えのキー (セルの番号) の並び。
''' 同じ列をもう一度 AddKey すると、その列は大きい順になる。
''' </summary>
Public Class SortKeys
    ''' <summary>
    ''' Column numbers in the order they were first added. Index i here pairs with index i in
    ''' keyDescending, so both lists always grow together.
    ''' </summary>
    Private keyColumns As New List(Of Integer)
    Private keyDescending As New List(Of Boolean)

    ''' <summary>並べ替えのキーを足す。初めての列は小さい順、二度目で大きい順。</summary>
    Public Sub AddKey(ByVal column As Integer)
        ' A repeated column keeps its original position and only flips to descending. A third
        ' AddKey of the same column leaves it descending.
        Dim at As Integer = keyColumns.IndexOf(column)
        If at >= 0 Then
            keyDescending(at) = True
        Else
            keyColumns.Add(column)
            keyDescending.Add(False)
        End If
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return keyColumns.Count
        End Get
    End Property

    Public Function Column(ByVal index As Integer) As Integer
        Return keyColumns(index)
    End Function

    Public Function Descending(ByVal index As Integer) As Boolean
        Return keyDescending(index)
    End Function
End Class
