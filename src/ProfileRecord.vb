''' <summary>
''' Holds one comma-separated record: an integer, one text value, then thirteen more integers.
''' Until Parse runs, the numbers are 0 and Name is Nothing.
''' </summary>
Public Class ProfileRecord
#Region "ヘッー"

    ''' <summary>
    ''' The fields hold the fifteen comma-separated parts of a line in order, and only pName is
    ''' text.
    ''' </summary>
    Private pId As Integer

    Private pName As String

    Private pSizeClass As Integer
    Private pPrice As Integer
    Private pMaxDurability As Integer
    Private pRequiredCrew As Integer
    Private pMaxCannons As Integer
    Private pHandling As Integer
    Private pSpeed As Integer
    Private pMaxRooms As Integer
    Private pFoodPerRoom As Integer
    Private pCrewPerRoom As Integer
    Private pCargoPerRoom As Integer
    Private pShotsPerRoom As Integer
    Private pRequiredSkill As Integer

#End Region

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Fills every field from one line and may be called again to overwrite all values. It needs at
    ''' least 15 comma-separated parts and ignores any beyond that. A missing part raises an
    ''' IndexOutOfRangeException, and a part CInt can't convert raises an InvalidCastException.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String = line.Split(","c)
        pId = CInt(parts(0))
        ' The name is taken as-is and can't contain a comma, since a comma inside it would shift
        ' every later part by one.
        pName = parts(1)
        ' Fields are assigned one at a time. If a conversion fails here or further down, the
        ' fields already set keep their new values and the rest keep their earlier ones.
        pSizeClass = CInt(parts(2))
        pPrice = CInt(parts(3))
        pMaxDurability = CInt(parts(4))
        pRequiredCrew = CInt(parts(5))
        pMaxCannons = CInt(parts(6))
        pHandling = CInt(parts(7))
        pSpeed = CInt(parts(8))
        pMaxRooms = CInt(parts(9))
        pFoodPerRoom = CInt(parts(10))
        pCrewPerRoom = CInt(parts(11))
        pCargoPerRoom = CInt(parts(12))
        pShotsPerRoom = CInt(parts(13))
        pRequiredSkill = CInt(parts(14))
    End Sub

    Public ReadOnly Property Id() As Integer
        Get
            Return pId
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return pName
        End Get
    End Property

    Public ReadOnly Property SizeClass() As Integer
        Get
            Return pSizeClass
        End Get
    End Property

    Public ReadOnly Property Price() As Integer
        Get
            Return pPrice
        End Get
    End Property

    Public ReadOnly Property MaxDurability() As Integer
        Get
            Return pMaxDurability
        End Get
    End Property

    Public ReadOnly Property RequiredCrew() As Integer
        Get
            Return pRequiredCrew
        End Get
    End Property

    Public ReadOnly Property MaxCannons() As Integer
        Get
            Return pMaxCannons
        End Get
    End Property

    Public ReadOnly Property Handling() As Integer
        Get
            Return pHandling
        End Get
    End Property

    Public ReadOnly Property Speed() As Integer
        Get
            Return pSpeed
        End Get
    End Property

    Public ReadOnly Property MaxRooms() As Integer
        Get
            Return pMaxRooms
        End Get
    End Property

    Public ReadOnly Property FoodPerRoom() As Integer
        Get
            Return pFoodPerRoom
        End Get
    End Property

    Public ReadOnly Property CrewPerRoom() As Integer
        Get
            Return pCrewPerRoom
        End Get
    End Property

    Public ReadOnly Property CargoPerRoom() As Integer
        Get
            Return pCargoPerRoom
        End Get
    End Property

    Public ReadOnly Property ShotsPerRoom() As Integer
        Get
            Return pShotsPerRoom
        End Get
    End Property

    Public ReadOnly Property RequiredSkill() As Integer
        Get
            Return pRequiredSkill
        End Get
    End Property

    ''' <summary>
    ''' Each value is the 1-based position of its field in a parsed line, so the part index is the
    ''' value minus 1; for example, Price = 4 is parts(3). Position 2 is the text name, which is why
    ''' no member has the value 2.
    ''' </summary>
    Public Enum RecordTag As Integer
        Id = 1
        SizeClass = 3
        Price = 4
        MaxDurability = 5
        RequiredCrew = 6
        MaxCannons = 7
        Handling = 8
        Speed = 9
        MaxRooms = 10
        FoodPerRoom = 11
        CrewPerRoom = 12
        CargoPerRoom = 13
        ShotsPerRoom = 14
        RequiredSkill = 15
    End Enum

End Class
