Option Strict On
Option Explicit On
''' <summary>
''' One id/label row, e.g. "12,Harbor" gives Id 12 and Label "Harbor".
''' </summary>
Public Class IdLabelPair

    Private idValue As Integer
    Private Name As String

    Public Sub Parse(s As String)
        Dim data As String = s
        Dim datas As String()
        ' Split cuts at every comma, so a label cannot contain one. Fields past the second are
        ' ignored, and fewer than two raise IndexOutOfRangeException.
        datas = data.Split(","c)

        ' CInt rounds a decimal string to the nearest even integer, so "2.5" becomes 2 and "3.5"
        ' becomes 4. An empty or non-numeric field throws.
        Me.idValue = CInt(datas(0))
        Me.Name = datas(1)
    End Sub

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

    Public Sub Parse(s As String)
        Dim data As String = s
        Dim datas As String()
        ' Needs at least 14 fields, or indexing throws. A comma inside the note cuts it short,
        ' because the rest lands in a column that is never read.
        datas = data.Split(","c)

        Me.idValue = CInt(datas(0))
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

    Public ReadOnly Property ImageKey As String
        Get
            Return Me.imageKeyValue
        End Get
    End Property

    ''' <summary>
    ''' Only integer columns can be read here; Name and Note have no key. A value matching no case
    ''' returns 0.
    ''' </summary>
    Public Function GetAttribute(type As StatKey) As Integer
        Dim rt As Integer = 0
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
        ShieldCategory = 13
    End Enum
End Class

''' <summary>
''' A 19-column row: id, name, fourteen integers, a note in column 16, then two more integers.
''' </summary>
Public Class ExtendedRecord
    Private namae As Integer
    Private setumei As String
    Private syouhi As Integer
    Private zikan As Integer

    Private Hankan_1 As Integer
    Private Hankan_2 As Integer
    Private Hankan_3 As Integer
    Private Hankan_4 As Integer
    Private Hankan_5 As Integer
    Private Hankan_6 As Integer

    Private setu_1 As Integer
    Private setu_2 As Integer
    Private setu_3 As Integer
    Private setu_4 As Integer
    Private setu_5 As Integer
    Private setu_6 As Integer

    Private zyouken As String

    Private hikae As Integer
    Private kai As Integer

    Public Sub Parse(s As String)
        Dim data As String = s
        Dim datas As String()
        ' Needs at least 19 fields. The note sits before the last two integers, so a comma inside
        ' it moves them one column on and CInt reads the wrong text.
        datas = data.Split(","c)
        Me.namae = CInt(datas(0))
        Me.setumei = datas(1)
        Me.syouhi = CInt(datas(2))
        Me.zikan = CInt(datas(3))
        Me.Hankan_1 = CInt(datas(4))
        Me.Hankan_2 = CInt(datas(5))
        Me.Hankan_3 = CInt(datas(6))
        Me.Hankan_4 = CInt(datas(7))
        Me.Hankan_5 = CInt(datas(8))
        Me.Hankan_6 = CInt(datas(9))

        Me.setu_1 = CInt(datas(10))
        Me.setu_2 = CInt(datas(11))
        Me.setu_3 = CInt(datas(12))
        Me.setu_4 = CInt(datas(13))
        Me.setu_5 = CInt(datas(14))
        Me.setu_6 = CInt(datas(15))

        Me.zyouken = datas(16)
        Me.hikae = CInt(datas(17))
        Me.kai = CInt(datas(18))
    End Sub

    Public ReadOnly Property Id As Integer
        Get
            Return Me.namae
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return Me.setumei
        End Get
    End Property
    Public ReadOnly Property Attr2 As Integer
        Get
            Return Me.syouhi
        End Get
    End Property
    Public ReadOnly Property Attr3 As Integer
        Get
            Return Me.zikan
        End Get
    End Property
    Public ReadOnly Property Attr4 As Integer
        Get
            Return Me.Hankan_1
        End Get
    End Property
    Public ReadOnly Property Attr5 As Integer
        Get
            Return Me.Hankan_2
        End Get
    End Property
    Public ReadOnly Property Attr6 As Integer
        Get
            Return Me.Hankan_3
        End Get
    End Property
    Public ReadOnly Property Attr7 As Integer
        Get
            Return Me.Hankan_4
        End Get
    End Property
    Public ReadOnly Property Attr8 As Integer
        Get
            Return Me.Hankan_5
        End Get
    End Property
    Public ReadOnly Property Attr9 As Integer
        Get
            Return Me.Hankan_6
        End Get
    End Property
    Public ReadOnly Property Attr10 As Integer
        Get
            Return Me.setu_1
        End Get
    End Property
    Public ReadOnly Property Attr11 As Integer
        Get
            Return Me.setu_2
        End Get
    End Property
    Public ReadOnly Property Attr12 As Integer
        Get
            Return Me.setu_3
        End Get
    End Property
    Public ReadOnly Property Attr13 As Integer
        Get
            Return Me.setu_4
        End Get
    End Property
    Public ReadOnly Property Attr14 As Integer
        Get
            Return Me.setu_5
        End Get
    End Property
    Public ReadOnly Property Attr15 As Integer
        Get
            Return Me.setu_6
        End Get
    End Property

    Public ReadOnly Property Note As String
        Get
            Return Me.zyouken
        End Get
    End Property

    Public ReadOnly Property Attr17 As Integer
        Get
            Return Me.hikae
        End Get
    End Property

    Public ReadOnly Property Attr18 As Integer
        Get
            Return Me.kai
        End Get
    End Property

    ''' <summary>
    ''' Name and Note cannot be reached through this lookup. A value matching no case returns 0.
    ''' </summary>
    Public Function GetAttribute(type As ExtendedKey) As Integer
        Dim rt As Integer = 0
        Select Case type
            Case ExtendedKey.Id
                rt = Me.namae
            Case ExtendedKey.Attr2
                rt = Me.syouhi
            Case ExtendedKey.Attr3
                rt = Me.zikan
            Case ExtendedKey.Attr4
                rt = Me.Hankan_1
            Case ExtendedKey.Attr5
                rt = Me.Hankan_2
            Case ExtendedKey.Attr6
                rt = Me.Hankan_3
            Case ExtendedKey.Attr7
                rt = Me.Hankan_4
            Case ExtendedKey.Attr8
                rt = Me.Hankan_5
            Case ExtendedKey.Attr9
                rt = Me.Hankan_6
            Case ExtendedKey.Attr10
                rt = Me.setu_1
            Case ExtendedKey.Attr11
                rt = Me.setu_2
            Case ExtendedKey.Attr12
                rt = Me.setu_3
            Case ExtendedKey.Attr13
                rt = Me.setu_4
            Case ExtendedKey.Attr14
                rt = Me.setu_5
            Case ExtendedKey.Attr15
                rt = Me.setu_6
            Case ExtendedKey.Attr17
                rt = Me.hikae
            Case ExtendedKey.Attr18
                rt = Me.kai
        End Select

        Return rt

    End Function

    ''' <summary>
    ''' Values are the column index plus one, e.g. Attr17 = 18 reads column 17. Values 2 and 17 are
    ''' skipped because columns 1 and 16 hold text.
    ''' </summary>
    Public Enum ExtendedKey
        Id = 1
        Attr2 = 3
        Attr3 = 4
        Attr4 = 5
        Attr5 = 6
        Attr6 = 7
        Attr7 = 8
        Attr8 = 9
        Attr9 = 10
        Attr10 = 11
        Attr11 = 12
        Attr12 = 13
        Attr13 = 14
        Attr14 = 15
        Attr15 = 16
        Attr17 = 18
        Attr18 = 19
    End Enum
End Class

''' <summary>
''' Five integers read in order from one row, e.g. "4,9,0,2,7" gives Metric1 as 4 through Metric5 as
''' 7.
''' </summary>
Public Class MetricSet
    Private heroID_1 As Integer
    Private heroID_2 As Integer
    Private heroID_3 As Integer
    Private heroID_4 As Integer
    Private heroID_5 As Integer

    Public Sub Parse(s As String)
        Dim data As String = s
        Dim datas As String()
        ' Needs at least five fields. Extra fields are ignored, and any non-numeric field makes
        ' CInt throw.
        datas = data.Split(","c)

        Me.heroID_1 = CInt(datas(0))
        Me.heroID_2 = CInt(datas(1))
        Me.heroID_3 = CInt(datas(2))
        Me.heroID_4 = CInt(datas(3))
        Me.heroID_5 = CInt(datas(4))
    End Sub

    Public ReadOnly Property Metric1 As Integer
        Get
            Return Me.heroID_1
        End Get
    End Property
    Public ReadOnly Property Metric2 As Integer
        Get
            Return Me.heroID_2
        End Get
    End Property
    Public ReadOnly Property Metric3 As Integer
        Get
            Return Me.heroID_3
        End Get
    End Property

    Public ReadOnly Property Metric4 As Integer
        Get
            Return Me.heroID_4
        End Get
    End Property

    Public ReadOnly Property Metric5 As Integer
        Get
            Return Me.heroID_5
        End Get
    End Property

    Public Enum MetricKind
        Metric1 = 1
        Metric2 = 2
        Metric3 = 3
        Metric4 = 4
        Metric5 = 5
    End Enum
End Class
