''' <summary>
''' Holds one ship row read from comma-separated text. Fields are set only by Parse and exposed
''' read-only.
''' </summary>
Public Class ShipRecord
    Private mId As Integer
    Private mName As String
    Private mPower As Integer
    Private mAccuracy As Integer
    Private mWeight As Integer
    Private mSlotCount As Integer
    Private mBasePrice As Integer
    Private mCategory As Integer
    Private mRank As Integer
    Private mFuel As Integer
    Private mReserve As Integer

    ''' <summary>
    ''' Expects at least 11 fields, index 0 to 10, and is read as Parse is. Too few fields
    ''' throw IndexOutOfRangeException, and non-numeric text throws InvalidCastException. Fields
    ''' assigned before a failure keep their new values.
    ''' </summary>
    Public Sub Parse(line As String)
        Dim items() As String = line.Split(","c)

        mId = CInt(items(0))
        mName = items(1)
        mPower = CInt(items(2))
        mAccuracy = CInt(items(3))
        mWeight = CInt(items(4))
        mSlotCount = CInt(items(5))
        mBasePrice = CInt(items(6))
        mCategory = CInt(items(7))
        mRank = CInt(items(8))
        mFuel = CInt(items(9))
        mReserve = CInt(items(10))
    End Sub


    Enum ShipField
        Name = 1
        Power = 3
        Accuracy = 4
        Weight = 5
        SlotCount = 6
        BasePrice = 7
        Category = 8
        Rank = 9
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

    Public ReadOnly Property Power As Integer
        Get
            Return mPower
        End Get
    End Property

    Public ReadOnly Property Accuracy As Integer
        Get
            Return mAccuracy
        End Get
    End Property

    Public ReadOnly Property Weight As Integer
        Get
            Return mWeight
        End Get
    End Property

    Public ReadOnly Property SlotCount As Integer
        Get
            Return mSlotCount
        End Get
    End Property

    Public ReadOnly Property BasePrice As Integer
        Get
            Return mBasePrice
        End Get
    End Property

    Public ReadOnly Property Category As Integer
        Get
            Return mCategory
        End Get
    End Property

    Public ReadOnly Property Rank As Integer
        Get
            Return mRank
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
