''' <summary>
''' クエスト部位
''' </summary>
Public Class Territory
    ''' <summary>
    ''' A territory read from one comma-separated line. CalculateTradeInValue uses its Price.
    ''' RegionKind has no value 2.
    ''' </summary>
    Private mId As Integer  '//アイテムid
    Private mName As String   '//名前
    Private mPower As Integer  '// 建設費
    Private mCost As Integer  '//維持費
    Private mCapacity As Integer  '//　食料費
    Private mPrice As Integer  '//　効果

    ''' <summary>
    ''' 部位種類
    ''' </summary>
    Public Enum RegionKind
        ''' <summary>
        ''' 住居
        ''' </summary>
        Id = 1
        ''' <summary>
        ''' 漁業・農業
        ''' </summary>
        Power = 3
        ''' <summary>
        ''' その他
        ''' </summary>
        Cost = 4
        ''' <summary>
        ''' 教育
        ''' </summary>
        Capacity = 5
        ''' <summary>
        ''' 迎賓館
        ''' </summary>
        Price = 6
    End Enum
    ''' <summary>
    ''' Needs at least six fields, in the order id, name, level, cost, capacity, multiplier. A
    ''' missing field throws IndexOutOfRangeException and a non-number throws InvalidCastException.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim fields() As String = line.Split(","c)
        Me.mId = CInt(fields(0))
        Me.mName = fields(1)
        Me.mPower = CInt(fields(2))
        Me.mCost = CInt(fields(3))
        Me.mCapacity = CInt(fields(4))
        Me.mPrice = CInt(fields(5))
    End Sub

    Public ReadOnly Property Id() As Integer
        Get
            Return Me.mId
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return Me.mName
        End Get
    End Property
    Public ReadOnly Property Power() As Integer
        Get
            Return Me.mPower
        End Get
    End Property
    Public ReadOnly Property Cost() As Integer
        Get
            Return Me.mCost
        End Get
    End Property
    Public ReadOnly Property Capacity() As Integer
        Get
            Return Me.mCapacity
        End Get
    End Property
    Public ReadOnly Property Price() As Integer
        Get
            Return Me.mPrice
        End Get
    End Property
End Class
