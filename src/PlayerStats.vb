''' <summary>
''' Keeps one player's ship state as eighteen Counter objects plus a plain name string, and exposes
''' each as an Integer or Boolean property that converts values on the way in and out. Both
''' constructors run InitializeCounters first, so the counters exist before any property, ReadSlot
''' or Serialize touches them. The second constructor then loads values from a semicolon-joined
''' string laid out as Serialize writes it. ReadSlot gives numeric access by StatKind for code that
''' picks a stat at run time. The six room flags are counters that the Has* setters fill with 1 or 0
''' and the getters read back as Booleans.
''' </summary>
Public Class PlayerStats

    ''' <summary>
    ''' Each numeric stat sits in its own Counter, and the Integer getters pass its value through
    ''' CInt, so a stored value outside the Integer range raises an OverflowException when read.
    ''' </summary>
    Private pShipTypeId As Counter
    Private pCannonId As Counter
    Private pFoodRooms As Counter
    Private pCrewRooms As Counter
    Private pCargoRooms As Counter
    Private pShotRooms As Counter
    Private pCrew As Counter
    Private pInjuredCrew As Counter
    Private pDiscontent As Counter
    Private pDurability As Counter
    ''' <summary>
    ''' These six counters act as flags: the Has* setters store 1 or 0, and the getters treat
    ''' exactly 1 as True.
    ''' </summary>
    Private pGalley As Counter
    Private pInfirmary As Counter
    Private pRecreationRoom As Counter
    Private pPowderRoom As Counter
    Private pWorkshop As Counter
    Private pMaterialRoom As Counter
    ''' <summary>
    ''' This is the only field not held in a Counter. InitializeCounters leaves it alone, so it
    ''' stays Nothing after the one-argument constructor until ShipName is set.
    ''' </summary>
    Private pShipName As String
    Private pCannons As Counter
    Private pShots As Counter

    ''' <summary>
    ''' Looks up a stat by its StatKind number so callers can choose the stat at run time. Flags
    ''' come back as their raw counter value rather than as Booleans, and ShipName has no StatKind,
    ''' so it can't be read here.
    ''' </summary>
    Public Function ReadSlot(ByVal kind As StatKind) As Integer
        Dim result As Integer
        Select Case kind
            Case StatKind.ShipTypeId
                result = CInt(pShipTypeId.GetValue())
            Case StatKind.CannonId
                result = CInt(pCannonId.GetValue())
            Case StatKind.FoodRooms
                result = CInt(pFoodRooms.GetValue())
            Case StatKind.CrewRooms
                result = CInt(pCrewRooms.GetValue())
            Case StatKind.CargoRooms
                result = CInt(pCargoRooms.GetValue())
            Case StatKind.ShotRooms
                result = CInt(pShotRooms.GetValue())
            Case StatKind.Crew
                result = CInt(pCrew.GetValue())
            Case StatKind.InjuredCrew
                result = CInt(pInjuredCrew.GetValue())
            Case StatKind.Discontent
                result = CInt(pDiscontent.GetValue())
            Case StatKind.Durability
                result = CInt(pDurability.GetValue())
            Case StatKind.Galley
                result = CInt(pGalley.GetValue())
            Case StatKind.Infirmary
                result = CInt(pInfirmary.GetValue())
            Case StatKind.RecreationRoom
                result = CInt(pRecreationRoom.GetValue())
            Case StatKind.PowderRoom
                result = CInt(pPowderRoom.GetValue())
            Case StatKind.Workshop
                result = CInt(pWorkshop.GetValue())
            Case StatKind.MaterialRoom
                result = CInt(pMaterialRoom.GetValue())
            Case StatKind.Cannons
                result = CInt(pCannons.GetValue())
            Case StatKind.Shots
                result = CInt(pShots.GetValue())
            ' A number outside 1 to 18, such as a StatKind cast from 0 or 19, yields 0 rather than
            ' an error, so a 0 result can't tell an unknown slot from a stat that holds 0.
            Case Else
                result = 0
        End Select
        Return result
    End Function

    Public Property ShipTypeId() As Integer
        Get
            Return CInt(pShipTypeId.GetValue())
        End Get
        Set(ByVal value As Integer)
            pShipTypeId.SetValue(value)
        End Set
    End Property

    Public Property CannonId() As Integer
        Get
            Return CInt(pCannonId.GetValue())
        End Get
        Set(ByVal value As Integer)
            pCannonId.SetValue(value)
        End Set
    End Property

    Public Property FoodRooms() As Integer
        Get
            Return CInt(pFoodRooms.GetValue())
        End Get
        Set(ByVal value As Integer)
            pFoodRooms.SetValue(value)
        End Set
    End Property

    Public Property CrewRooms() As Integer
        Get
            Return CInt(pCrewRooms.GetValue())
        End Get
        Set(ByVal value As Integer)
            pCrewRooms.SetValue(value)
        End Set
    End Property

    Public Property CargoRooms() As Integer
        Get
            Return CInt(pCargoRooms.GetValue())
        End Get
        Set(ByVal value As Integer)
            pCargoRooms.SetValue(value)
        End Set
    End Property

    Public Property ShotRooms() As Integer
        Get
            Return CInt(pShotRooms.GetValue())
        End Get
        Set(ByVal value As Integer)
            pShotRooms.SetValue(value)
        End Set
    End Property

    Public Property Crew() As Integer
        Get
            Return CInt(pCrew.GetValue())
        End Get
        Set(ByVal value As Integer)
            pCrew.SetValue(value)
        End Set
    End Property

    Public Property InjuredCrew() As Integer
        Get
            Return CInt(pInjuredCrew.GetValue())
        End Get
        Set(ByVal value As Integer)
            pInjuredCrew.SetValue(value)
        End Set
    End Property

    Public Property Discontent() As Integer
        Get
            Return CInt(pDiscontent.GetValue())
        End Get
        Set(ByVal value As Integer)
            pDiscontent.SetValue(value)
        End Set
    End Property

    Public Property Durability() As Integer
        Get
            Return CInt(pDurability.GetValue())
        End Get
        Set(ByVal value As Integer)
            pDurability.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' The getter compares against exactly 1, so a counter holding 2 reads as False. The parsing
    ''' constructor can load such a value from saved text, while this setter only writes 1 or 0.
    ''' </summary>
    Public Property HasGalley() As Boolean
        Get
            If pGalley.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                pGalley.SetValue(1L)
            Else
                pGalley.SetValue(0L)
            End If
        End Set
    End Property

    Public Property HasInfirmary() As Boolean
        Get
            If pInfirmary.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                pInfirmary.SetValue(1L)
            Else
                pInfirmary.SetValue(0L)
            End If
        End Set
    End Property

    Public Property HasRecreationRoom() As Boolean
        Get
            If pRecreationRoom.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                pRecreationRoom.SetValue(1L)
            Else
                pRecreationRoom.SetValue(0L)
            End If
        End Set
    End Property

    Public Property HasPowderRoom() As Boolean
        Get
            If pPowderRoom.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                pPowderRoom.SetValue(1L)
            Else
                pPowderRoom.SetValue(0L)
            End If
        End Set
    End Property

    Public Property HasWorkshop() As Boolean
        Get
            If pWorkshop.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                pWorkshop.SetValue(1L)
            Else
                pWorkshop.SetValue(0L)
            End If
        End Set
    End Property

    Public Property HasMaterialRoom() As Boolean
        Get
            If pMaterialRoom.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                pMaterialRoom.SetValue(1L)
            Else
                pMaterialRoom.SetValue(0L)
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is a plain string with no conversion, and whatever is assigned, including Nothing, goes
    ''' as-is into field 17 in Serialize.
    ''' </summary>
    Public Property ShipName() As String
        Get
            Return pShipName
        End Get
        Set(ByVal value As String)
            pShipName = value
        End Set
    End Property

    Public Property Cannons() As Integer
        Get
            Return CInt(pCannons.GetValue())
        End Get
        Set(ByVal value As Integer)
            pCannons.SetValue(value)
        End Set
    End Property

    Public Property Shots() As Integer
        Get
            Return CInt(pShots.GetValue())
        End Get
        Set(ByVal value As Integer)
            pShots.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Builds all eighteen counters from the same source and the same extra arguments. Both
    ''' constructors call this before anything else, because every counter-backed property
    ''' dereferences its counter and would fail on Nothing.
    ''' </summary>
    Private Sub InitializeCounters(ByRef source As String)
        pShipTypeId = New Counter(source, 0L, "")
        pCannonId = New Counter(source, 0L, "")
        pFoodRooms = New Counter(source, 0L, "")
        pCrewRooms = New Counter(source, 0L, "")
        pCargoRooms = New Counter(source, 0L, "")
        pShotRooms = New Counter(source, 0L, "")
        pCrew = New Counter(source, 0L, "")
        pInjuredCrew = New Counter(source, 0L, "")
        pDiscontent = New Counter(source, 0L, "")
        pDurability = New Counter(source, 0L, "")
        pGalley = New Counter(source, 0L, "")
        pInfirmary = New Counter(source, 0L, "")
        pRecreationRoom = New Counter(source, 0L, "")
        pPowderRoom = New Counter(source, 0L, "")
        pWorkshop = New Counter(source, 0L, "")
        pMaterialRoom = New Counter(source, 0L, "")
        pCannons = New Counter(source, 0L, "")
        pShots = New Counter(source, 0L, "")
        ' Only pDiscontent gets this setting. It has to come after pDiscontent is created, or it would
        ' hit Nothing.
        pDiscontent.Maximum = 100L
    End Sub

    ''' <summary>
    ''' Starts fresh stats: each counter is newly built, and ShipName stays Nothing.
    ''' </summary>
    Public Sub New(ByRef source As String)
        InitializeCounters(source)
    End Sub

    ''' <summary>
    ''' Writes 19 fields: stats 1 to 10, flags 1 to 6, the label, then stats 11 and 12. For
    ''' example, Cannons is field 18, at index 17. Keep this order in step with the parsing
    ''' constructor.
    ''' </summary>
    Public Function Serialize() As String
        ' An upper bound of 18 gives 19 slots, indexes 0 to 18.
        Dim parts(18) As String
        parts(0) = CStr(pShipTypeId.GetValue())
        parts(1) = CStr(pCannonId.GetValue())
        parts(2) = CStr(pFoodRooms.GetValue())
        parts(3) = CStr(pCrewRooms.GetValue())
        parts(4) = CStr(pCargoRooms.GetValue())
        parts(5) = CStr(pShotRooms.GetValue())
        parts(6) = CStr(pCrew.GetValue())
        parts(7) = CStr(pInjuredCrew.GetValue())
        parts(8) = CStr(pDiscontent.GetValue())
        parts(9) = CStr(pDurability.GetValue())
        parts(10) = CStr(pGalley.GetValue())
        parts(11) = CStr(pInfirmary.GetValue())
        parts(12) = CStr(pRecreationRoom.GetValue())
        parts(13) = CStr(pPowderRoom.GetValue())
        parts(14) = CStr(pWorkshop.GetValue())
        parts(15) = CStr(pMaterialRoom.GetValue())
        ' The name is joined unescaped, so it must not contain a semicolon. A name such as a;b
        ' would split into 20 parts on reading, so the parsing constructor would take Cannons from
        ' b and CInt would throw.
        parts(16) = pShipName
        parts(17) = CStr(pCannons.GetValue())
        parts(18) = CStr(pShots.GetValue())
        ' For example, if the counters return ShipTypeId 3, Cannons 4, Shots 10 and 0 for
        ' everything else, and the name is Gull, the result is 3 followed by fifteen ;0 parts and
        ' then ;Gull;4;10.
        Return Join(parts, ";")
    End Function

    ''' <summary>
    ''' Rebuilds stats from text in Serialize's layout. It needs at least 19 semicolon-separated
    ''' parts and ignores any extra ones. Fewer parts raise an IndexOutOfRangeException, and a part
    ''' CInt can't convert raises an InvalidCastException, so the caller never receives a
    ''' half-loaded object.
    ''' </summary>
    Public Sub New(ByRef source As String, ByVal data As String)
        Dim parts() As String = data.Split(";"c)
        ' The counters are built, and pDiscontent is set up, before any saved value is applied to
        ' them.
        InitializeCounters(source)
        pShipTypeId.SetValue(CInt(parts(0)))
        pCannonId.SetValue(CInt(parts(1)))
        pFoodRooms.SetValue(CInt(parts(2)))
        pCrewRooms.SetValue(CInt(parts(3)))
        pCargoRooms.SetValue(CInt(parts(4)))
        pShotRooms.SetValue(CInt(parts(5)))
        pCrew.SetValue(CInt(parts(6)))
        pInjuredCrew.SetValue(CInt(parts(7)))
        pDiscontent.SetValue(CInt(parts(8)))
        pDurability.SetValue(CInt(parts(9)))
        ' Flag parts are stored as parsed, not reduced to 1 or 0, so a saved value other than 1
        ' reads back as False through its Has* property.
        pGalley.SetValue(CInt(parts(10)))
        pInfirmary.SetValue(CInt(parts(11)))
        pRecreationRoom.SetValue(CInt(parts(12)))
        pPowderRoom.SetValue(CInt(parts(13)))
        pWorkshop.SetValue(CInt(parts(14)))
        pMaterialRoom.SetValue(CInt(parts(15)))
        ' Field 17 is taken verbatim, so an empty part gives an empty name, not Nothing.
        pShipName = parts(16)
        pCannons.SetValue(CInt(parts(17)))
        pShots.SetValue(CInt(parts(18)))
    End Sub

    ''' <summary>
    ''' The numbers 1 to 18 follow the Serialize order except around the name. For values 1 to 16
    ''' the part index is the value minus 1, so Discontent 9 is parts(8). Cannons 17 and Shots 18
    ''' sit at indexes 17 and 18 because the name takes index 16.
    ''' </summary>
    Public Enum StatKind As Integer
        ShipTypeId = 1
        CannonId = 2
        FoodRooms = 3
        CrewRooms = 4
        CargoRooms = 5
        ShotRooms = 6
        Crew = 7
        InjuredCrew = 8
        Discontent = 9
        Durability = 10
        Galley = 11
        Infirmary = 12
        RecreationRoom = 13
        PowderRoom = 14
        Workshop = 15
        MaterialRoom = 16
        Cannons = 17
        Shots = 18
    End Enum

End Class
