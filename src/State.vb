Imports System.Math
''' <summary>
''' Plain holder for five attribute values with no range checks.
''' </summary>
Public Class Attributes
    Private id_ As Integer
    Private actorId_ As Integer
    Private kind_ As Integer
    Private turnsLeft_ As Integer
    Private amount_ As Integer

    Public Property Id() As Integer
        Get
            Return id_
        End Get
        Set(value As Integer)
            id_ = value
        End Set
    End Property
    Public Property ActorId() As Integer
        Get
            Return actorId_
        End Get
        Set(value As Integer)
            actorId_ = value
        End Set
    End Property
    Public Property Kind() As Integer
        Get
            Return kind_
        End Get
        Set(value As Integer)
            kind_ = value
        End Set
    End Property
    Public Property TurnsLeft() As Integer
        Get
            Return turnsLeft_
        End Get
        Set(value As Integer)
            turnsLeft_ = value
        End Set
    End Property
    Public Property Amount() As Integer
        Get
            Return amount_
        End Get
        Set(value As Integer)
            amount_ = value
        End Set
    End Property

End Class


Partial Public Class Unit


    Public Sub TakeDamage(amount As Integer)
        health_.Subtract(amount)
    End Sub

    Public Enum UnitStat
        Health
        Attack
        Agility
        MagicDefense
        Defense
        Fortune
        Focus

    End Enum


    Public Function GetSkillId() As Integer
        Return base_.SkillId

    End Function

    Private Function StatRate(e As UnitStat) As Double
        ' The counter holds the rate in tenths, so a stored 10 means 1.0 and 15 means 1.5.
        Return statRates_(e).GetValue() / 10
    End Function

    Default Public ReadOnly Property Stat(e As UnitStat) As Integer
        Get
            Dim result As Integer
            Select Case e
                Case UnitStat.Health
                    result = health_.GetValue()
                Case UnitStat.Attack
                    ' The Double product is narrowed to Integer by rounding to the nearest
                    ' value, with ties going to even, not by truncation. Attack = 4 and rate
                    ' 1.3 give 26.
                    result = base_.Attack * 5 * StatRate(e)
                Case UnitStat.Agility
                    result = base_.Speed * 5 * StatRate(e)
                Case UnitStat.MagicDefense
                    result = base_.MagicDefense * 5 * StatRate(e)
                Case UnitStat.Defense
                    ' Defense alone scales with rank. The "/" is floating division, so rank 1
                    ' gives a factor of 1.5, not 1. Defense = 3, rank 2 and rate 1.0 give 3 *
                    ' 5 * 2 * 1 = 30.
                    result = base_.Defense * 5 * (1 + base_.Rank * 50 / 100) * StatRate(e)
                Case UnitStat.Fortune
                    result = base_.Column7 * 5 * StatRate(e)
                Case UnitStat.Focus
                    ' Focus ignores the catalog record and depends only on its rate.
                    result = 80 * StatRate(e)

            End Select

            Return result
        End Get

    End Property

    Public Property Serial() As Integer
        Get
            Return serial_.GetValue()
        End Get
        Set(value As Integer)
            serial_.SetValue(value)
        End Set
    End Property
    Public Property GroupId() As Integer
        Get
            Return groupId_.GetValue()
        End Get
        Set(value As Integer)
            groupId_.SetValue(value)
        End Set
    End Property
    Public Property Position() As Integer
        Get
            Return position_.GetValue()
        End Get
        Set(value As Integer)
            position_.SetValue(value)
        End Set
    End Property

    Public Property Label() As String
        Get
            Return nickname_
        End Get
        Set(value As String)
            ' Only the first assignment takes effect, stored as the catalog title followed by
            ' the value. Later sets are ignored. A Nothing nickname also compares equal to "",
            ' so an unset label accepts the first value.
            If nickname_ = "" Then
                nickname_ = base_.Title & value
            End If

        End Set
    End Property
    Public Property Health() As Integer
        Get
            Return health_.GetValue()
        End Get
        Set(value As Integer)
            health_.SetValue(value)
        End Set
    End Property

    ReadOnly Property Name() As String
        Get
            Return base_.Title
        End Get
    End Property

    ReadOnly Property SkillId() As Integer
        Get
            Return base_.SkillId
        End Get
    End Property

    ReadOnly Property Level() As Integer
        Get
            Return level_.GetValue()
        End Get
    End Property

    ReadOnly Property Cost() As Integer
        Get
            Return base_.Column9
        End Get
    End Property
    ReadOnly Property ResistedElement() As Integer
        Get
            Return base_.ResistedCategory
        End Get
    End Property
    Public Function GetData() As WideRecord

        Return base_

    End Function
    ''' <summary>
    ''' InitializeCounters must run first, because the rank select below writes level_ and health_
    ''' and reads statRates_ through StatRate. A rank outside 1 to 6 skips both writes, so Level
    ''' and Health keep whatever InitializeCounters left.
    ''' </summary>
    Public Sub New(ByRef key As String, recordId As Integer)
        InitializeCounters(key)
        base_ = GameData.Index.GetCaveMonster(recordId)
        Select Case base_.Rank
            Case 1
                level_.SetValue(Calc.RandomBetween(3, 8))
                ' Health is 20 plus ShieldFactor times 10 times a rank roll times the shield rate;
                ' rank 1 has no roll. With ShieldFactor = 2, a roll of 4 and a rate of 1.0, rank 2
                ' gives 20 + 2 * 10 * 4 * 1 = 100.
                health_.SetValue(CInt(20 + base_.ShieldFactor * 10 * StatRate(UnitStat.Health)))
            Case 2
                level_.SetValue(Calc.RandomBetween(10, 20))
                health_.SetValue(CInt(20 + base_.ShieldFactor * 10 * Calc.RandomBetween(3, 5) * StatRate(UnitStat.Health)))
            Case 3
                level_.SetValue(Calc.RandomBetween(20, 30))
                health_.SetValue(CInt(20 + base_.ShieldFactor * 10 * Calc.RandomBetween(7, 11) * StatRate(UnitStat.Health)))
            Case 4
                level_.SetValue(Calc.RandomBetween(25, 35))
                health_.SetValue(CInt(20 + base_.ShieldFactor * 10 * Calc.RandomBetween(14, 18) * StatRate(UnitStat.Health)))
            ' Ranks 5 and 6 share the same bonus and shield ranges.
            Case 5, 6
                level_.SetValue(Calc.RandomBetween(30, 40))
                health_.SetValue(CInt(20 + base_.ShieldFactor * 10 * Calc.RandomBetween(18, 22) * StatRate(UnitStat.Health)))


        End Select


    End Sub

    ''' <summary>
    ''' Creates every counter under key. The rates statRates_(0..6) are stored in tenths and start at
    ''' 10, i.e. 1.0.
    ''' </summary>
    Private Sub InitializeCounters(ByRef key As String)
        serial_ = New Counter(key, 0, "")
        groupId_ = New Counter(key, 0, "")
        position_ = New Counter(key, 0, "")
        health_ = New Counter(key, 0, "")
        level_ = New Counter(key, 0, "")
        For i As Integer = 0 To statRates_.Length - 1
            statRates_(i) = New Counter(key, 10, "")
        Next
    End Sub

    Private serial_ As Counter
    Private groupId_ As Counter
    Private position_ As Counter
    Private nickname_ As String
    Private health_ As Counter
    Private base_ As WideRecord
    Private statRates_() As Counter = New Counter(6) {}
    Private level_ As Counter


End Class


''' <summary>
''' Colony state is kept in Counter fields that all share the key passed to the constructor.
''' </summary>
Public Class Colony

    ''' <summary>
    ''' Only Herb and Medicine raise the reserve and lift a pause. Fruit and Meat change stock and
    ''' limit only.
    ''' </summary>
    Public Sub Eat(food As CaveScreen.FoodKind)
        Select Case food
            Case CaveScreen.FoodKind.Fruit
                health_.AddValue(100)
                satiety_.AddValue(25)
            Case CaveScreen.FoodKind.Herb
                health_.AddValue(150)
                satiety_.AddValue(5)
                sp_.AddValue(1)
                If IsPaused Then
                    congeal_.SetValue(0)
                End If
            Case CaveScreen.FoodKind.Medicine
                health_.AddValue(500)
                satiety_.AddValue(5)
                sp_.AddValue(5)
                If IsPaused Then
                    congeal_.SetValue(0)
                End If
            Case CaveScreen.FoodKind.Meat
                health_.AddValue(50)
                satiety_.AddValue(50)
        End Select

    End Sub


    ''' <summary>
    ''' One turn in the cave. Satiety falls by hunger, not below 0. A starving member
    ''' (Satiety 0) or an overloaded party (over > 0) also loses hunger + over from Health through
    ''' TakeDamage, so such a member can fall.
    ''' </summary>
    Public Sub Starve(hunger As Integer, over As Integer)
        satiety_.SetValue(Math.Max(0, satiety_.GetValue() - hunger))
        If satiety_.GetValue() = 0 OrElse over > 0 Then
            TakeDamage(hunger + over)
        End If
    End Sub

    ''' <summary>
    ''' Any nonzero mode counts as paused in IsPaused.
    ''' </summary>
    Public Sub SetMode(mode As Integer)
        congeal_.SetValue(mode)

    End Sub
    ''' <summary>
    ''' The alert is raised once stock reaches zero or below. Nothing here lowers it again, not
    ''' even a later refill; only Revive does.
    ''' </summary>
    Public Sub TakeDamage(amount As Integer)
        health_.Subtract(amount)

        If health_.GetValue() <= 0 Then
            dead_.SetValue(1)
        End If

    End Sub

    Public Sub SpendSp(amount As Integer)
        sp_.Subtract(amount)

    End Sub
    ''' <summary>
    ''' Zero means refill to the maximum, so adding exactly 0 is not possible. A negative value
    ''' subtracts.
    ''' </summary>
    Public Sub RestoreSp(Optional amount As Integer = 0)
        If amount = 0 Then
            sp_.SetValue(sp_.Maximum)
        Else

            sp_.AddValue(amount)
        End If
    End Sub

    Public Sub Revive()
        dead_.SetValue(0)

    End Sub
    ''' <summary>
    ''' Same rule as RestoreSp: zero refills stock to MaxHealth, any other value is added.
    ''' </summary>
    Public Sub RestoreHealth(Optional amount As Integer = 0)
        If amount = 0 Then
            health_.SetValue(health_.Maximum)
        Else

            health_.AddValue(amount)
        End If
    End Sub

    ''' <summary>
    ''' Resource values run from 1 to 7 and product values from 8 to 17, so the two never
    ''' overlap.
    ''' </summary>
    Public Enum ResourceKind

        Glutton = 1
        LightEater = 2
        Carnivore = 3
        Vegetarian = 4

        Strong = 5
        Lucky = 6
        Unlucky = 7

    End Enum
    Public Enum ProductKind

        Sturdy = 8
        Frail = 9
        Swift = 10
        Lonely = 11
        Gambler = 12
        LikesMen = 13
        LikesWomen = 14
        Practical = 15
        KeenEyed = 16
        Nearsighted = 17
    End Enum
    ''' <summary>
    ''' Counters start at 0, and neither enum has a member with that value. A new colony reads
    ''' back an unnamed CombatTrait and DietTrait until they are set.
    ''' </summary>
    Public Property CombatTrait() As ProductKind
        Get
            Return combatTrait_.GetValue()
        End Get
        Set(value As ProductKind)
            combatTrait_.SetValue(value)
        End Set
    End Property

    Public Property DietTrait() As ResourceKind
        Get
            Return dietTrait_.GetValue()
        End Get
        Set(value As ResourceKind)
            dietTrait_.SetValue(value)
        End Set
    End Property

    Public ReadOnly Property CrewId() As Integer
        Get
            Return crewId_.GetValue()
        End Get

    End Property

    Public Property Health() As Integer
        Get
            Return health_.GetValue()
        End Get
        Set(value As Integer)
            health_.SetValue(value)
        End Set
    End Property

    Public Property Satiety() As Integer
        Get
            Return satiety_.GetValue()
        End Get
        Set(value As Integer)
            satiety_.SetValue(value)
        End Set
    End Property

    Public Property Position() As Integer
        Get
            Return position_.GetValue()
        End Get
        Set(value As Integer)
            position_.SetValue(value)
        End Set
    End Property

    Public Property MaxHealth() As Integer
        Get
            Return health_.Maximum
        End Get
        Set(value As Integer)
            health_.Maximum = value
        End Set
    End Property

    Public ReadOnly Property IsDead() As Boolean
        Get
            If dead_.GetValue() = 0 Then
                Return False
            Else
                Return True
            End If


        End Get
    End Property

    Public Property Strength() As Integer
        Get
            Return strength_.GetValue()
        End Get
        Set(value As Integer)
            strength_.SetValue(value)
        End Set
    End Property
    Public ReadOnly Property Sp() As Integer
        Get
            Return sp_.GetValue()
        End Get
    End Property
    Public ReadOnly Property IsPaused() As Boolean
        Get

            If congeal_.GetValue() = 0 Then
                Return False
            Else
                Return True
            End If


        End Get
    End Property
    ''' <summary>
    ''' crewId becomes CrewId, position becomes Position, and health becomes both Health and MaxHealth. strength and
    ''' maxSp go through the Counter constructor for Strength and Sp, and maxSp is also the
    ''' reserve maximum. Satiety always starts at 100 with a maximum of 100.
    ''' </summary>
    Public Sub New(crewId As Integer, position As Integer, health As Integer, strength As Integer, maxSp As Integer, key As String)
        crewId_ = New Counter(key, 0, "")
        health_ = New Counter(key, 0, "")
        satiety_ = New Counter(key, 0, "")
        position_ = New Counter(key, 0, "")
        dead_ = New Counter(key, 0, "")
        ido_ = New Counter(key, 0, "")
        strength_ = New Counter(key, strength, "")
        sp_ = New Counter(key, maxSp, "")
        dietTrait_ = New Counter(key, 0, "")
        combatTrait_ = New Counter(key, 0, "")
        congeal_ = New Counter(key, 0, "")


        crewId_.SetValue(crewId)
        health_.SetValue(health)
        health_.Maximum = health
        satiety_.SetValue(100)
        satiety_.Maximum = 100
        position_.SetValue(position)
        sp_.Maximum = maxSp

    End Sub

    Private crewId_ As Counter

    Private health_ As Counter
    Private satiety_ As Counter
    Private position_ As Counter
    Private dead_ As Counter
    Private ido_ As Counter
    Private strength_ As Counter
    Private sp_ As Counter
    Private dietTrait_ As Counter
    Private combatTrait_ As Counter
    Private congeal_ As Counter


End Class
