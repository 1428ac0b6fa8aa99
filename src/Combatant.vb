' Keeps a combatant's item state in Counter objects and exposes it through typed properties, flag
' setters, an enum-driven reader and a status string. Combatant's constructor builds six counters
' that share one key. The Mark, Apply and Clear methods write 1 or 0 into those counters, and the
' Is properties, GetValue and GetStatusText read them back. CounterTrio wraps three counters,
' reads them by CounterKey or by property, and round-trips them through a semicolon-separated
' string that its second constructor parses.
Option Strict On
Option Explicit On
Public Class Combatant

    ''' <summary>
    ''' Serial number and category are plain fields set only in the constructor, so unlike the
    ''' counter-backed values they cannot change afterwards.
    ''' </summary>
    Private serialNo As Integer

    Private category As TimeSlot.SlotCategory

    Private itemIdCounter As Counter

    Private identifiedCounter As Counter

    Private takenCounter As Counter

    Private weightCounter As Counter

    ''' <summary>
    ''' 破壊
    ''' </summary>
    ''' <remarks></remarks>
    Private brokenCounter As Counter

    Private cursedCounter As Counter

    ''' <summary>
    ''' Dispatches on the enum to the matching field, and Kind returns the category's underlying
    ''' integer. Slot3 has no case, so it falls through to 0, as does any value outside the enum. A
    ''' result of 0 therefore cannot tell an unset value from an unsupported request.
    ''' </summary>
    Public Function GetValue(type As CombatValue) As Integer
        Select Case type
            Case CombatValue.Kind
                Return CInt(Me.category)
            Case CombatValue.ItemId
                Return CInt(Me.itemIdCounter.GetValue())
            Case CombatValue.Identified
                Return CInt(Me.identifiedCounter.GetValue())
            Case CombatValue.Taken
                Return CInt(Me.takenCounter.GetValue())
            Case CombatValue.Weight
                Return CInt(Me.weightCounter.GetValue())
            Case CombatValue.Broken
                Return CInt(Me.brokenCounter.GetValue())
            Case CombatValue.Cursed
                Return CInt(Me.cursedCounter.GetValue())
        End Select
        Return 0
    End Function

    Public Function GetStatusText() As String

        ' Broken is tested before cursed, so a combatant that is both reports "破壊". Identified and
        ' blind never change the text.
        If IsBroken Then
            Return "破壊"
        ElseIf IsCursed Then
            Return "呪い"
        Else
            Return "良好"
        End If

    End Function
    ''' <summary>
    ''' Each Clear and Apply pair writes 0 or 1 into the same counter, and the Is properties below
    ''' report True only for exactly 1.
    ''' </summary>
    Public Sub ClearBroken()
        Me.brokenCounter.SetValue(0)
    End Sub
    Public Sub ClearCursed()
        Me.cursedCounter.SetValue(0)
    End Sub
    Public Sub MarkTaken()
        Me.takenCounter.SetValue(1)
    End Sub
    Public Sub ApplyBreak()
        Me.brokenCounter.SetValue(1)
    End Sub
    Public Sub ApplyCurse()
        Me.cursedCounter.SetValue(1)
    End Sub
    Public Sub MarkIdentified()
        Me.identifiedCounter.SetValue(1)
    End Sub
    Public ReadOnly Property Serial As Integer
        Get
            Return Me.serialNo
        End Get
    End Property
    Public ReadOnly Property ItemId As Integer
        Get
            Return CInt(Me.itemIdCounter.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' The check is for equality with 1, so a stored value such as 2 or -1 reads as False here, and
    ''' the same holds for IsTaken, IsBroken and IsCursed.
    ''' </summary>
    Public ReadOnly Property IsIdentified As Boolean
        Get
            If Me.identifiedCounter.GetValue() = 1 Then
                Return True
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property IsTaken As Boolean
        Get
            If Me.takenCounter.GetValue() = 1 Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property IsBroken As Boolean
        Get
            If Me.brokenCounter.GetValue() = 1 Then
                Return True
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property IsCursed As Boolean
        Get
            If Me.cursedCounter.GetValue() = 1 Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property Kind As TimeSlot.SlotCategory
        Get
            Return Me.category
        End Get
    End Property
    Public ReadOnly Property Weight As Integer
        Get
            Return CInt(Me.weightCounter.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' All six counters share one key built from ID and initialItemId, e.g. ID 7 with initialItemId 30 gives
    ''' "7:30".
    ''' </summary>
    Public Sub New(ID As Integer, initialKind As TimeSlot.SlotCategory, initialItemId As Integer, initialWeight As Integer)
        Dim counterKey As String = CStr(ID) + ":" + CStr(initialItemId)

        Me.serialNo = ID
        Me.category = initialKind

        ' The counter is created at 0 and then given the item id through SetValue.
        Me.itemIdCounter = New Counter(counterKey, 0, "")
        ' ItemId is written through SetValue after the counter is built, whereas energy is passed as
        ' the second constructor argument.
        Me.itemIdCounter.SetValue(initialItemId)
        ' Every flag counter starts at 0, so a new combatant reads as not identified, not taken,
        ' not broken and not cursed, and GetStatusText returns "良好".
        Me.identifiedCounter = New Counter(counterKey, 0, "")
        Me.takenCounter = New Counter(counterKey, 0, "")
        ' Weight is the only counter whose starting value is passed straight into the constructor.
        Me.weightCounter = New Counter(counterKey, initialWeight, "")
        Me.brokenCounter = New Counter(counterKey, 0, "")
        Me.cursedCounter = New Counter(counterKey, 0, "")

    End Sub
    ''' <summary>
    ''' Numbering starts at 1, so 0 is never a member. Slot3 occupies value 3 but has no branch in
    ''' GetValue.
    ''' </summary>
    Public Enum CombatValue
        Kind = 1
        ItemId = 2
        Slot3 = 3
        Identified = 4
        Taken = 5
        Weight = 6
        Broken = 7
        Cursed = 8
    End Enum
End Class

Public Class CounterTrio

    Private idCounter As Counter
    Private itemSerialCounter As Counter
    Private kindCounter As Counter
    ''' <summary>
    ''' Any key other than Id, ItemSerial or Kind ends in the empty Case Else and returns 0.
    ''' </summary>
    Public Function GetCounter(type As CounterKey) As Integer
        ' Calling this is equivalent to reading the Id, ItemSerial or Kind property.
        Select Case type
            Case CounterKey.Id
                Return CInt(idCounter.GetValue())
            Case CounterKey.ItemSerial
                Return CInt(itemSerialCounter.GetValue())
            Case CounterKey.Kind
                Return CInt(kindCounter.GetValue())
            Case Else
        End Select
        Return 0
    End Function
    Public Property Id As Integer
        Get
            Return CInt(Me.idCounter.GetValue())
        End Get
        Set(value As Integer)
            Me.idCounter.SetValue(value)
        End Set
    End Property

    Public Property ItemSerial As Integer
        Get
            Return CInt(Me.itemSerialCounter.GetValue())
        End Get
        Set(value As Integer)
            Me.itemSerialCounter.SetValue(value)
        End Set
    End Property
    Public Property Kind As Integer
        Get
            Return CInt(Me.kindCounter.GetValue())
        End Get
        Set(value As Integer)
            Me.kindCounter.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Both constructors must call this before any property or GetCounter is used, because every
    ''' getter and setter dereferences these three fields.
    ''' </summary>
    Private Sub CreateCounters(ByRef key As String)

        Me.idCounter = New Counter(key, 0, "")
        Me.itemSerialCounter = New Counter(key, 0, "")
        Me.kindCounter = New Counter(key, 0, "")

    End Sub

    ''' <summary>
    ''' All three values start at 0 until they are set through the properties.
    ''' </summary>
    Public Sub New(ByRef key As String)
        CreateCounters(key)
    End Sub
    ''' <summary>
    ''' Writes the values in Id, ItemSerial, Kind order joined by ";", e.g. "3;5;2". This is the
    ''' layout the two-argument constructor reads back, so the order must stay the same in both.
    ''' </summary>
    Public Function ToText() As String
        ' An upper bound of 2 gives three slots, one per counter.
        Dim values(2) As String
        values(0) = CStr(Me.idCounter.GetValue())
        values(1) = CStr(Me.itemSerialCounter.GetValue())
        values(2) = CStr(Me.kindCounter.GetValue())

        Return Join(values, ";")
    End Function
    ''' <summary>
    ''' Parses text in the ToText layout. For example, "3;5;2" builds counters keyed "ID3" and then
    ''' sets Id to 3, ItemSerial to 5 and Kind to 2. Text with fewer than three fields raises
    ''' IndexOutOfRangeException, a non-numeric field makes CInt throw, and any fields after the
    ''' third are ignored.
    ''' </summary>
    Public Sub New(ByRef key As String, data As String)
        Dim values As String()
        values = data.Split(";"c)

        ' The counter key comes from the first field of the data, so two texts with the same Id
        ' produce the same key.
        Dim counterKey As String = "ID" + values(0)
        CreateCounters(counterKey)

        Me.idCounter.SetValue(CInt(values(0)))
        Me.itemSerialCounter.SetValue(CInt(values(1)))
        Me.kindCounter.SetValue(CInt(values(2)))

    End Sub
    Public Enum CounterKey
        Id = 1
        ItemSerial = 2
        Kind = 3
    End Enum
End Class
