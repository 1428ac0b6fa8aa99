''' <summary>
''' クエスト部位
''' </summary>
Public Class Territory
    ''' <summary>
    ''' A territory read from one comma-separated line. CalculateUpkeep uses its Multiplier.
    ''' RegionKind has no value 2.
    ''' </summary>
    Private mId As Integer  '//アイテムid
    Private mName As String   '//名前
    Private mLevel As Integer  '// 建設費
    Private mCost As Integer  '//維持費
    Private mCapacity As Integer  '//　食料費
    Private mMultiplier As Integer  '//　効果

    ''' <summary>
    ''' 部位種類
    ''' </summary>
    Public Enum RegionKind
        ''' <summary>
        ''' 住居
        ''' </summary>
        Wood = 1
        ''' <summary>
        ''' 漁業・農業
        ''' </summary>
        Stone = 3
        ''' <summary>
        ''' その他
        ''' </summary>
        Iron = 4
        ''' <summary>
        ''' 教育
        ''' </summary>
        Gold = 5
        ''' <summary>
        ''' 迎賓館
        ''' </summary>
        Food = 6
    End Enum
    ''' <summary>
    ''' Needs at least six fields, in the order id, name, level, cost, capacity, multiplier. A
    ''' missing field throws IndexOutOfRangeException and a non-number throws InvalidCastException.
    ''' </summary>
    Public Sub Parse(ByVal cmd As String)
        Dim cmd2() As String = cmd.Split(","c)
        Me.mId = CInt(cmd2(0))
        Me.mName = cmd2(1)
        Me.mLevel = CInt(cmd2(2))
        Me.mCost = CInt(cmd2(3))
        Me.mCapacity = CInt(cmd2(4))
        Me.mMultiplier = CInt(cmd2(5))
    End Sub

    Public ReadOnly Property Id() As Integer
        Get
            Dim j As Integer = Me.mId
            Return j
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Dim j As String = Me.mName
            Return j
        End Get
    End Property
    Public ReadOnly Property Level() As Integer
        Get
            Dim j As Integer = Me.mLevel
            Return j
        End Get
    End Property
    Public ReadOnly Property Cost() As Integer
        Get
            Dim j As Integer = Me.mCost
            Return j
        End Get
    End Property
    Public ReadOnly Property Capacity() As Integer
        Get
            Dim j As Integer = Me.mCapacity
            Return j
        End Get
    End Property
    Public ReadOnly Property Multiplier() As Integer
        Get
            Dim j As Integer = Me.mMultiplier
            Return j
        End Get
    End Property
End Class
