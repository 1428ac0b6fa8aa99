''' <summary>
''' Holds one ship row read from comma-separated text. Fields are set only by ParseShip and exposed
''' read-only.
''' </summary>
Public Class ShipRecord
    Private mId As Integer
    Private mName As String
    Private mHull As Integer
    Private mSails As Integer
    Private mCannons As Integer
    Private mCrew As Integer
    Private mCargo As Integer
    Private mSpeed As Integer
    Private mDurability As Integer
    Private mFuel As Integer
    Private mReserve As Integer

    ''' <summary>
    ''' Expects at least 11 fields, index 0 to 10, and is read as ParseIsland is. Too few fields
    ''' throw IndexOutOfRangeException, and non-numeric text throws InvalidCastException. Fields
    ''' assigned before a failure keep their new values.
    ''' </summary>
    Public Sub ParseShip(line As String)
        Dim items() As String = line.Split(","c)

        mId = CInt(items(0))
        mName = items(1)
        mHull = CInt(items(2))
        mSails = CInt(items(3))
        mCannons = CInt(items(4))
        mCrew = CInt(items(5))
        mCargo = CInt(items(6))
        mSpeed = CInt(items(7))
        mDurability = CInt(items(8))
        mFuel = CInt(items(9))
        mReserve = CInt(items(10))
    End Sub


    Enum ShipField
        Name = 1
        Hull = 3
        Sails = 4
        Cannons = 5
        Crew = 6
        Cargo = 7
        Speed = 8
        Durability = 9
        Fuel = 10
        Reserve = 11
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

    Public ReadOnly Property Hull As Integer
        Get
            Return mHull
        End Get
    End Property

    Public ReadOnly Property Sails As Integer
        Get
            Return mSails
        End Get
    End Property

    Public ReadOnly Property Cannons As Integer
        Get
            Return mCannons
        End Get
    End Property

    Public ReadOnly Property Crew As Integer
        Get
            Return mCrew
        End Get
    End Property

    Public ReadOnly Property Cargo As Integer
        Get
            Return mCargo
        End Get
    End Property

    Public ReadOnly Property Speed As Integer
        Get
            Return mSpeed
        End Get
    End Property

    Public ReadOnly Property Durability As Integer
        Get
            Return mDurability
        End Get
    End Property

    Public ReadOnly Property Fuel As Integer
        Get
            Return mFuel
        End Get
    End Property

    Public ReadOnly Property Reserve As Integer
        Get
            Return mReserve
        End Get
    End Property
End Class
