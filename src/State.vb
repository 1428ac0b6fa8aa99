Imports System.Math
''' <summary>
''' Plain holder for five attribute values with no range checks.
''' </summary>
Public Class Attributes
    Private dir_ As Integer
    Private hp_ As Integer
    Private ko_ As Integer
    Private maisu_ As Integer
    Private mbr_ As Integer

    Public Property Strength() As Integer
        Get
            Return dir_
        End Get
        Set(value As Integer)
            dir_ = value
        End Set
    End Property
    Public Property Dexterity() As Integer
        Get
            Return hp_
        End Get
        Set(value As Integer)
            hp_ = value
        End Set
    End Property
    Public Property Vitality() As Integer
        Get
            Return ko_
        End Get
        Set(value As Integer)
            ko_ = value
        End Set
    End Property
    Public Property Intellect() As Integer
        Get
            Return maisu_
        End Get
        Set(value As Integer)
            maisu_ = value
        End Set
    End Property
    Public Property Luck() As Integer
        Get
            Return mbr_
        End Get
        Set(value As Integer)
            mbr_ = value
        End Set
    End Property

End Class


Partial Public Class Unit


    Public Sub ReduceShield(amount As Integer)
        imrate_.Subtract(amount)
    End Sub

    Public Enum UnitStat
        Shield
        Power
        Agility
        Wisdom
        Vigor
        Fortune
        Focus

    End Enum


    Public Function GetLevel() As Integer
        Return base_.SkillId

    End Function

    Private Function StatRate(e As UnitStat) As Double
        ' The counter holds the rate in tenths, so a stored 10 means 1.0 and 15 means 1.5.
        Return imstat_(e).GetValue() / 10
    End Function

    Default Public ReadOnly Property Stat(e As UnitStat) As Integer
        Get
            Dim result As Integer
            Select Case e
                Case UnitStat.Shield
                    result = imrate_.GetValue()
                Case UnitStat.Power
                    ' The Double product is narrowed to Integer by rounding to the nearest
                    ' value, with ties going to even, not by truncation. Attack = 4 and rate
                    ' 1.3 give 26.
                    result = base_.Attack * 5 * StatRate(e)
                Case UnitStat.Agility
                    result = base_.Speed * 5 * StatRate(e)
                Case UnitStat.Wisdom
                    result = base_.MagicDefense * 5 * StatRate(e)
                Case UnitStat.Vigor
                    ' Vigor alone scales with rank. The "/" is floating division, so rank 1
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

    Public Property Health() As Integer
        Get
            Return lv_.GetValue()
        End Get
        Set(value As Integer)
            lv_.SetValue(value)
        End Set
    End Property
    Public Property Armor() As Integer
        Get
            Return xp_.GetValue()
        End Get
        Set(value As Integer)
            xp_.SetValue(value)
        End Set
    End Property
    Public Property Damage() As Integer
        Get
            Return yen_.GetValue()
        End Get
        Set(value As Integer)
            yen_.SetValue(value)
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
    Public Property Shield() As Integer
        Get
            Return imrate_.GetValue()
        End Get
        Set(value As Integer)
            imrate_.SetValue(value)
        End Set
    End Property

    ReadOnly Property Name() As String
        Get
            Return base_.Title
        End Get
    End Property

    ReadOnly Property Level() As Integer
        Get
            Return base_.SkillId
        End Get
    End Property

    ReadOnly Property Bonus() As Integer
        Get
            Return tax.GetValue()
        End Get
    End Property

    ReadOnly Property Cost() As Integer
        Get
            Return base_.Column9
        End Get
    End Property
    ReadOnly Property Weight() As Integer
        Get
            Return base_.ResistedCategory
        End Get
    End Property
    Public Function GetData() As WideRecord

        Return base_

    End Function
    ''' <summary>
    ''' InitializeCounters must run first, because the rank select below writes tax and imrate_
    ''' and reads imstat_ through StatRate. A rank outside 1 to 6 skips both writes, so Bonus
    ''' and Shield keep whatever InitializeCounters left.
    ''' </summary>
    Public Sub New(ByRef key As String, recordId As Integer)
        InitializeCounters(key)
        base_ = GameData.Index.GetCaveMonster(recordId)
        Select Case base_.Rank
            Case 1
                tax.SetValue(Calc.RandomBetween(3, 8))
                ' Shield is 20 plus ShieldFactor times 10 times a rank roll times the shield rate;
                ' rank 1 has no roll. With ShieldFactor = 2, a roll of 4 and a rate of 1.0, rank 2
                ' gives 20 + 2 * 10 * 4 * 1 = 100.
                imrate_.SetValue(CInt(20 + base_.ShieldFactor * 10 * StatRate(UnitStat.Shield)))
            Case 2
                tax.SetValue(Calc.RandomBetween(10, 20))
                imrate_.SetValue(CInt(20 + base_.ShieldFactor * 10 * Calc.RandomBetween(3, 5) * StatRate(UnitStat.Shield)))
            Case 3
                tax.SetValue(Calc.RandomBetween(20, 30))
                imrate_.SetValue(CInt(20 + base_.ShieldFactor * 10 * Calc.RandomBetween(7, 11) * StatRate(UnitStat.Shield)))
            Case 4
                tax.SetValue(Calc.RandomBetween(25, 35))
                imrate_.SetValue(CInt(20 + base_.ShieldFactor * 10 * Calc.RandomBetween(14, 18) * StatRate(UnitStat.Shield)))
            ' Ranks 5 and 6 share the same bonus and shield ranges.
            Case 5, 6
                tax.SetValue(Calc.RandomBetween(30, 40))
                imrate_.SetValue(CInt(20 + base_.ShieldFactor * 10 * Calc.RandomBetween(18, 22) * StatRate(UnitStat.Shield)))


        End Select


    End Sub

    ''' <summary>
    ''' Creates every counter under key. The rates imstat_(0..6) are stored in tenths and start at
    ''' 10, i.e. 1.0.
    ''' </summary>
    Private Sub InitializeCounters(ByRef key As String)
        lv_ = New Counter(key, 0, "")
        xp_ = New Counter(key, 0, "")
        yen_ = New Counter(key, 0, "")
        imrate_ = New Counter(key, 0, "")
        tax = New Counter(key, 0, "")
        For i As Integer = 0 To imstat_.Length - 1
            imstat_(i) = New Counter(key, 10, "")
        Next
    End Sub

    Private lv_ As Counter
    Private xp_ As Counter
    Private yen_ As Counter
    Private nickname_ As String
    Private imrate_ As Counter
    Private base_ As WideRecord
    Private imstat_() As Counter = New Counter(6) {}
    Private tax As Counter


End Class


''' <summary>
''' Colony state is kept in Counter fields that all share the key yh passed to the constructor.
''' </summary>
Public Class Colony

    ''' <summary>
    ''' Only Ration and Feast raise the reserve and lift a pause. Meal and Herb change stock and
    ''' limit only.
    ''' </summary>
    Public Sub ApplyTierBonus(food As CaveScreen.FoodKind)
        Select Case food
            Case CaveScreen.FoodKind.Fruit
                hp_.AddValue(100)
                sp_.AddValue(25)
            Case CaveScreen.FoodKind.Herb
                hp_.AddValue(150)
                sp_.AddValue(5)
                sit_.AddValue(1)
                If IsPaused Then
                    congeal_.SetValue(0)
                End If
            Case CaveScreen.FoodKind.Medicine
                hp_.AddValue(500)
                sp_.AddValue(5)
                sit_.AddValue(5)
                If IsPaused Then
                    congeal_.SetValue(0)
                End If
            Case CaveScreen.FoodKind.Meat
                hp_.AddValue(50)
                sp_.AddValue(50)
        End Select

    End Sub


    ''' <summary>
    ''' One turn in the cave. Satiety (Limit) falls by hunger, not below 0. A starving member
    ''' (Limit 0) or an overloaded party (over > 0) also loses hunger + over from Stock through
    ''' Consume, so such a member can fall.
    ''' </summary>
    Public Sub Starve(hunger As Integer, over As Integer)
        sp_.SetValue(Math.Max(0, sp_.GetValue() - hunger))
        If sp_.GetValue() = 0 OrElse over > 0 Then
            Consume(hunger + over)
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
    ''' even a later refill; only ClearAlert does.
    ''' </summary>
    Public Sub Consume(amount As Integer)
        hp_.Subtract(amount)

        If hp_.GetValue() <= 0 Then
            dead_.SetValue(1)
        End If

    End Sub

    Public Sub Deplete(amount As Integer)
        sit_.Subtract(amount)

    End Sub
    ''' <summary>
    ''' Zero means refill to the maximum, so adding exactly 0 is not possible. A negative value
    ''' subtracts.
    ''' </summary>
    Public Sub ResetReserve(Optional s As Integer = 0)
        If s = 0 Then
            sit_.SetValue(sit_.Maximum)
        Else

            sit_.AddValue(s)
        End If
    End Sub

    Public Sub ClearAlert()
        dead_.SetValue(0)

    End Sub
    ''' <summary>
    ''' Same rule as ResetReserve: zero refills stock to MaxStock, any other value is added.
    ''' </summary>
    Public Sub ResetStock(Optional s As Integer = 0)
        If s = 0 Then
            hp_.SetValue(hp_.Maximum)
        Else

            hp_.AddValue(s)
        End If
    End Sub

    ''' <summary>
    ''' Resource values run from 1 to 7 and product values from 8 to 17, so the two never
    ''' overlap.
    ''' </summary>
    Public Enum ResourceKind

        Food = 1
        Wood = 2
        Stone = 3
        Iron = 4

        Gold = 5
        Gem = 6
        Crystal = 7

    End Enum
    Public Enum ProductKind

        Bread = 8
        Plank = 9
        Brick = 10
        Tool = 11
        Weapon = 12
        Jewel = 13
        Potion = 14
        Cloth = 15
        Armor = 16
        Cart = 17
    End Enum
    ''' <summary>
    ''' Counters start at 0, and neither enum has a member with that value. A new colony reads
    ''' back an unnamed Product and Kind until they are set.
    ''' </summary>
    Public Property Product() As ProductKind
        Get
            Return see_.GetValue()
        End Get
        Set(value As ProductKind)
            see_.SetValue(value)
        End Set
    End Property

    Public Property Kind() As ResourceKind
        Get
            Return shinpou_.GetValue()
        End Get
        Set(value As ResourceKind)
            shinpou_.SetValue(value)
        End Set
    End Property

    Public ReadOnly Property Capacity() As Integer
        Get
            Return id_.GetValue()
        End Get

    End Property

    Public Property Stock() As Integer
        Get
            Return hp_.GetValue()
        End Get
        Set(value As Integer)
            hp_.SetValue(value)
        End Set
    End Property

    Public Property Limit() As Integer
        Get
            Return sp_.GetValue()
        End Get
        Set(value As Integer)
            sp_.SetValue(value)
        End Set
    End Property

    Public Property Progress() As Integer
        Get
            Return on_.GetValue()
        End Get
        Set(value As Integer)
            on_.SetValue(value)
        End Set
    End Property

    Public Property MaxStock() As Integer
        Get
            Return hp_.Maximum
        End Get
        Set(value As Integer)
            hp_.Maximum = value
        End Set
    End Property

    Public ReadOnly Property IsAlerted() As Boolean
        Get
            If dead_.GetValue() = 0 Then
                Return False
            Else
                Return True
            End If


        End Get
    End Property

    Public Property Bonus() As Integer
        Get
            Return exp_.GetValue()
        End Get
        Set(value As Integer)
            exp_.SetValue(value)
        End Set
    End Property
    Public ReadOnly Property Reserve() As Integer
        Get
            Return sit_.GetValue()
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
    ''' ka becomes Capacity, sp becomes Progress, and hp becomes both Stock and MaxStock. st and
    ''' sit go through the Counter constructor for Bonus and Reserve, and sit is also the
    ''' reserve maximum. Limit always starts at 100 with a maximum of 100.
    ''' </summary>
    Public Sub New(ka As Integer, sp As Integer, hp As Integer, st As Integer, sit As Integer, yh As String)
        id_ = New Counter(yh, 0, "")
        hp_ = New Counter(yh, 0, "")
        sp_ = New Counter(yh, 0, "")
        on_ = New Counter(yh, 0, "")
        dead_ = New Counter(yh, 0, "")
        ido_ = New Counter(yh, 0, "")
        exp_ = New Counter(yh, st, "")
        sit_ = New Counter(yh, sit, "")
        shinpou_ = New Counter(yh, 0, "")
        see_ = New Counter(yh, 0, "")
        congeal_ = New Counter(yh, 0, "")


        id_.SetValue(ka)
        hp_.SetValue(hp)
        hp_.Maximum = hp
        sp_.SetValue(100)
        sp_.Maximum = 100
        on_.SetValue(sp)
        sit_.Maximum = sit

    End Sub

    Private id_ As Counter

    Private hp_ As Counter
    Private sp_ As Counter
    Private on_ As Counter
    Private dead_ As Counter
    Private ido_ As Counter
    Private exp_ As Counter
    Private sit_ As Counter
    Private shinpou_ As Counter
    Private see_ As Counter
    Private congeal_ As Counter


End Class
