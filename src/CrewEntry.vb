''' <summary>
''' 船員一人の加入状況。値は ';' で区切って保存する (順は CrewId;Role;Joined;Recruitable;Experience;成長6つ)。
''' </summary>
Public Class CrewEntry
    ''' <summary>
    ''' Each field is a Counter, so values are kept only in masked form. All eleven get the key
    ''' passed to 初期設定.
    ''' </summary>
    Private z船員ID As Counter
    Private z役職 As Counter
    Private z同行 As Counter
    Private z加入可能 As Counter
    Private z経験値 As Counter
    Private z体力成長 As Counter
    Private z筋力成長 As Counter
    Private z素早さ成長 As Counter
    Private z知力成長 As Counter
    Private z精神力成長 As Counter
    Private z魅力成長 As Counter

    ''' <summary>船員ID</summary>
    Public Property CrewId() As Integer
        Get
            Return CInt(z船員ID.GetValue())
        End Get
        Set(ByVal value As Integer)
            z船員ID.SetValue(value)
        End Set
    End Property
    ''' <summary>役職 (PartyRoster.ShipRole)</summary>
    Public Property Role() As Integer
        Get
            Return CInt(z役職.GetValue())
        End Get
        Set(ByVal value As Integer)
            z役職.SetValue(value)
        End Set
    End Property
    ''' <summary>同行中</summary>
    Public Property Joined() As Boolean
        Get
            ' Joined reads true only for a stored 1. The setter writes only 1 or 0.
            Return z同行.GetValue() = 1
        End Get
        Set(ByVal value As Boolean)
            z同行.SetValue(If(value, 1, 0))
        End Set
    End Property
    ''' <summary>仲間にできる</summary>
    Public Property Recruitable() As Boolean
        Get
            Return z加入可能.GetValue() = 1
        End Get
        Set(ByVal value As Boolean)
            z加入可能.SetValue(If(value, 1, 0))
        End Set
    End Property
    ''' <summary>経験値</summary>
    Public Property Experience() As Integer
        Get
            Return CInt(z経験値.GetValue())
        End Get
        Set(ByVal value As Integer)
            z経験値.SetValue(value)
        End Set
    End Property
    ''' <summary>体力の成長</summary>
    Public Property VitalityGrowth() As Integer
        Get
            Return CInt(z体力成長.GetValue())
        End Get
        Set(ByVal value As Integer)
            z体力成長.SetValue(value)
        End Set
    End Property
    ''' <summary>筋力の成長</summary>
    Public Property StrengthGrowth() As Integer
        Get
            Return CInt(z筋力成長.GetValue())
        End Get
        Set(ByVal value As Integer)
            z筋力成長.SetValue(value)
        End Set
    End Property
    ''' <summary>素早さの成長</summary>
    Public Property AgilityGrowth() As Integer
        Get
            Return CInt(z素早さ成長.GetValue())
        End Get
        Set(ByVal value As Integer)
            z素早さ成長.SetValue(value)
        End Set
    End Property
    ''' <summary>知力の成長</summary>
    Public Property IntelligenceGrowth() As Integer
        Get
            Return CInt(z知力成長.GetValue())
        End Get
        Set(ByVal value As Integer)
            z知力成長.SetValue(value)
        End Set
    End Property
    ''' <summary>精神力の成長</summary>
    Public Property SpiritGrowth() As Integer
        Get
            Return CInt(z精神力成長.GetValue())
        End Get
        Set(ByVal value As Integer)
            z精神力成長.SetValue(value)
        End Set
    End Property
    ''' <summary>魅力の成長</summary>
    Public Property CharmGrowth() As Integer
        Get
            Return CInt(z魅力成長.GetValue())
        End Get
        Set(ByVal value As Integer)
            z魅力成長.SetValue(value)
        End Set
    End Property

    Public Function Serialize() As String
        ' The upper bound 10 gives eleven slots. Their order must match the indexes the
        ' two-argument constructor reads.
        Dim 結合データ(10) As String
        結合データ(0) = CStr(z船員ID.GetValue())
        結合データ(1) = CStr(z役職.GetValue())
        結合データ(2) = CStr(z同行.GetValue())
        結合データ(3) = CStr(z加入可能.GetValue())
        結合データ(4) = CStr(z経験値.GetValue())
        結合データ(5) = CStr(z体力成長.GetValue())
        結合データ(6) = CStr(z筋力成長.GetValue())
        結合データ(7) = CStr(z素早さ成長.GetValue())
        結合データ(8) = CStr(z知力成長.GetValue())
        結合データ(9) = CStr(z精神力成長.GetValue())
        結合データ(10) = CStr(z魅力成長.GetValue())
        ' The result looks like "12;3;1;0;250;1;2;0;1;0;2": ID, role, joined, recruitable,
        ' experience, then the six growth values.
        Return Join(結合データ, ";"c)
    End Function

    ''' <summary>
    ''' Makes all eleven counters with the caller's key, every value starting at 0.
    ''' </summary>
    Public Sub New(ByRef 引数 As String)
        初期設定(引数)
    End Sub

    Public Sub New(ByRef 引数 As String, ByVal 内容 As String)
        ' Needs at least eleven ";"-separated integers. Fewer raise IndexOutOfRangeException, and
        ' a non-number makes CInt throw.
        Dim 分解済みデータ() As String = 内容.Split(";"c)

        初期設定("ID" + 分解済みデータ(0))
        ' The counter key is "ID" plus the first field, so "12;..." gives "ID12". Fields are read
        ' back in Serialize's order.
        z船員ID.SetValue(CInt(分解済みデータ(0)))
        z役職.SetValue(CInt(分解済みデータ(1)))
        ' Joined and Recruitable are restored as raw numbers, so any stored value other than 1
        ' reads as False.
        z同行.SetValue(CInt(分解済みデータ(2)))
        z加入可能.SetValue(CInt(分解済みデータ(3)))
        z経験値.SetValue(CInt(分解済みデータ(4)))
        z体力成長.SetValue(CInt(分解済みデータ(5)))
        z筋力成長.SetValue(CInt(分解済みデータ(6)))
        z素早さ成長.SetValue(CInt(分解済みデータ(7)))
        z知力成長.SetValue(CInt(分解済みデータ(8)))
        z精神力成長.SetValue(CInt(分解済みデータ(9)))
        z魅力成長.SetValue(CInt(分解済みデータ(10)))
    End Sub

    ''' <summary>
    ''' Must run before any property is used, because the counters are Nothing until this creates
    ''' them.
    ''' </summary>
    Private Sub 初期設定(ByVal 引数 As String)
        z船員ID = New Counter(引数, 0, "")
        z役職 = New Counter(引数, 0, "")
        z同行 = New Counter(引数, 0, "")
        z加入可能 = New Counter(引数, 0, "")
        z経験値 = New Counter(引数, 0, "")
        z体力成長 = New Counter(引数, 0, "")
        z筋力成長 = New Counter(引数, 0, "")
        z素早さ成長 = New Counter(引数, 0, "")
        z知力成長 = New Counter(引数, 0, "")
        z精神力成長 = New Counter(引数, 0, "")
        z魅力成長 = New Counter(引数, 0, "")
    End Sub
End Class
