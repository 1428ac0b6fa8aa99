''' <summary>
''' Holds one island row read from comma-separated text. Fields are set only by Parse and
''' exposed read-only.
''' </summary>
Public Class IslandRecord
    ''' <summary>
    ''' Each field keeps the value the last Parse call gave it. Before any call, the Integer fields
    ''' are 0 and mName is Nothing.
    ''' </summary>
    Private mId As Integer
    Private mName As String
    Private mGender As Integer
    Private mRaceId As Integer
    Private mWealth As Integer
    Private mGrowthBonus As Integer
    Private mVitality As Integer
    Private mStrength As Integer
    Private mAgility As Integer
    Private mIntelligence As Integer
    Private mSpirit As Integer
    Private mCharm As Integer
    Private mFirstSkillId As Integer
    Private mSecondSkillId As Integer
    Private mLearnedSkillCount As Integer
    Private mMaxSp As Integer
    Private mRecruitConditionId As Integer
    Private mHomeIslandId As Integer
    Private mBodyTrait As Integer
    Private mBattleTrait As Integer
    Private mRoleTrait As Integer


    ''' <summary>
    ''' Splits the line on commas and converts each field by fixed position, index 0 to 20, so a
    ''' line needs at least 21 fields; any fields past index 20 are ignored. Too few fields throw
    ''' IndexOutOfRangeException. Text CInt cannot convert, including an empty field, throws
    ''' InvalidCastException. Fields assigned before a failure keep their new values. CInt rounds
    ''' decimal text to the nearest even integer, so "2.5" stores 2 and "3.5" stores 4.
    ''' </summary>
    Public Sub Parse(line As String)
        ' Split does no quoting or trimming, so a comma inside the name shifts every later field
        ' by one. For example, "1,A,B,0,..." passes "B" to CInt for Gender, which throws.
        Dim items() As String = line.Split(","c)

        ' Index 0 has no IslandField member, because the enum starts at Name = 1.
        mId = CInt(items(0))
        ' Name is the only field stored as text, and it is copied from the split exactly,
        ' including any surrounding spaces.
        mName = items(1)
        mGender = CInt(items(2))
        mRaceId = CInt(items(3))
        mWealth = CInt(items(4))
        mGrowthBonus = CInt(items(5))
        mVitality = CInt(items(6))
        mStrength = CInt(items(7))
        mAgility = CInt(items(8))
        mIntelligence = CInt(items(9))
        mSpirit = CInt(items(10))
        mCharm = CInt(items(11))
        mFirstSkillId = CInt(items(12))
        mSecondSkillId = CInt(items(13))
        mLearnedSkillCount = CInt(items(14))
        mMaxSp = CInt(items(15))
        mRecruitConditionId = CInt(items(16))
        mHomeIslandId = CInt(items(17))
        mBodyTrait = CInt(items(18))
        mBattleTrait = CInt(items(19))
        mRoleTrait = CInt(items(20))
    End Sub


    ''' <summary>
    ''' Name through RoleTrait equal the split index that Parse reads each field from. Index 2,
    ''' Gender, has no member here.
    ''' </summary>
    Enum IslandField
        Name = 1
        RaceId = 3
        Wealth = 4
        GrowthBonus = 5
        Vitality = 6
        Strength = 7
        Agility = 8
        Intelligence = 9
        Spirit = 10

        Charm = 11
        FirstSkillId = 12
        SecondSkillId = 13
        LearnedSkillCount = 14
        MaxSp = 15
        RecruitConditionId = 16
        HomeIslandId = 17
        BodyTrait = 18
        BattleTrait = 19
        RoleTrait = 20
        ''' <summary>
        ''' Index 21 is past the last field Parse reads, and the class has no backing field or
        ''' property for it.
        ''' </summary>
        Reserve = 21
    End Enum

    ''' <summary>
    ''' Each property only returns its backing field, so reading one never parses or checks
    ''' anything.
    ''' </summary>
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

    Public ReadOnly Property Gender As Integer
        Get
            Return mGender
        End Get
    End Property

    Public ReadOnly Property RaceId As Integer
        Get
            Return mRaceId
        End Get
    End Property

    Public ReadOnly Property Wealth As Integer
        Get
            Return mWealth
        End Get
    End Property

    Public ReadOnly Property GrowthBonus As Integer
        Get
            Return mGrowthBonus
        End Get
    End Property

    Public ReadOnly Property Vitality As Integer
        Get
            Return mVitality
        End Get
    End Property

    Public ReadOnly Property Strength As Integer
        Get
            Return mStrength
        End Get
    End Property

    Public ReadOnly Property Agility As Integer
        Get
            Return mAgility
        End Get
    End Property

    Public ReadOnly Property Intelligence As Integer
        Get
            Return mIntelligence
        End Get
    End Property

    Public ReadOnly Property Spirit As Integer
        Get
            Return mSpirit
        End Get
    End Property

    Public ReadOnly Property Charm As Integer
        Get
            Return mCharm
        End Get
    End Property

    Public ReadOnly Property FirstSkillId As Integer
        Get
            Return mFirstSkillId
        End Get
    End Property

    Public ReadOnly Property SecondSkillId As Integer
        Get
            Return mSecondSkillId
        End Get
    End Property

    Public ReadOnly Property LearnedSkillCount As Integer
        Get
            Return mLearnedSkillCount
        End Get
    End Property

    Public ReadOnly Property MaxSp As Integer
        Get
            Return mMaxSp
        End Get
    End Property

    Public ReadOnly Property RecruitConditionId As Integer
        Get
            Return mRecruitConditionId
        End Get
    End Property

    Public ReadOnly Property HomeIslandId As Integer
        Get
            Return mHomeIslandId
        End Get
    End Property

    Public ReadOnly Property BodyTrait As Integer
        Get
            Return mBodyTrait
        End Get
    End Property

    Public ReadOnly Property BattleTrait As Integer
        Get
            Return mBattleTrait
        End Get
    End Property

    Public ReadOnly Property RoleTrait As Integer
        Get
            Return mRoleTrait
        End Get
    End Property
End Class
