''' <summary>
''' Parses one comma-separated line of three columns into an integer, a text and a Boolean, served
''' read-only as Number, Text and TargetsItem.
''' </summary>
Public Class FlagRecord
    Private 設定対象タグ As Integer
    Private テキスト As String
    Private 追加可能 As Boolean
    Public Enum Kind
        Primary = 1
    End Enum
    Public Sub Parse(保存データ As String)
        ' The third column converts implicitly to Boolean, so "True", "False" or a number are
        ' accepted, with zero meaning False.
        Dim 分解済みデータ As String()
        分解済みデータ = 保存データ.Split(","c)
        設定対象タグ = 分解済みデータ(0)
        テキスト = 分解済みデータ(1)
        追加可能 = 分解済みデータ(2)
    End Sub
    Public ReadOnly Property Number() As Integer
        Get
            Return 設定対象タグ
        End Get
    End Property
    Public ReadOnly Property Text() As String
        Get
            Return テキスト
        End Get
    End Property
    Public ReadOnly Property TargetsItem() As Boolean
        Get
            Return 追加可能
        End Get
    End Property

End Class
