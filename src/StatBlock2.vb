''' <summary>
''' 冒険者の能力
''' </summary>
Partial Public Class StatBlock2
    ''' <summary>
    ''' Holds fourteen counters, one per StatKind. Serialize and the parsing constructor both handle
    ''' them in StatKind order.
    ''' </summary>
    Private islandIdCounter As Counter
    Private floraFaunaTechnologyCounter As Counter
    Private foodProcessingTechnologyCounter As Counter
    Private mineralTechnologyCounter As Counter
    Private jewelryTechnologyCounter As Counter
    Private metalworkingTechnologyCounter As Counter
    Private floraFaunaAptitudeCounter As Counter
    Private foodProcessingAptitudeCounter As Counter
    Private mineralAptitudeCounter As Counter
    Private jewelryAptitudeCounter As Counter
    Private metalworkingAptitudeCounter As Counter
    Private friendshipCounter As Counter
    Private portLevelCounter As Counter
    Private donationCountCounter As Counter

    ''' <summary>
    ''' 項目
    ''' </summary>
    Public Enum StatKind
        ''' <summary>
        ''' 生命力
        ''' </summary>
        IslandId = 1
        ''' <summary>
        ''' 筋力
        ''' </summary>
        FloraFaunaTechnology = 2
        ''' <summary>
        ''' 耐久力
        ''' </summary>
        FoodProcessingTechnology = 3
        ''' <summary>
        ''' 素早さ
        ''' </summary>
        MineralTechnology = 4
        ''' <summary>
        ''' 知性
        ''' </summary>
        JewelryTechnology = 5
        ''' <summary>
        ''' 魔力
        ''' </summary>
        MetalworkingTechnology = 6
        ''' <summary>
        ''' 魔法抵抗
        ''' </summary>
        FloraFaunaAptitude = 7
        ''' <summary>
        ''' 精神力
        ''' </summary>
        FoodProcessingAptitude = 8
        ''' <summary>
        ''' 命中
        ''' </summary>
        MineralAptitude = 9
        ''' <summary>
        ''' 必殺
        ''' </summary>
        JewelryAptitude = 10
        ''' <summary>
        ''' 身体抵抗
        ''' </summary>
        MetalworkingAptitude = 11
        ''' <summary>
        ''' 発見
        ''' </summary>
        Friendship = 12
        ''' <summary>
        ''' 個性
        ''' </summary>
        PortLevel = 13
        ''' <summary>
        ''' 経験値倍率
        ''' </summary>
        DonationCount = 14
    End Enum

    ''' <summary>
    ''' 能力関数
    ''' </summary>
    Public Function GetStat(ByVal kind As StatKind) As Integer
        ' Values outside 1 to 14 return 0 rather than throwing.
        Dim result As Integer
        Select Case kind
            Case StatKind.IslandId
                result = Me.islandIdCounter.GetValue()
            Case StatKind.FloraFaunaTechnology
                result = Me.floraFaunaTechnologyCounter.GetValue()
            Case StatKind.FoodProcessingTechnology
                result = Me.foodProcessingTechnologyCounter.GetValue()
            Case StatKind.MineralTechnology
                result = Me.mineralTechnologyCounter.GetValue()
            Case StatKind.JewelryTechnology
                result = Me.jewelryTechnologyCounter.GetValue()
            Case StatKind.MetalworkingTechnology
                result = Me.metalworkingTechnologyCounter.GetValue()
            Case StatKind.FloraFaunaAptitude
                result = Me.floraFaunaAptitudeCounter.GetValue()
            Case StatKind.FoodProcessingAptitude
                result = Me.foodProcessingAptitudeCounter.GetValue()
            Case StatKind.MineralAptitude
                result = Me.mineralAptitudeCounter.GetValue()
            Case StatKind.JewelryAptitude
                result = Me.jewelryAptitudeCounter.GetValue()
            Case StatKind.MetalworkingAptitude
                result = Me.metalworkingAptitudeCounter.GetValue()
            Case StatKind.Friendship
                result = Me.friendshipCounter.GetValue()
            Case StatKind.PortLevel
                result = Me.portLevelCounter.GetValue()
            Case StatKind.DonationCount
                result = Me.donationCountCounter.GetValue()
            Case Else
                result = 0
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Each property below reads and writes the same counter that GetStat returns for the matching
    ''' StatKind.
    ''' </summary>
    Public Property IslandId() As Integer
        Get
            Return Me.islandIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            Me.islandIdCounter.SetValue(value)
        End Set
    End Property
    Public Property FloraFaunaTechnology() As Integer
        Get
            Return Me.floraFaunaTechnologyCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            Me.floraFaunaTechnologyCounter.SetValue(value)
        End Set
    End Property
    Public Property FoodProcessingTechnology() As Integer
        Get
            Return Me.foodProcessingTechnologyCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            Me.foodProcessingTechnologyCounter.SetValue(value)
        End Set
    End Property
    Public Property MineralTechnology() As Integer
        Get
            Return Me.mineralTechnologyCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            Me.mineralTechnologyCounter.SetValue(value)
        End Set
    End Property
    Public Property JewelryTechnology() As Integer
        Get
            Return Me.jewelryTechnologyCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            Me.jewelryTechnologyCounter.SetValue(value)
        End Set
    End Property
    Public Property MetalworkingTechnology() As Integer
        Get
            Return Me.metalworkingTechnologyCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            Me.metalworkingTechnologyCounter.SetValue(value)
        End Set
    End Property
    Public Property FloraFaunaAptitude() As Integer
        Get
            Return Me.floraFaunaAptitudeCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            Me.floraFaunaAptitudeCounter.SetValue(value)
        End Set
    End Property
    Public Property FoodProcessingAptitude() As Integer
        Get
            Return Me.foodProcessingAptitudeCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            Me.foodProcessingAptitudeCounter.SetValue(value)
        End Set
    End Property
    Public Property MineralAptitude() As Integer
        Get
            Return Me.mineralAptitudeCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            Me.mineralAptitudeCounter.SetValue(value)
        End Set
    End Property
    Public Property JewelryAptitude() As Integer
        Get
            Return Me.jewelryAptitudeCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            Me.jewelryAptitudeCounter.SetValue(value)
        End Set
    End Property
    Public Property MetalworkingAptitude() As Integer
        Get
            Return Me.metalworkingAptitudeCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            Me.metalworkingAptitudeCounter.SetValue(value)
        End Set
    End Property
    Public Property Friendship() As Integer
        Get
            Return Me.friendshipCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            Me.friendshipCounter.SetValue(value)
        End Set
    End Property
    Public Property PortLevel() As Integer
        Get
            Return Me.portLevelCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            Me.portLevelCounter.SetValue(value)
        End Set
    End Property
    Public Property DonationCount() As Integer
        Get
            Return Me.donationCountCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            Me.donationCountCounter.SetValue(value)
        End Set
    End Property

    Private Sub Initialize(ByRef id As String)
        Me.islandIdCounter = New Counter(id, 0, "")
        Me.floraFaunaTechnologyCounter = New Counter(id, 0, "")
        Me.foodProcessingTechnologyCounter = New Counter(id, 0, "")
        Me.mineralTechnologyCounter = New Counter(id, 0, "")
        Me.jewelryTechnologyCounter = New Counter(id, 0, "")
        Me.metalworkingTechnologyCounter = New Counter(id, 0, "")
        Me.floraFaunaAptitudeCounter = New Counter(id, 0, "")
        Me.foodProcessingAptitudeCounter = New Counter(id, 0, "")
        Me.mineralAptitudeCounter = New Counter(id, 0, "")
        Me.jewelryAptitudeCounter = New Counter(id, 0, "")
        Me.metalworkingAptitudeCounter = New Counter(id, 0, "")
        Me.friendshipCounter = New Counter(id, 0, "")
        Me.portLevelCounter = New Counter(id, 0, "")
        Me.donationCountCounter = New Counter(id, 0, "")
    End Sub

    Public Sub New(ByRef id As String)
        ' Initialize runs here, as it does in the parsing constructor, before any counter is used.
        Me.Initialize(id)
    End Sub

    Public Function Serialize() As String
        ' Holds fourteen values at index StatKind - 1, so DonationCount (14) sits at index 13. They are
        ' joined by ";".
        Dim values(13) As String
        values(0) = Me.islandIdCounter.GetValue()
        values(1) = Me.floraFaunaTechnologyCounter.GetValue()
        values(2) = Me.foodProcessingTechnologyCounter.GetValue()
        values(3) = Me.mineralTechnologyCounter.GetValue()
        values(4) = Me.jewelryTechnologyCounter.GetValue()
        values(5) = Me.metalworkingTechnologyCounter.GetValue()
        values(6) = Me.floraFaunaAptitudeCounter.GetValue()
        values(7) = Me.foodProcessingAptitudeCounter.GetValue()
        values(8) = Me.mineralAptitudeCounter.GetValue()
        values(9) = Me.jewelryAptitudeCounter.GetValue()
        values(10) = Me.metalworkingAptitudeCounter.GetValue()
        values(11) = Me.friendshipCounter.GetValue()
        values(12) = Me.portLevelCounter.GetValue()
        values(13) = Me.donationCountCounter.GetValue()
        Return Join(values, ";")

    End Function
    Public Sub New(ByRef id As String, ByVal data As String)
        ' Needs fourteen ";"-separated integers in the order Serialize writes. Fewer fields throw
        ' IndexOutOfRangeException, and a non-number throws InvalidCastException.
        Dim values() As String = data.Split(";"c)
        ' The id given to Initialize is built from the first field, which is the attack value.
        Me.Initialize("ID" & values(0))
        Me.islandIdCounter.SetValue(CInt(values(0)))
        Me.floraFaunaTechnologyCounter.SetValue(CInt(values(1)))
        Me.foodProcessingTechnologyCounter.SetValue(CInt(values(2)))
        Me.mineralTechnologyCounter.SetValue(CInt(values(3)))
        Me.jewelryTechnologyCounter.SetValue(CInt(values(4)))
        Me.metalworkingTechnologyCounter.SetValue(CInt(values(5)))
        Me.floraFaunaAptitudeCounter.SetValue(CInt(values(6)))
        Me.foodProcessingAptitudeCounter.SetValue(CInt(values(7)))
        Me.mineralAptitudeCounter.SetValue(CInt(values(8)))
        Me.jewelryAptitudeCounter.SetValue(CInt(values(9)))
        Me.metalworkingAptitudeCounter.SetValue(CInt(values(10)))
        Me.friendshipCounter.SetValue(CInt(values(11)))
        Me.portLevelCounter.SetValue(CInt(values(12)))
        Me.donationCountCounter.SetValue(CInt(values(13)))
    End Sub


End Class
