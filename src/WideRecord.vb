''' <summary>
''' Parses one comma-separated line of twelve columns (an integer ID, a title text and ten integers)
''' into fields served by read-only properties.
''' </summary>
Public Class WideRecord
    Private 設定対象タグ As Integer
    Private テキスト As String
    Private LP増加量 As Integer
    Private MP増加量 As Integer
    Private 力増加量 As Integer
    Private 知恵増加量 As Integer
    Private 素早さ増加量 As Integer
    Private 器用さ増加量 As Integer
    Private 幸運増加量 As Integer
    Private LV上昇量 As Integer
    Private 雇用可能数 As Integer
    Private 魔人レベル上昇量 As Integer
    ''' <summary>
    ''' Each value is its column's zero-based position plus one, so ShieldFactor = 3 while the ShieldFactor
    ''' property reads column 2. The title column has no entry.
    ''' </summary>
    Public Enum WideField
        Id = 1
        ShieldFactor = 3
        Attack = 4
        Speed = 5
        MagicDefense = 6
        Defense = 7
        Column7 = 8
        ResistedCategory = 9
        Column9 = 10
        Rank = 11
        ''' <summary>
        ''' SkillId (12) corresponds to column 11, the last one Parse reads.
        ''' </summary>
        SkillId = 12
    End Enum
    Public Sub Parse(保存データ As String)
        ' Assigns by position, with implicit Integer conversion for every column except 1. A
        ' non-numeric value throws InvalidCastException, fewer than twelve columns throws
        ' IndexOutOfRangeException after earlier fields are overwritten, and extras are ignored.
        Dim 分解済みデータ As String()

        分解済みデータ = 保存データ.Split(","c)
        設定対象タグ = 分解済みデータ(0)
        テキスト = 分解済みデータ(1)
        ' Columns 2 to 11 map in order onto ShieldFactor through SkillId. For
        ' "9,Title,5,3,4,2,6,0,1,0,2,7", ShieldFactor is 5, Attack is 3 and SkillId is 7.
        LP増加量 = 分解済みデータ(2)
        MP増加量 = 分解済みデータ(3)
        力増加量 = 分解済みデータ(4)
        知恵増加量 = 分解済みデータ(5)
        素早さ増加量 = 分解済みデータ(6)
        器用さ増加量 = 分解済みデータ(7)
        幸運増加量 = 分解済みデータ(8)
        ' LV上昇量 feeds Column9 and 雇用可能数 feeds Rank, so the property names do not follow the field
        ' names.
        LV上昇量 = 分解済みデータ(9)
        雇用可能数 = 分解済みデータ(10)
        魔人レベル上昇量 = 分解済みデータ(11)
    End Sub
    ''' <summary>
    ''' Until Parse runs, every integer property reads 0 and Title reads Nothing.
    ''' </summary>
    Public ReadOnly Property Id() As Integer
        Get
            Return 設定対象タグ
        End Get
    End Property
    Public ReadOnly Property Title() As String
        Get
            Return テキスト
        End Get
    End Property
    Public ReadOnly Property ShieldFactor() As Integer
        Get
            Return LP増加量
        End Get
    End Property
    Public ReadOnly Property Attack() As Integer
        Get
            Return MP増加量
        End Get
    End Property
    Public ReadOnly Property Speed() As Integer
        Get
            Return 力増加量
        End Get
    End Property
    Public ReadOnly Property MagicDefense() As Integer
        Get
            Return 知恵増加量
        End Get
    End Property
    Public ReadOnly Property Defense() As Integer
        Get
            Return 素早さ増加量
        End Get
    End Property
    Public ReadOnly Property Column7() As Integer
        Get
            Return 器用さ増加量
        End Get
    End Property
    Public ReadOnly Property ResistedCategory() As Integer
        Get
            Return 幸運増加量
        End Get
    End Property
    Public ReadOnly Property Column9() As Integer
        Get
            Return LV上昇量
        End Get
    End Property
    Public ReadOnly Property Rank() As Integer
        Get
            Return 雇用可能数
        End Get
    End Property
    Public ReadOnly Property SkillId() As Integer
        Get
            Return 魔人レベル上昇量
        End Get
    End Property
End Class
