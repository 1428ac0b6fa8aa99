''' <summary>
''' 冒険者の能力
''' </summary>
Partial Public Class StatBlock2
    ''' <summary>
    ''' Holds fourteen counters, one per StatKind. Serialize and the parsing constructor both handle
    ''' them in StatKind order.
    ''' </summary>
    Private attackCounter As Counter
    Private defenseCounter As Counter
    Private speedCounter As Counter
    Private rangeCounter As Counter
    Private moraleCounter As Counter
    Private healthCounter As Counter
    Private armorCounter As Counter
    Private accuracyCounter As Counter
    Private evasionCounter As Counter
    Private trainingCounter As Counter
    Private supplyCounter As Counter
    Private staminaCounter As Counter
    Private luckCounter As Counter
    Private charismaCounter As Counter

    ''' <summary>
    ''' 項目
    ''' </summary>
    Public Enum StatKind
        ''' <summary>
        ''' 生命力
        ''' </summary>
        Attack = 1
        ''' <summary>
        ''' 筋力
        ''' </summary>
        Defense = 2
        ''' <summary>
        ''' 耐久力
        ''' </summary>
        Speed = 3
        ''' <summary>
        ''' 素早さ
        ''' </summary>
        Range = 4
        ''' <summary>
        ''' 知性
        ''' </summary>
        Morale = 5
        ''' <summary>
        ''' 魔力
        ''' </summary>
        Health = 6
        ''' <summary>
        ''' 魔法抵抗
        ''' </summary>
        Armor = 7
        ''' <summary>
        ''' 精神力
        ''' </summary>
        Accuracy = 8
        ''' <summary>
        ''' 命中
        ''' </summary>
        Evasion = 9
        ''' <summary>
        ''' 必殺
        ''' </summary>
        Training = 10
        ''' <summary>
        ''' 身体抵抗
        ''' </summary>
        Supply = 11
        ''' <summary>
        ''' 発見
        ''' </summary>
        Stamina = 12
        ''' <summary>
        ''' 個性
        ''' </summary>
        Luck = 13
        ''' <summary>
        ''' 経験値倍率
        ''' </summary>
        Charisma = 14
    End Enum

    ''' <summary>
    ''' 能力関数
    ''' </summary>
    Public Function GetStat(ByVal e As StatKind) As Integer
        ' Values outside 1 to 14 return 0 rather than throwing.
        Dim as1 As Integer
        Select Case e
            Case StatKind.Attack
                as1 = Me.attackCounter.GetValue()
            Case StatKind.Defense
                as1 = Me.defenseCounter.GetValue()
            Case StatKind.Speed
                as1 = Me.speedCounter.GetValue()
            Case StatKind.Range
                as1 = Me.rangeCounter.GetValue()
            Case StatKind.Morale
                as1 = Me.moraleCounter.GetValue()
            Case StatKind.Health
                as1 = Me.healthCounter.GetValue()
            Case StatKind.Armor
                as1 = Me.armorCounter.GetValue()
            Case StatKind.Accuracy
                as1 = Me.accuracyCounter.GetValue()
            Case StatKind.Evasion
                as1 = Me.evasionCounter.GetValue()
            Case StatKind.Training
                as1 = Me.trainingCounter.GetValue()
            Case StatKind.Supply
                as1 = Me.supplyCounter.GetValue()
            Case StatKind.Stamina
                as1 = Me.staminaCounter.GetValue()
            Case StatKind.Luck
                as1 = Me.luckCounter.GetValue()
            Case StatKind.Charisma
                as1 = Me.charismaCounter.GetValue()
            Case Else
                as1 = 0
        End Select

        Return as1
    End Function

    ''' <summary>
    ''' Each property below reads and writes the same counter that GetStat returns for the matching
    ''' StatKind.
    ''' </summary>
    Public Property Attack() As Integer
        Get
            Dim as1 As Integer = Me.attackCounter.GetValue()
            Return as1
        End Get
        Set(ByVal e As Integer)
            Me.attackCounter.SetValue(e)
        End Set
    End Property
    Public Property Defense() As Integer
        Get
            Dim as1 As Integer = Me.defenseCounter.GetValue()
            Return as1
        End Get
        Set(ByVal e As Integer)
            Me.defenseCounter.SetValue(e)
        End Set
    End Property
    Public Property Speed() As Integer
        Get
            Dim as1 As Integer = Me.speedCounter.GetValue()
            Return as1
        End Get
        Set(ByVal e As Integer)
            Me.speedCounter.SetValue(e)
        End Set
    End Property
    Public Property Range() As Integer
        Get
            Dim as1 As Integer = Me.rangeCounter.GetValue()
            Return as1
        End Get
        Set(ByVal e As Integer)
            Me.rangeCounter.SetValue(e)
        End Set
    End Property
    Public Property Morale() As Integer
        Get
            Dim as1 As Integer = Me.moraleCounter.GetValue()
            Return as1
        End Get
        Set(ByVal e As Integer)
            Me.moraleCounter.SetValue(e)
        End Set
    End Property
    Public Property Health() As Integer
        Get
            Dim as1 As Integer = Me.healthCounter.GetValue()
            Return as1
        End Get
        Set(ByVal e As Integer)
            Me.healthCounter.SetValue(e)
        End Set
    End Property
    Public Property Armor() As Integer
        Get
            Dim as1 As Integer = Me.armorCounter.GetValue()
            Return as1
        End Get
        Set(ByVal e As Integer)
            Me.armorCounter.SetValue(e)
        End Set
    End Property
    Public Property Accuracy() As Integer
        Get
            Dim as1 As Integer = Me.accuracyCounter.GetValue()
            Return as1
        End Get
        Set(ByVal e As Integer)
            Me.accuracyCounter.SetValue(e)
        End Set
    End Property
    Public Property Evasion() As Integer
        Get
            Dim as1 As Integer = Me.evasionCounter.GetValue()
            Return as1
        End Get
        Set(ByVal e As Integer)
            Me.evasionCounter.SetValue(e)
        End Set
    End Property
    Public Property Training() As Integer
        Get
            Dim as1 As Integer = Me.trainingCounter.GetValue()
            Return as1
        End Get
        Set(ByVal e As Integer)
            Me.trainingCounter.SetValue(e)
        End Set
    End Property
    Public Property Supply() As Integer
        Get
            Dim as1 As Integer = Me.supplyCounter.GetValue()
            Return as1
        End Get
        Set(ByVal e As Integer)
            Me.supplyCounter.SetValue(e)
        End Set
    End Property
    Public Property Stamina() As Integer
        Get
            Dim as1 As Integer = Me.staminaCounter.GetValue()
            Return as1
        End Get
        Set(ByVal e As Integer)
            Me.staminaCounter.SetValue(e)
        End Set
    End Property
    Public Property Luck() As Integer
        Get
            Dim as1 As Integer = Me.luckCounter.GetValue()
            Return as1
        End Get
        Set(ByVal e As Integer)
            Me.luckCounter.SetValue(e)
        End Set
    End Property
    Public Property Charisma() As Integer
        Get
            Dim as1 As Integer = Me.charismaCounter.GetValue()
            Return as1
        End Get
        Set(ByVal e As Integer)
            Me.charismaCounter.SetValue(e)
        End Set
    End Property

    Private Sub Initialize(ByRef id As String)
        Me.attackCounter = New Counter(id, 0, "")
        Me.defenseCounter = New Counter(id, 0, "")
        Me.speedCounter = New Counter(id, 0, "")
        Me.rangeCounter = New Counter(id, 0, "")
        Me.moraleCounter = New Counter(id, 0, "")
        Me.healthCounter = New Counter(id, 0, "")
        Me.armorCounter = New Counter(id, 0, "")
        Me.accuracyCounter = New Counter(id, 0, "")
        Me.evasionCounter = New Counter(id, 0, "")
        Me.trainingCounter = New Counter(id, 0, "")
        Me.supplyCounter = New Counter(id, 0, "")
        Me.staminaCounter = New Counter(id, 0, "")
        Me.luckCounter = New Counter(id, 0, "")
        Me.charismaCounter = New Counter(id, 0, "")
    End Sub

    Public Sub New(ByRef id As String)
        ' Initialize runs here, as it does in the parsing constructor, before any counter is used.
        Me.Initialize(id)
    End Sub

    Public Function Serialize() As String
        ' Holds fourteen values at index StatKind - 1, so Charisma (14) sits at index 13. They are
        ' joined by ";".
        Dim ary(13) As String
        ary(0) = Me.attackCounter.GetValue()
        ary(1) = Me.defenseCounter.GetValue()
        ary(2) = Me.speedCounter.GetValue()
        ary(3) = Me.rangeCounter.GetValue()
        ary(4) = Me.moraleCounter.GetValue()
        ary(5) = Me.healthCounter.GetValue()
        ary(6) = Me.armorCounter.GetValue()
        ary(7) = Me.accuracyCounter.GetValue()
        ary(8) = Me.evasionCounter.GetValue()
        ary(9) = Me.trainingCounter.GetValue()
        ary(10) = Me.supplyCounter.GetValue()
        ary(11) = Me.staminaCounter.GetValue()
        ary(12) = Me.luckCounter.GetValue()
        ary(13) = Me.charismaCounter.GetValue()
        Dim cmd As String = Join(ary, ";")
        Return cmd

    End Function
    Public Sub New(ByRef id As String, ByVal cmd As String)
        ' Needs fourteen ";"-separated integers in the order Serialize writes. Fewer fields throw
        ' IndexOutOfRangeException, and a non-number throws InvalidCastException.
        Dim ary() As String = cmd.Split(";"c)
        ' The id given to Initialize is built from the first field, which is the attack value.
        Me.Initialize("ID" & ary(0))
        Me.attackCounter.SetValue(CInt(ary(0)))
        Me.defenseCounter.SetValue(CInt(ary(1)))
        Me.speedCounter.SetValue(CInt(ary(2)))
        Me.rangeCounter.SetValue(CInt(ary(3)))
        Me.moraleCounter.SetValue(CInt(ary(4)))
        Me.healthCounter.SetValue(CInt(ary(5)))
        Me.armorCounter.SetValue(CInt(ary(6)))
        Me.accuracyCounter.SetValue(CInt(ary(7)))
        Me.evasionCounter.SetValue(CInt(ary(8)))
        Me.trainingCounter.SetValue(CInt(ary(9)))
        Me.supplyCounter.SetValue(CInt(ary(10)))
        Me.staminaCounter.SetValue(CInt(ary(11)))
        Me.luckCounter.SetValue(CInt(ary(12)))
        Me.charismaCounter.SetValue(CInt(ary(13)))
    End Sub


End Class
