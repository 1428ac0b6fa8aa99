''' <summary>
''' Parses a two-column comma-separated line into an integer Number and a text, with a tag reader
''' for the number.
''' </summary>
Public Class ShortRecord
    Private 設定対象タグ As Integer
    Private 発生条件タグ As String
    Public Enum Flag
        Number = 1
    End Enum
    Public Sub Parse(保存データ As String)
        ' Column 0 converts implicitly to Integer. A line with no comma throws
        ' IndexOutOfRangeException, and text after a second comma is dropped.
        Dim 分解済みデータ As String()
        分解済みデータ = 保存データ.Split(","c)
        設定対象タグ = 分解済みデータ(0)
        発生条件タグ = 分解済みデータ(1)
    End Sub
    Public ReadOnly Property Number() As Integer
        Get
            Return 設定対象タグ
        End Get
    End Property
    Public ReadOnly Property Text() As String
        Get
            Return 発生条件タグ
        End Get
    End Property
    ''' <summary>
    ''' Only Flag.Number is mapped, and any other value returns 0.
    ''' </summary>
    Public Function ReadNumber(タグ As Flag) As Integer
        Dim 結果値 As Integer = 0

        Select Case タグ
            Case Flag.Number
                結果値 = 設定対象タグ
        End Select

        Return 結果値
    End Function
End Class
