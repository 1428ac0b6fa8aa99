''' <summary>
''' Holds one island row read from comma-separated text. Fields are set only by ParseIsland and
''' exposed read-only.
''' </summary>
Public Class IslandRecord
    Private mId As Integer
    Private mName As String
    Private mRank As Integer
    Private mPopulation As Integer
    Private mWealth As Integer
    Private mDefense As Integer
    Private mMorale As Integer
    Private mFame As Integer
    Private mTax As Integer
    Private mSupply As Integer
    Private mDemand As Integer
    Private mRations As Integer
    Private mShipyards As Integer
    Private mTaverns As Integer
    Private mMarkets As Integer
    Private mGuards As Integer
    Private mDocks As Integer
    Private mWharves As Integer
    Private mWarehouses As Integer
    Private mTemples As Integer
    Private mForts As Integer


    ''' <summary>
    ''' Expects at least 21 fields in a fixed order, index 0 to 20. Fewer fields throw
    ''' IndexOutOfRangeException, and extra fields are ignored. A failure partway leaves the fields
    ''' before the bad column already overwritten with the new values.
    ''' </summary>
    Public Sub ParseIsland(line As String)
        ' Quoting is not handled, so a comma inside the name shifts every later column by one.
        Dim items() As String = line.Split(","c)

        ' CInt throws InvalidCastException on empty or non-numeric text. It rounds fractions to
        ' even, so "2.5" becomes 2 and "3.5" becomes 4.
        mId = CInt(items(0))
        mName = items(1)
        mRank = CInt(items(2))
        mPopulation = CInt(items(3))
        mWealth = CInt(items(4))
        mDefense = CInt(items(5))
        mMorale = CInt(items(6))
        mFame = CInt(items(7))
        mTax = CInt(items(8))
        mSupply = CInt(items(9))
        mDemand = CInt(items(10))
        mRations = CInt(items(11))
        mShipyards = CInt(items(12))
        mTaverns = CInt(items(13))
        mMarkets = CInt(items(14))
        mGuards = CInt(items(15))
        mDocks = CInt(items(16))
        mWharves = CInt(items(17))
        mWarehouses = CInt(items(18))
        mTemples = CInt(items(19))
        mForts = CInt(items(20))
    End Sub


    ''' <summary>
    ''' Name through Forts equal the split index that ParseIsland reads each field from. Index 2,
    ''' Rank, has no member here.
    ''' </summary>
    Enum IslandField
        Name = 1
        Population = 3
        Wealth = 4
        Defense = 5
        Morale = 6
        Fame = 7
        Tax = 8
        Supply = 9
        Demand = 10

        Rations = 11
        Shipyards = 12
        Taverns = 13
        Markets = 14
        Guards = 15
        Docks = 16
        Wharves = 17
        Warehouses = 18
        Temples = 19
        Forts = 20
        Reserve = 21
    End Enum

    Public ReadOnly Property Id As Integer
        Get
            Return mId
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return mName
        End Get
    End Property

    Public ReadOnly Property Rank As Integer
        Get
            Return mRank
        End Get
    End Property

    Public ReadOnly Property Population As Integer
        Get
            Return mPopulation
        End Get
    End Property

    Public ReadOnly Property Wealth As Integer
        Get
            Return mWealth
        End Get
    End Property

    Public ReadOnly Property Defense As Integer
        Get
            Return mDefense
        End Get
    End Property

    Public ReadOnly Property Morale As Integer
        Get
            Return mMorale
        End Get
    End Property

    Public ReadOnly Property Fame As Integer
        Get
            Return mFame
        End Get
    End Property

    Public ReadOnly Property Tax As Integer
        Get
            Return mTax
        End Get
    End Property

    Public ReadOnly Property Supply As Integer
        Get
            Return mSupply
        End Get
    End Property

    Public ReadOnly Property Demand As Integer
        Get
            Return mDemand
        End Get
    End Property

    Public ReadOnly Property Rations As Integer
        Get
            Return mRations
        End Get
    End Property

    Public ReadOnly Property Shipyards As Integer
        Get
            Return mShipyards
        End Get
    End Property

    Public ReadOnly Property Taverns As Integer
        Get
            Return mTaverns
        End Get
    End Property

    Public ReadOnly Property Markets As Integer
        Get
            Return mMarkets
        End Get
    End Property

    Public ReadOnly Property Guards As Integer
        Get
            Return mGuards
        End Get
    End Property

    Public ReadOnly Property Docks As Integer
        Get
            Return mDocks
        End Get
    End Property

    Public ReadOnly Property Wharves As Integer
        Get
            Return mWharves
        End Get
    End Property

    Public ReadOnly Property Warehouses As Integer
        Get
            Return mWarehouses
        End Get
    End Property

    Public ReadOnly Property Temples As Integer
        Get
            Return mTemples
        End Get
    End Property

    Public ReadOnly Property Forts As Integer
        Get
            Return mForts
        End Get
    End Property
End Class
