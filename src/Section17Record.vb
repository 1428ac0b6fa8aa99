''' <summary>
''' データ第17部の行。行は "ID,文字列"。
''' </summary>
Public Class Section17Record
    Private zId As Integer

    Sub New()

    End Sub

    Public Sub Parse(txの内容 As String)

        Dim mArr() As String = txの内容.Split(","c)
        ' Only the ID is stored; the text after the first comma is split off and dropped.
        zId = CInt(mArr(0))

    End Sub

    ReadOnly Property Id() As Integer
        Get
            Return zId
        End Get
    End Property

End Class
