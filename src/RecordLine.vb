''' <summary>
''' Parses one comma-separated line of seven columns (an integer ID, a text name and five integers)
''' and serves them as read-only properties and through a tag-based ReadValue.
''' </summary>
Public Class RecordLine
    Private 設定対象タグ As Integer
    Private テキスト As String
    Private 発生条件タグ As Integer
    Private アイテムタグ As Integer
    Private スキルタグ As Integer
    Private 対象別ID As Integer
    Private 対象スキルID As Integer
    ''' <summary>
    ''' Each value is its column's zero-based position plus one, so HitPoints = 3 reads column 2. The text
    ''' column has no entry.
    ''' </summary>
    Public Enum LineField
        Id = 1
        HitPoints = 3
        Attack = 4
        Evasion = 5
        Max = 6
        SizeClass = 7
    End Enum
    Public Sub Parse(保存データ As String)
        ' Each string converts implicitly to Integer, except column 1, which stays text. A
        ' non-numeric number column throws InvalidCastException, fewer than seven columns throws
        ' IndexOutOfRangeException, and extra columns are ignored.
        Dim 分解済みデータ As String()

        分解済みデータ = 保存データ.Split(","c)
        設定対象タグ = 分解済みデータ(0)
        テキスト = 分解済みデータ(1)
        発生条件タグ = 分解済みデータ(2)
        アイテムタグ = 分解済みデータ(3)
        スキルタグ = 分解済みデータ(4)
        対象別ID = 分解済みデータ(5)
        対象スキルID = 分解済みデータ(6)
    End Sub
    Public ReadOnly Property Id() As Integer
        Get
            Return 設定対象タグ
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return テキスト
        End Get
    End Property
    Public ReadOnly Property HitPoints() As Integer
        Get
            Return 発生条件タグ
        End Get
    End Property
    Public ReadOnly Property Attack() As Integer
        Get
            Return アイテムタグ
        End Get
    End Property
    Public ReadOnly Property Evasion() As Integer
        Get
            Return スキルタグ
        End Get
    End Property
    Public ReadOnly Property Max() As Integer
        Get
            Return 対象別ID
        End Get
    End Property
    Public ReadOnly Property SizeClass() As Integer
        Get
            Return 対象スキルID
        End Get
    End Property
    Public Function ReadValue(タグ As LineField) As Integer
        Dim 結果値 As Integer = 0

        ' The result starts at 0 and stays there when no Case matches, so tag 2 and values past 7
        ' return 0. LineField.Max (6) returns 対象別ID from column 5, so "3,Name,10,4,2,8,1" gives 8.
        Select Case タグ
            Case LineField.Id
                結果値 = 設定対象タグ
            Case LineField.HitPoints
                結果値 = 発生条件タグ
            Case LineField.Attack
                結果値 = アイテムタグ
            Case LineField.Evasion
                結果値 = スキルタグ
            Case LineField.Max
                結果値 = 対象別ID
            Case LineField.SizeClass
                結果値 = 対象スキルID
        End Select

        Return 結果値
    End Function
End Class
