Option Strict On
Option Explicit On
''' <summary>
''' One id/label row, e.g. "12,Harbor" gives Id 12 and Label "Harbor".
''' </summary>
Public Class IdLabelPair

    ''' <summary>
    ''' Holds the integer from the first column. It stays 0 until Parse runs, and each later Parse
    ''' call overwrites it.
    ''' </summary>
    Private idValue As Integer
    ''' <summary>
    ''' Holds the second column exactly as Split returns it, with no trimming, so "12, Harbor" gives
    ''' a Label of " Harbor" with its leading space. It is Nothing until Parse runs.
    ''' </summary>
    Private Name As String

    ''' <summary>
    ''' Parse replaces both values from one row each time it is called. If CInt throws on the first
    ''' field, neither value changes. If the row has only one field, idValue is already replaced
    ''' when datas(1) throws, so the object holds the new Id with the old Label.
    ''' </summary>
    Public Sub Parse(s As String)
        Dim datas As String()
        ' Split cuts at every comma, so a label cannot contain one. Fields past the second are
        ' ignored, and fewer than two raise IndexOutOfRangeException.
        datas = s.Split(","c)

        ' CInt rounds a decimal string to the nearest even integer, so "2.5" becomes 2 and "3.5"
        ' becomes 4. An empty or non-numeric field throws.
        Me.idValue = CInt(datas(0))
        Me.Name = datas(1)
    End Sub

    ''' <summary>
    ''' Returns whatever the last Parse stored, or 0 if Parse has not run.
    ''' </summary>
    Public ReadOnly Property Id As Integer
        Get
            Return Me.idValue
        End Get
    End Property

    Public ReadOnly Property Label As String
        Get
            Return Me.Name
        End Get
    End Property

    Public Enum PairFlag
        Enabled = 1
    End Enum
End Class

''' <summary>
''' A 14-column row: id, name, twelve integers, then a note in the last column.
''' </summary>
Public Class StatBlock3
    ''' <summary>
    ''' Parse is the only code that fills the fields below, each from the column at its declaration
    ''' position: idValue from column 0 through imageKeyValue from column 13. Before Parse the
    ''' integers read 0 and the two strings Nothing.
    ''' </summary>
    Private idValue As Integer
    Private nameValue As String
    Private genderValue As Integer
    Private vitalityValue As Integer

    Private strengthValue As Integer
    Private agilityValue As Integer
    Private intelligenceValue As Integer
    Private spiritValue As Integer
    Private charmValue As Integer
    Private weaponCategoryValue As Integer
    Private armorCategoryValue As Integer
    Private helmetCategoryValue As Integer

    Private shieldCategoryValue As Integer

    Private imageKeyValue As String

    ''' <summary>
    ''' Assignments run in column order. When CInt throws partway, the fields before the bad column
    ''' already hold the new row's values and the rest keep the old ones, so an instance reused
    ''' after a failed Parse shows a mix of two rows.
    ''' </summary>
    Public Sub Parse(s As String)
        Dim datas As String()
        ' Needs at least 14 fields, or indexing throws. A comma inside the note cuts it short,
        ' because the rest lands in a column that is never read.
        datas = s.Split(","c)

        Me.idValue = CInt(datas(0))
        ' Column 1 is the only text before the note. A comma in it shifts every later column by
        ' one, so Gender is read from the second part of the name, and CInt throws unless that
        ' part is numeric.
        Me.nameValue = datas(1)

        Me.genderValue = CInt(datas(2))
        Me.vitalityValue = CInt(datas(3))

        Me.strengthValue = CInt(datas(4))
        Me.agilityValue = CInt(datas(5))
        Me.intelligenceValue = CInt(datas(6))
        Me.spiritValue = CInt(datas(7))
        Me.charmValue = CInt(datas(8))
        Me.weaponCategoryValue = CInt(datas(9))
        Me.armorCategoryValue = CInt(datas(10))
        Me.helmetCategoryValue = CInt(datas(11))

        Me.shieldCategoryValue = CInt(datas(12))

        ' Nothing here converts or checks the note, so any text is accepted, including an empty
        ' column.
        Me.imageKeyValue = datas(13)
    End Sub

    Public ReadOnly Property Id As Integer
        Get
            Return Me.idValue
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return Me.nameValue
        End Get
    End Property

    Public ReadOnly Property Gender As Integer
        Get
            Return Me.genderValue
        End Get
    End Property

    Public ReadOnly Property Vitality As Integer
        Get
            Return vitalityValue
        End Get
    End Property

    Public ReadOnly Property Strength As Integer
        Get
            Return Me.strengthValue
        End Get
    End Property

    Public ReadOnly Property Agility As Integer
        Get
            Return Me.agilityValue
        End Get
    End Property

    Public ReadOnly Property Intelligence As Integer
        Get
            Return Me.intelligenceValue
        End Get
    End Property

    Public ReadOnly Property Spirit As Integer
        Get
            Return Me.spiritValue
        End Get
    End Property

    Public ReadOnly Property Charm As Integer
        Get
            Return Me.charmValue
        End Get
    End Property

    Public ReadOnly Property WeaponCategory As Integer
        Get
            Return Me.weaponCategoryValue
        End Get
    End Property

    Public ReadOnly Property ArmorCategory As Integer
        Get
            Return Me.armorCategoryValue
        End Get
    End Property

    Public ReadOnly Property HelmetCategory As Integer
        Get
            Return Me.helmetCategoryValue
        End Get
    End Property

    Public ReadOnly Property ShieldCategory As Integer
        Get
            Return Me.shieldCategoryValue
        End Get
    End Property

    ''' <summary>
    ''' Gives the column 13 text as stored, or Nothing if Parse never ran.
    ''' </summary>
    Public ReadOnly Property ImageKey As String
        Get
            Return Me.imageKeyValue
        End Get
    End Property

    ''' <summary>
    ''' Only integer columns can be read here; Name and ImageKey have no key. A value matching no case
    ''' returns 0.
    ''' </summary>
    Public Function GetAttribute(type As StatKey) As Integer
        ' Because of the 0 start, a caller cannot tell an unmatched key from a stored zero:
        ' CType(2, StatKey) and a row whose Gender column is "0" both return 0.
        Dim rt As Integer = 0
        ' Each case returns the field parsed from column key minus one. For a row
        ' "7,X,1,30,12,...", GetAttribute(StatKey.Vitality) gives 30 from datas(3), and StatKey.Id
        ' gives 7.
        Select Case type
            Case StatKey.Id
                rt = idValue
            Case StatKey.Gender
                rt = Me.genderValue
            Case StatKey.Vitality
                rt = vitalityValue
            Case StatKey.Strength
                rt = strengthValue
            Case StatKey.Agility
                rt = agilityValue
            Case StatKey.Intelligence
                rt = intelligenceValue
            Case StatKey.Spirit
                rt = spiritValue
            Case StatKey.Charm
                rt = Me.charmValue
            Case StatKey.WeaponCategory
                rt = Me.weaponCategoryValue
            Case StatKey.ArmorCategory
                rt = Me.armorCategoryValue
            Case StatKey.HelmetCategory
                rt = Me.helmetCategoryValue
            Case StatKey.ShieldCategory
                rt = Me.shieldCategoryValue
        End Select

        Return rt
    End Function

    ''' <summary>
    ''' Each value is the column index plus one, e.g. Strength = 5 reads column 4. Value 2 is skipped
    ''' because column 1 holds the name text.
    ''' </summary>
    Public Enum StatKey
        ''' <summary>
        ''' Id = 1 matches column 0. A key cast from any number outside these twelve values falls
        ''' through GetAttribute to 0.
        ''' </summary>
        Id = 1
        Gender = 3
        Vitality = 4
        Strength = 5
        Agility = 6
        Intelligence = 7
        Spirit = 8
        Charm = 9
        WeaponCategory = 10
        ArmorCategory = 11
        HelmetCategory = 12
        ''' <summary>
        ''' ShieldCategory = 13 is the highest value, because column 13, which would take 14, holds
        ''' the ImageKey text.
        ''' </summary>
        ShieldCategory = 13
    End Enum
End Class

''' <summary>
''' A 19-column row: id, name, fourteen integers, a note in column 16, then two more integers.
''' </summary>
Public Class ExtendedRecord
    ''' <summary>
    ''' Parse fills these in declaration order from columns 0 to 18: idValue from 0, the fourteen
    ''' integers from 2 to 15, mapColorValue from 16, and the two map coordinates from 17 and 18.
    ''' Before Parse the integers read 0 and the strings Nothing.
    ''' </summary>
    Private idValue As Integer
    Private nameValue As String
    Private specialtyGoodIdValue As Integer
    Private floraFaunaTechnologyValue As Integer

    Private foodProcessingTechnologyValue As Integer
    Private mineralTechnologyValue As Integer
    Private jewelryTechnologyValue As Integer
    Private metalworkingTechnologyValue As Integer
    Private floraFaunaAptitudeValue As Integer
    Private foodProcessingAptitudeValue As Integer

    Private mineralAptitudeValue As Integer
    Private jewelryAptitudeValue As Integer
    Private metalworkingAptitudeValue As Integer
    Private smallShipTypeIdValue As Integer
    Private mediumShipTypeIdValue As Integer
    Private largeShipTypeIdValue As Integer

    ''' <summary>
    ''' Stores the column 16 text untrimmed; nothing here checks its form.
    ''' </summary>
    Private mapColorValue As String

    Private mapXValue As Integer
    Private mapYValue As Integer

    ''' <summary>
    ''' As in the other Parse methods, a throw partway leaves the fields before the bad column
    ''' updated and the rest holding their earlier values. Fields past the nineteenth are ignored.
    ''' </summary>
    Public Sub Parse(s As String)
        Dim datas As String()
        ' Needs at least 19 fields. The note sits before the last two integers, so a comma inside
        ' it moves them one column on and CInt reads the wrong text.
        datas = s.Split(","c)
        Me.idValue = CInt(datas(0))
        ' A comma in the name shifts every later column just as one in the note does, so
        ' specialtyGoodIdValue would be read from the rest of the name.
        Me.nameValue = datas(1)
        Me.specialtyGoodIdValue = CInt(datas(2))
        Me.floraFaunaTechnologyValue = CInt(datas(3))
        Me.foodProcessingTechnologyValue = CInt(datas(4))
        Me.mineralTechnologyValue = CInt(datas(5))
        Me.jewelryTechnologyValue = CInt(datas(6))
        Me.metalworkingTechnologyValue = CInt(datas(7))
        Me.floraFaunaAptitudeValue = CInt(datas(8))
        Me.foodProcessingAptitudeValue = CInt(datas(9))

        Me.mineralAptitudeValue = CInt(datas(10))
        Me.jewelryAptitudeValue = CInt(datas(11))
        Me.metalworkingAptitudeValue = CInt(datas(12))
        Me.smallShipTypeIdValue = CInt(datas(13))
        Me.mediumShipTypeIdValue = CInt(datas(14))
        Me.largeShipTypeIdValue = CInt(datas(15))

        Me.mapColorValue = datas(16)
        Me.mapXValue = CInt(datas(17))
        ' Column 18 is the last one read. A row ending in ",3,x,40,22" gives LargeShipTypeId 3,
        ' MapColor "x", MapX 40 and MapY 22.
        Me.mapYValue = CInt(datas(18))
    End Sub

    Public ReadOnly Property Id As Integer
        Get
            Return Me.idValue
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return Me.nameValue
        End Get
    End Property
    Public ReadOnly Property SpecialtyGoodId As Integer
        Get
            Return Me.specialtyGoodIdValue
        End Get
    End Property
    Public ReadOnly Property FloraFaunaTechnology As Integer
        Get
            Return Me.floraFaunaTechnologyValue
        End Get
    End Property
    Public ReadOnly Property FoodProcessingTechnology As Integer
        Get
            Return Me.foodProcessingTechnologyValue
        End Get
    End Property
    Public ReadOnly Property MineralTechnology As Integer
        Get
            Return Me.mineralTechnologyValue
        End Get
    End Property
    Public ReadOnly Property JewelryTechnology As Integer
        Get
            Return Me.jewelryTechnologyValue
        End Get
    End Property
    Public ReadOnly Property MetalworkingTechnology As Integer
        Get
            Return Me.metalworkingTechnologyValue
        End Get
    End Property
    Public ReadOnly Property FloraFaunaAptitude As Integer
        Get
            Return Me.floraFaunaAptitudeValue
        End Get
    End Property
    Public ReadOnly Property FoodProcessingAptitude As Integer
        Get
            Return Me.foodProcessingAptitudeValue
        End Get
    End Property
    Public ReadOnly Property MineralAptitude As Integer
        Get
            Return Me.mineralAptitudeValue
        End Get
    End Property
    Public ReadOnly Property JewelryAptitude As Integer
        Get
            Return Me.jewelryAptitudeValue
        End Get
    End Property
    Public ReadOnly Property MetalworkingAptitude As Integer
        Get
            Return Me.metalworkingAptitudeValue
        End Get
    End Property
    Public ReadOnly Property SmallShipTypeId As Integer
        Get
            Return Me.smallShipTypeIdValue
        End Get
    End Property
    Public ReadOnly Property MediumShipTypeId As Integer
        Get
            Return Me.mediumShipTypeIdValue
        End Get
    End Property
    Public ReadOnly Property LargeShipTypeId As Integer
        Get
            Return Me.largeShipTypeIdValue
        End Get
    End Property

    ''' <summary>
    ''' Gives the column 16 text, or Nothing before Parse.
    ''' </summary>
    Public ReadOnly Property MapColor As String
        Get
            Return Me.mapColorValue
        End Get
    End Property

    Public ReadOnly Property MapX As Integer
        Get
            Return Me.mapXValue
        End Get
    End Property

    Public ReadOnly Property MapY As Integer
        Get
            Return Me.mapYValue
        End Get
    End Property

    ''' <summary>
    ''' Name and MapColor cannot be reached through this lookup. A value matching no case returns 0.
    ''' </summary>
    Public Function GetAttribute(type As ExtendedKey) As Integer
        ' The seventeen cases cover every integer field, so only an unlisted key reaches the 0
        ' default, and the caller sees it the same as a stored 0.
        Dim result As Integer = 0
        Select Case type
            Case ExtendedKey.Id
                result = Me.idValue
            Case ExtendedKey.SpecialtyGoodId
                result = Me.specialtyGoodIdValue
            Case ExtendedKey.FloraFaunaTechnology
                result = Me.floraFaunaTechnologyValue
            Case ExtendedKey.FoodProcessingTechnology
                result = Me.foodProcessingTechnologyValue
            Case ExtendedKey.MineralTechnology
                result = Me.mineralTechnologyValue
            Case ExtendedKey.JewelryTechnology
                result = Me.jewelryTechnologyValue
            Case ExtendedKey.MetalworkingTechnology
                result = Me.metalworkingTechnologyValue
            Case ExtendedKey.FloraFaunaAptitude
                result = Me.floraFaunaAptitudeValue
            Case ExtendedKey.FoodProcessingAptitude
                result = Me.foodProcessingAptitudeValue
            Case ExtendedKey.MineralAptitude
                result = Me.mineralAptitudeValue
            Case ExtendedKey.JewelryAptitude
                result = Me.jewelryAptitudeValue
            Case ExtendedKey.MetalworkingAptitude
                result = Me.metalworkingAptitudeValue
            Case ExtendedKey.SmallShipTypeId
                result = Me.smallShipTypeIdValue
            Case ExtendedKey.MediumShipTypeId
                result = Me.mediumShipTypeIdValue
            Case ExtendedKey.LargeShipTypeId
                result = Me.largeShipTypeIdValue
            Case ExtendedKey.MapX
                result = Me.mapXValue
            Case ExtendedKey.MapY
                result = Me.mapYValue
        End Select

        Return result

    End Function

    ''' <summary>
    ''' Values are the column index plus one, e.g. MapX = 18 reads column 17. Values 2 and 17 are
    ''' skipped because columns 1 and 16 hold text.
    ''' </summary>
    Public Enum ExtendedKey
        Id = 1
        SpecialtyGoodId = 3
        FloraFaunaTechnology = 4
        FoodProcessingTechnology = 5
        MineralTechnology = 6
        JewelryTechnology = 7
        MetalworkingTechnology = 8
        FloraFaunaAptitude = 9
        FoodProcessingAptitude = 10
        MineralAptitude = 11
        JewelryAptitude = 12
        MetalworkingAptitude = 13
        SmallShipTypeId = 14
        MediumShipTypeId = 15
        LargeShipTypeId = 16
        ''' <summary>
        ''' MapX and MapY share their names with MetricSet.MetricKind members but have different
        ''' numbers, 18 and 19 here against 4 and 5 there, because each enum follows its own row
        ''' layout.
        ''' </summary>
        MapX = 18
        MapY = 19
    End Enum
End Class

''' <summary>
''' Five integers read in order from one row, e.g. "4,9,0,2,7" gives LowerIslandId as 4 through MapY as
''' 7.
''' </summary>
Public Class MetricSet
    ''' <summary>
    ''' Parse is the only code that fills these, from columns 0 to 4 in declaration order; they are
    ''' 0 until then.
    ''' </summary>
    Private lowerIslandIdValue As Integer
    Private higherIslandIdValue As Integer
    Private waypointNumberValue As Integer
    Private mapXValue As Integer
    Private mapYValue As Integer

    ''' <summary>
    ''' A throw on any column leaves the earlier fields updated and the later ones unchanged. For
    ''' example, "4,9,x,2,7" sets LowerIslandId to 4 and HigherIslandId to 9, then keeps the old
    ''' waypoint and map values.
    ''' </summary>
    Public Sub Parse(s As String)
        Dim datas As String()
        ' Needs at least five fields. Extra fields are ignored, and any non-numeric field makes
        ' CInt throw.
        datas = s.Split(","c)

        Me.lowerIslandIdValue = CInt(datas(0))
        Me.higherIslandIdValue = CInt(datas(1))
        Me.waypointNumberValue = CInt(datas(2))
        Me.mapXValue = CInt(datas(3))
        Me.mapYValue = CInt(datas(4))
    End Sub

    Public ReadOnly Property LowerIslandId As Integer
        Get
            Return Me.lowerIslandIdValue
        End Get
    End Property
    Public ReadOnly Property HigherIslandId As Integer
        Get
            Return Me.higherIslandIdValue
        End Get
    End Property
    Public ReadOnly Property WaypointNumber As Integer
        Get
            Return Me.waypointNumberValue
        End Get
    End Property

    Public ReadOnly Property MapX As Integer
        Get
            Return Me.mapXValue
        End Get
    End Property

    Public ReadOnly Property MapY As Integer
        Get
            Return Me.mapYValue
        End Get
    End Property

    ''' <summary>
    ''' Values 1 to 5 equal the Parse column index plus one, e.g. WaypointNumber = 3 for datas(2).
    ''' Every column here is an integer, so there is no gap like the one in StatKey.
    ''' </summary>
    Public Enum MetricKind
        LowerIslandId = 1
        HigherIslandId = 2
        WaypointNumber = 3
        MapX = 4
        MapY = 5
    End Enum
End Class
