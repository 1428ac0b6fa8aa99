''' <summary>
''' Holds ten integer stats, six yes/no flags stored as numbers, one label and two more stats.
''' The field order here is the order used by ReadSlot, Serialize and the parsing constructor.
''' </summary>
Public Class PlayerStats

    Private pStat1 As Counter
    Private pStat2 As Counter
    Private pStat3 As Counter
    Private pStat4 As Counter
    Private pStat5 As Counter
    Private pStat6 As Counter
    Private pStat7 As Counter
    Private pStat8 As Counter
    Private pStat9 As Counter
    Private pStat10 As Counter
    Private pFlag1 As Counter
    Private pFlag2 As Counter
    Private pFlag3 As Counter
    Private pFlag4 As Counter
    Private pFlag5 As Counter
    Private pFlag6 As Counter
    Private pLabel As String
    Private pStat11 As Counter
    Private pStat12 As Counter

    ''' <summary>
    ''' An unknown kind returns 0, which is also an ordinary stored value, so a caller cannot
    ''' tell a bad kind from a zero stat. The label has no slot.
    ''' </summary>
    Public Function ReadSlot(ByVal kind As StatKind) As Integer
        Dim result As Integer
        Select Case kind
            Case StatKind.Slot1
                result = CInt(pStat1.GetValue())
            Case StatKind.Slot2
                result = CInt(pStat2.GetValue())
            Case StatKind.Slot3
                result = CInt(pStat3.GetValue())
            Case StatKind.Slot4
                result = CInt(pStat4.GetValue())
            Case StatKind.Slot5
                result = CInt(pStat5.GetValue())
            Case StatKind.Slot6
                result = CInt(pStat6.GetValue())
            Case StatKind.Slot7
                result = CInt(pStat7.GetValue())
            Case StatKind.Slot8
                result = CInt(pStat8.GetValue())
            Case StatKind.Slot9
                result = CInt(pStat9.GetValue())
            Case StatKind.Slot10
                result = CInt(pStat10.GetValue())
            ' Slots 11 to 16 read the six flags as raw numbers, so they can return values
            ' other than 0 and 1.
            Case StatKind.Slot11
                result = CInt(pFlag1.GetValue())
            Case StatKind.Slot12
                result = CInt(pFlag2.GetValue())
            Case StatKind.Slot13
                result = CInt(pFlag3.GetValue())
            Case StatKind.Slot14
                result = CInt(pFlag4.GetValue())
            Case StatKind.Slot15
                result = CInt(pFlag5.GetValue())
            Case StatKind.Slot16
                result = CInt(pFlag6.GetValue())
            ' Slots 17 and 18 follow the flags, matching their position after the label in the
            ' saved line.
            Case StatKind.Slot17
                result = CInt(pStat11.GetValue())
            Case StatKind.Slot18
                result = CInt(pStat12.GetValue())
            ' This also covers 0 and any cast value outside 1 to 18.
            Case Else
                result = 0
        End Select
        ' CInt throws OverflowException if the stored value is outside the Integer range.
        Return result
    End Function

    Public Property Stat1() As Integer
        Get
            Return CInt(pStat1.GetValue())
        End Get
        Set(ByVal value As Integer)
            pStat1.SetValue(value)
        End Set
    End Property

    Public Property Stat2() As Integer
        Get
            Return CInt(pStat2.GetValue())
        End Get
        Set(ByVal value As Integer)
            pStat2.SetValue(value)
        End Set
    End Property

    Public Property Stat3() As Integer
        Get
            Return CInt(pStat3.GetValue())
        End Get
        Set(ByVal value As Integer)
            pStat3.SetValue(value)
        End Set
    End Property

    Public Property Stat4() As Integer
        Get
            Return CInt(pStat4.GetValue())
        End Get
        Set(ByVal value As Integer)
            pStat4.SetValue(value)
        End Set
    End Property

    Public Property Stat5() As Integer
        Get
            Return CInt(pStat5.GetValue())
        End Get
        Set(ByVal value As Integer)
            pStat5.SetValue(value)
        End Set
    End Property

    Public Property Stat6() As Integer
        Get
            Return CInt(pStat6.GetValue())
        End Get
        Set(ByVal value As Integer)
            pStat6.SetValue(value)
        End Set
    End Property

    Public Property Stat7() As Integer
        Get
            Return CInt(pStat7.GetValue())
        End Get
        Set(ByVal value As Integer)
            pStat7.SetValue(value)
        End Set
    End Property

    Public Property Stat8() As Integer
        Get
            Return CInt(pStat8.GetValue())
        End Get
        Set(ByVal value As Integer)
            pStat8.SetValue(value)
        End Set
    End Property

    Public Property Stat9() As Integer
        Get
            Return CInt(pStat9.GetValue())
        End Get
        Set(ByVal value As Integer)
            pStat9.SetValue(value)
        End Set
    End Property

    Public Property Stat10() As Integer
        Get
            Return CInt(pStat10.GetValue())
        End Get
        Set(ByVal value As Integer)
            pStat10.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Only a stored 1 reads as True. Any other number, such as a 2 restored from a saved line,
    ''' reads as False. The setter only ever writes 1 or 0.
    ''' </summary>
    Public Property Flag1() As Boolean
        Get
            If pFlag1.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                pFlag1.SetValue(1L)
            Else
                pFlag1.SetValue(0L)
            End If
        End Set
    End Property

    Public Property Flag2() As Boolean
        Get
            If pFlag2.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                pFlag2.SetValue(1L)
            Else
                pFlag2.SetValue(0L)
            End If
        End Set
    End Property

    Public Property Flag3() As Boolean
        Get
            If pFlag3.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                pFlag3.SetValue(1L)
            Else
                pFlag3.SetValue(0L)
            End If
        End Set
    End Property

    Public Property Flag4() As Boolean
        Get
            If pFlag4.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                pFlag4.SetValue(1L)
            Else
                pFlag4.SetValue(0L)
            End If
        End Set
    End Property

    Public Property Flag5() As Boolean
        Get
            If pFlag5.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                pFlag5.SetValue(1L)
            Else
                pFlag5.SetValue(0L)
            End If
        End Set
    End Property

    Public Property Flag6() As Boolean
        Get
            If pFlag6.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                pFlag6.SetValue(1L)
            Else
                pFlag6.SetValue(0L)
            End If
        End Set
    End Property

    Public Property Label() As String
        Get
            Return pLabel
        End Get
        Set(ByVal value As String)
            pLabel = value
        End Set
    End Property

    Public Property Stat11() As Integer
        Get
            Return CInt(pStat11.GetValue())
        End Get
        Set(ByVal value As Integer)
            pStat11.SetValue(value)
        End Set
    End Property

    Public Property Stat12() As Integer
        Get
            Return CInt(pStat12.GetValue())
        End Get
        Set(ByVal value As Integer)
            pStat12.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Every counter gets the same arguments. Both constructors run this, so a restored object
    ''' starts from the same setup as a new one.
    ''' </summary>
    Private Sub InitializeCounters(ByRef source As String)
        pStat1 = New Counter(source, 0L, "")
        pStat2 = New Counter(source, 0L, "")
        pStat3 = New Counter(source, 0L, "")
        pStat4 = New Counter(source, 0L, "")
        pStat5 = New Counter(source, 0L, "")
        pStat6 = New Counter(source, 0L, "")
        pStat7 = New Counter(source, 0L, "")
        pStat8 = New Counter(source, 0L, "")
        pStat9 = New Counter(source, 0L, "")
        pStat10 = New Counter(source, 0L, "")
        pFlag1 = New Counter(source, 0L, "")
        pFlag2 = New Counter(source, 0L, "")
        pFlag3 = New Counter(source, 0L, "")
        pFlag4 = New Counter(source, 0L, "")
        pFlag5 = New Counter(source, 0L, "")
        pFlag6 = New Counter(source, 0L, "")
        pStat11 = New Counter(source, 0L, "")
        pStat12 = New Counter(source, 0L, "")
        ' Only pStat9 gets this setting. It has to come after pStat9 is created, or it would
        ' hit Nothing.
        pStat9.Maximum = 100L
    End Sub

    Public Sub New(ByRef source As String)
        InitializeCounters(source)
    End Sub

    ''' <summary>
    ''' Writes 19 fields: stats 1 to 10, flags 1 to 6, the label, then stats 11 and 12. For
    ''' example, Stat11 is field 18, at index 17. Keep this order in step with the parsing
    ''' constructor.
    ''' </summary>
    Public Function Serialize() As String
        ' A VB array bound is the upper index, so this holds 19 elements, indexed 0 to 18.
        Dim parts(18) As String
        parts(0) = CStr(pStat1.GetValue())
        parts(1) = CStr(pStat2.GetValue())
        parts(2) = CStr(pStat3.GetValue())
        parts(3) = CStr(pStat4.GetValue())
        parts(4) = CStr(pStat5.GetValue())
        parts(5) = CStr(pStat6.GetValue())
        parts(6) = CStr(pStat7.GetValue())
        parts(7) = CStr(pStat8.GetValue())
        parts(8) = CStr(pStat9.GetValue())
        parts(9) = CStr(pStat10.GetValue())
        parts(10) = CStr(pFlag1.GetValue())
        parts(11) = CStr(pFlag2.GetValue())
        parts(12) = CStr(pFlag3.GetValue())
        parts(13) = CStr(pFlag4.GetValue())
        parts(14) = CStr(pFlag5.GetValue())
        parts(15) = CStr(pFlag6.GetValue())
        ' The label is written as is, so it must not contain a semicolon, or the fields after
        ' it move when the line is read back.
        parts(16) = pLabel
        parts(17) = CStr(pStat11.GetValue())
        parts(18) = CStr(pStat12.GetValue())
        Return Join(parts, ";")
    End Function

    ''' <summary>
    ''' The data must have at least 19 semicolon-separated fields, or an index lookup throws.
    ''' Fields past index 18 are ignored.
    ''' </summary>
    Public Sub New(ByRef source As String, ByVal data As String)
        Dim parts() As String = data.Split(";"c)
        ' The counters are built, and pStat9 is set up, before any saved value is applied to
        ' them.
        InitializeCounters(source)
        ' CInt throws InvalidCastException on text that is not numeric. It parses using the
        ' current culture and rounds fractions to even, so "2.5" gives 2.
        pStat1.SetValue(CInt(parts(0)))
        pStat2.SetValue(CInt(parts(1)))
        pStat3.SetValue(CInt(parts(2)))
        pStat4.SetValue(CInt(parts(3)))
        pStat5.SetValue(CInt(parts(4)))
        pStat6.SetValue(CInt(parts(5)))
        pStat7.SetValue(CInt(parts(6)))
        pStat8.SetValue(CInt(parts(7)))
        pStat9.SetValue(CInt(parts(8)))
        pStat10.SetValue(CInt(parts(9)))
        ' Flags are restored without being limited to 0 or 1, so a saved 2 stays 2 and reads
        ' as False.
        pFlag1.SetValue(CInt(parts(10)))
        pFlag2.SetValue(CInt(parts(11)))
        pFlag3.SetValue(CInt(parts(12)))
        pFlag4.SetValue(CInt(parts(13)))
        pFlag5.SetValue(CInt(parts(14)))
        pFlag6.SetValue(CInt(parts(15)))
        pLabel = parts(16)
        pStat11.SetValue(CInt(parts(17)))
        pStat12.SetValue(CInt(parts(18)))
    End Sub

    Public Enum StatKind As Integer
        Slot1 = 1
        Slot2 = 2
        Slot3 = 3
        Slot4 = 4
        Slot5 = 5
        Slot6 = 6
        Slot7 = 7
        Slot8 = 8
        Slot9 = 9
        Slot10 = 10
        Slot11 = 11
        Slot12 = 12
        Slot13 = 13
        Slot14 = 14
        Slot15 = 15
        Slot16 = 16
        Slot17 = 17
        Slot18 = 18
    End Enum

End Class
