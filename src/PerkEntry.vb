''' <summary>
''' 船員の特技 1 件（PartyRoster の perks の要素）。
''' </summary>
Public Class PerkEntry

    ''' <summary>
    ''' Holds one crew member's perk as two Counter-backed values, owner and perk, and converts them
    ''' to and from a semicolon-separated save string in that order. Both constructors call
    ''' CreateCounters before either property is used.
    ''' </summary>
    Private OwnerIdCounter As Counter
    Private PerkCounter As Counter

    ''' <summary>キャラクターID</summary>
    Public Property OwnerId As Integer
        Get
            Return OwnerIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            OwnerIdCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>特技</summary>
    Public Property Perk As PartyRoster.CombatPerk
        Get
            ' The perk is kept as a number in the counter and converted to PartyRoster.CombatPerk
            ' on read, so a stored value outside the enum still comes back as that number.
            Return PerkCounter.GetValue()
        End Get
        Set(ByVal value As PartyRoster.CombatPerk)
            PerkCounter.SetValue(value)
        End Set
    End Property

    Private Sub CreateCounters(ByVal key As String)
        OwnerIdCounter = New Counter(key, 0, "")
        PerkCounter = New Counter(key, 0, "")
    End Sub

    Public Sub New(ByVal key As String)
        CreateCounters(key)
    End Sub

    ''' <summary>Serialize の文字列（値を ";" でつないだもの）から作る</summary>
    Public Sub New(ByVal key As String, ByVal data As String)
        Dim values() As String = data.Split(";"c)
        CreateCounters(key)
        OwnerIdCounter.SetValue(CInt(values(0)))
        PerkCounter.SetValue(CInt(values(1)))
    End Sub

    ''' <summary>保存用の文字列</summary>
    Public Function Serialize() As String
        Dim values(1) As String
        values(0) = CStr(OwnerIdCounter.GetValue())
        values(1) = CStr(PerkCounter.GetValue())
        Return String.Join(";", values)
    End Function
End Class
