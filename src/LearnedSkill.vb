''' <summary>
''' 船員のスキル 1 件（PartyRoster の skills の要素）。
''' </summary>
Public Class LearnedSkill

    ''' <summary>
    ''' Holds one crew member's skill record as three Counter-backed values (owner, skill, learned
    ''' flag) and converts it to and from a semicolon-separated save string. Both constructors run
    ''' CreateCounters first, since every property reads or writes a counter field. The data
    ''' constructor and Serialize use the same field order, so a string from Serialize rebuilds the
    ''' same values.
    ''' </summary>
    Private OwnerIdCounter As Counter
    Private SkillIdCounter As Counter
    Private LearnedCounter As Counter

    ''' <summary>キャラクターID</summary>
    Public Property OwnerId As Integer
        Get
            Return OwnerIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            OwnerIdCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>スキルID</summary>
    Public Property SkillId As Integer
        Get
            Return SkillIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            SkillIdCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>習得済み</summary>
    Public Property Learned As Boolean
        Get
            ' Only a stored 1 reads as True; any other number, such as 2, reads as False.
            Return LearnedCounter.GetValue() = 1
        End Get
        Set(ByVal value As Boolean)
            LearnedCounter.SetValue(If(value, 1, 0))
        End Set
    End Property

    Private Sub CreateCounters(ByVal key As String)
        OwnerIdCounter = New Counter(key, 0, "")
        SkillIdCounter = New Counter(key, 0, "")
        LearnedCounter = New Counter(key, 0, "")
    End Sub

    Public Sub New(ByVal key As String)
        CreateCounters(key)
    End Sub

    ''' <summary>Serialize の文字列（値を ";" でつないだもの）から作る</summary>
    Public Sub New(ByVal key As String, ByVal data As String)
        ' Expects at least three numeric parts: "3;12;1" gives owner 3, skill 12, learned. Fewer
        ' parts throw on indexing, a non-numeric part throws in CInt, and extra parts are ignored.
        Dim values() As String = data.Split(";"c)
        CreateCounters(key)
        OwnerIdCounter.SetValue(CInt(values(0)))
        SkillIdCounter.SetValue(CInt(values(1)))
        LearnedCounter.SetValue(CInt(values(2)))
    End Sub

    ''' <summary>保存用の文字列</summary>
    Public Function Serialize() As String
        Dim values(2) As String
        values(0) = CStr(OwnerIdCounter.GetValue())
        values(1) = CStr(SkillIdCounter.GetValue())
        values(2) = CStr(LearnedCounter.GetValue())
        Return String.Join(";", values)
    End Function
End Class
