''' <summary>
''' Holds eighteen values, each in its own Counter. They are reached three ways: read-write named
''' properties, GetSlotValue by SlotKey, and Serialize, whose semicolon-joined output the
''' two-argument constructor reads back. Both constructors call 初期化 first, so every Counter exists
''' before any property or Serialize touches it. The data constructor then overwrites each Counter
''' from the string. Every read passes the Counter's value through CInt, so callers always get an
''' Integer.
''' </summary>
Public Class StatBlock

    Private 体力 As Counter
    Private 知力 As Counter
    Private 速度 As Counter
    Private 精神力 As Counter
    Private 生命力 As Counter
    Private 筋力 As Counter
    Private 外見 As Counter
    Private 応変力 As Counter
    Private 打撃力 As Counter
    Private 気力 As Counter
    Private 器用さ As Counter
    Private 歩く As Counter
    Private 動く As Counter
    Private 集中力 As Counter
    Private 支配力 As Counter
    Private 分析力 As Counter
    Private 数学 As Counter
    Private 人望 As Counter

    ''' <summary>
    ''' Members run from CrewId = 1 to RoleTrait = 18 in field order, so member n matches index n -
    ''' 1 in Serialize, e.g. Level = 15 is values(14). Key3 pairs with the Slot3 property.
    ''' </summary>
    Enum SlotKey
        CrewId = 1
        RaceId
        Key3
        GrowthBonus
        Vitality
        Strength
        Agility
        Intelligence
        Spirit
        Charm
        MaxSp
        RecruitConditionId
        HomeIslandId
        Wage
        Level
        DietTrait
        CombatTrait
        RoleTrait
    End Enum

    ''' <summary>
    ''' Reads the same Counter as the matching named property, e.g. SlotKey.Level and the Level
    ''' property both read 支配力. Any value outside 1 to 18 returns 0 instead of throwing.
    ''' </summary>
    Public Function GetSlotValue(e As SlotKey) As Integer
        Select Case e
            Case SlotKey.CrewId
                Return CInt(体力.GetValue())
            Case SlotKey.RaceId
                Return CInt(知力.GetValue())
            Case SlotKey.Key3
                Return CInt(速度.GetValue())
            Case SlotKey.GrowthBonus
                Return CInt(精神力.GetValue())
            Case SlotKey.Vitality
                Return CInt(生命力.GetValue())
            Case SlotKey.Strength
                Return CInt(筋力.GetValue())
            Case SlotKey.Agility
                Return CInt(外見.GetValue())
            Case SlotKey.Intelligence
                Return CInt(応変力.GetValue())
            Case SlotKey.Spirit
                Return CInt(打撃力.GetValue())
            Case SlotKey.Charm
                Return CInt(気力.GetValue())
            Case SlotKey.MaxSp
                Return CInt(器用さ.GetValue())
            Case SlotKey.RecruitConditionId
                Return CInt(歩く.GetValue())
            Case SlotKey.HomeIslandId
                Return CInt(動く.GetValue())
            Case SlotKey.Wage
                Return CInt(集中力.GetValue())
            Case SlotKey.Level
                Return CInt(支配力.GetValue())
            Case SlotKey.DietTrait
                Return CInt(分析力.GetValue())
            Case SlotKey.CombatTrait
                Return CInt(数学.GetValue())
            Case SlotKey.RoleTrait
                Return CInt(人望.GetValue())
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Each property pairs one Counter with a name. The getter narrows the Counter's value with
    ''' CInt, and the setter passes the Integer to SetValue, so whatever SetValue does with a value
    ''' also governs these setters.
    ''' </summary>
    Public Property CrewId As Integer
        Get
            Return CInt(体力.GetValue())
        End Get
        Set(value As Integer)
            体力.SetValue(value)
        End Set
    End Property
    Public Property RaceId As Integer
        Get
            Return CInt(知力.GetValue())
        End Get
        Set(value As Integer)
            知力.SetValue(value)
        End Set
    End Property
    Public Property Slot3 As Integer
        Get
            Return CInt(速度.GetValue())
        End Get
        Set(value As Integer)
            速度.SetValue(value)
        End Set
    End Property
    Public Property GrowthBonus As Integer
        Get
            Return CInt(精神力.GetValue())
        End Get
        Set(value As Integer)
            精神力.SetValue(value)
        End Set
    End Property
    Public Property Vitality As Integer
        Get
            Return CInt(生命力.GetValue())
        End Get
        Set(value As Integer)
            生命力.SetValue(value)
        End Set
    End Property
    Public Property Strength As Integer
        Get
            Return CInt(筋力.GetValue())
        End Get
        Set(value As Integer)
            筋力.SetValue(value)
        End Set
    End Property
    Public Property Agility As Integer
        Get
            Return CInt(外見.GetValue())
        End Get
        Set(value As Integer)
            外見.SetValue(value)
        End Set
    End Property
    Public Property Intelligence As Integer
        Get
            Return CInt(応変力.GetValue())
        End Get
        Set(value As Integer)
            応変力.SetValue(value)
        End Set
    End Property
    Public Property Spirit As Integer
        Get
            Return CInt(打撃力.GetValue())
        End Get
        Set(value As Integer)
            打撃力.SetValue(value)
        End Set
    End Property
    Public Property Charm As Integer
        Get
            Return CInt(気力.GetValue())
        End Get
        Set(value As Integer)
            気力.SetValue(value)
        End Set
    End Property
    Public Property MaxSp As Integer
        Get
            Return CInt(器用さ.GetValue())
        End Get
        Set(value As Integer)
            器用さ.SetValue(value)
        End Set
    End Property
    Public Property RecruitConditionId As Integer
        Get
            Return CInt(歩く.GetValue())
        End Get
        Set(value As Integer)
            歩く.SetValue(value)
        End Set
    End Property
    Public Property HomeIslandId As Integer
        Get
            Return CInt(動く.GetValue())
        End Get
        Set(value As Integer)
            動く.SetValue(value)
        End Set
    End Property
    Public Property Wage As Integer
        Get
            Return CInt(集中力.GetValue())
        End Get
        Set(value As Integer)
            集中力.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' The Counter behind Level is the only one given a Maximum, of 99, in 初期化.
    ''' </summary>
    Public Property Level As Integer
        Get
            Return CInt(支配力.GetValue())
        End Get
        Set(value As Integer)
            支配力.SetValue(value)
        End Set
    End Property
    Public Property DietTrait As Integer
        Get
            Return CInt(分析力.GetValue())
        End Get
        Set(value As Integer)
            分析力.SetValue(value)
        End Set
    End Property
    Public Property CombatTrait As Integer
        Get
            Return CInt(数学.GetValue())
        End Get
        Set(value As Integer)
            数学.SetValue(value)
        End Set
    End Property
    Public Property RoleTrait As Integer
        Get
            Return CInt(人望.GetValue())
        End Get
        Set(value As Integer)
            人望.SetValue(value)
        End Set
    End Property


    ''' <summary>
    ''' Creates all eighteen Counters from the same key, 0 and an empty string, then sets Maximum to
    ''' 99 on the one behind Level. This must run before any other member, because every getter,
    ''' setter, GetSlotValue and Serialize dereferences these fields and would fail with a
    ''' NullReferenceException while they are Nothing.
    ''' </summary>
    Private Sub 初期化(ByRef key As String)


        体力 = New Counter(key, 0, "")
        知力 = New Counter(key, 0, "")
        速度 = New Counter(key, 0, "")
        精神力 = New Counter(key, 0, "")
        生命力 = New Counter(key, 0, "")
        筋力 = New Counter(key, 0, "")
        外見 = New Counter(key, 0, "")
        応変力 = New Counter(key, 0, "")
        打撃力 = New Counter(key, 0, "")
        気力 = New Counter(key, 0, "")
        器用さ = New Counter(key, 0, "")
        歩く = New Counter(key, 0, "")
        動く = New Counter(key, 0, "")
        集中力 = New Counter(key, 0, "")
        支配力 = New Counter(key, 0, "")
        分析力 = New Counter(key, 0, "")
        数学 = New Counter(key, 0, "")
        人望 = New Counter(key, 0, "")

        支配力.Maximum = 99


    End Sub
    ''' <summary>
    ''' Builds a block from the key alone; each stat holds whatever its fresh Counter was created
    ''' with.
    ''' </summary>
    Public Sub New(ByRef key As String)
        初期化(key)
    End Sub

    ''' <summary>
    ''' Writes the Counters in SlotKey order into an eighteen-slot array (indices 0 to 17) and joins
    ''' them with semicolons. For example, if CrewId reads 7 and the rest 0, the result is
    ''' "7;0;...;0" with eighteen values.
    ''' </summary>
    Public Function Serialize() As String
        Dim values(17) As String
        values(0) = CStr(体力.GetValue())
        values(1) = CStr(知力.GetValue())
        values(2) = CStr(速度.GetValue())
        values(3) = CStr(精神力.GetValue())
        values(4) = CStr(生命力.GetValue())
        values(5) = CStr(筋力.GetValue())
        values(6) = CStr(外見.GetValue())
        values(7) = CStr(応変力.GetValue())
        values(8) = CStr(打撃力.GetValue())
        values(9) = CStr(気力.GetValue())
        values(10) = CStr(器用さ.GetValue())
        values(11) = CStr(歩く.GetValue())
        values(12) = CStr(動く.GetValue())
        values(13) = CStr(集中力.GetValue())
        values(14) = CStr(支配力.GetValue())
        values(15) = CStr(分析力.GetValue())
        values(16) = CStr(数学.GetValue())
        values(17) = CStr(人望.GetValue())
        Return Join(values, ";")
    End Function
    ''' <summary>
    ''' Rebuilds a block from Serialize output. The data must hold at least eighteen
    ''' semicolon-separated integers in Serialize's order, or indexing raises
    ''' IndexOutOfRangeException. Non-numeric text makes CInt throw, and entries after the
    ''' eighteenth are ignored. The Counters are keyed with "ID" followed by the first entry, so
    ''' data starting "7;" gives the key "ID7". Values are set only after 初期化 has created the
    ''' Counters.
    ''' </summary>
    Public Sub New(ByRef key As String, data As String)
        Dim values() As String = data.Split(";"c)

        初期化("ID" & values(0))

        体力.SetValue(CInt(values(0)))
        知力.SetValue(CInt(values(1)))
        速度.SetValue(CInt(values(2)))
        精神力.SetValue(CInt(values(3)))
        生命力.SetValue(CInt(values(4)))
        筋力.SetValue(CInt(values(5)))
        外見.SetValue(CInt(values(6)))
        応変力.SetValue(CInt(values(7)))
        打撃力.SetValue(CInt(values(8)))
        気力.SetValue(CInt(values(9)))
        器用さ.SetValue(CInt(values(10)))
        歩く.SetValue(CInt(values(11)))
        動く.SetValue(CInt(values(12)))
        集中力.SetValue(CInt(values(13)))
        支配力.SetValue(CInt(values(14)))
        分析力.SetValue(CInt(values(15)))
        数学.SetValue(CInt(values(16)))
        人望.SetValue(CInt(values(17)))

    End Sub

End Class
