''' <summary>
''' Parses a two-column comma-separated line into an integer Number and a text, with a tag reader
''' for the number.
''' </summary>
Public Class TextRecord
    Private 上級職ID As Integer
    Private 上級職ParamID As String
    Public Enum Toggle
        Number = 1
    End Enum
    Public Sub Parse(保存データ As String)
        ' Column 0 converts implicitly to Integer. With no comma the line throws
        ' IndexOutOfRangeException, and anything after a second comma is dropped.
        Dim 分解済みデータ As String()
        分解済みデータ = 保存データ.Split(","c)
        上級職ID = 分解済みデータ(0)
        上級職ParamID = 分解済みデータ(1)
    End Sub
    Public ReadOnly Property Number() As Integer
        Get
            Return 上級職ID
        End Get
    End Property
    Public ReadOnly Property Text() As String
        Get
            Return 上級職ParamID
        End Get
    End Property
    ''' <summary>
    ''' Only Toggle.Number is mapped, and other values return 0.
    ''' </summary>
    Public Function ReadNumber(タグ As Toggle) As Integer
        Dim 結果値 As Integer = 0

        Select Case タグ
            Case Toggle.Number
                結果値 = 上級職ID
        End Select

        Return 結果値
    End Function
End Class
