Option Strict On
Option Explicit On
''' <summary>
''' Holds one fighter's health, energy and four on/off states, each in its own Counter. A state
''' counts as set only at 1; the Apply methods write 1 and the Clear methods write 0.
''' </summary>
Public Class Combatant

    Private serialNo As Integer

    Private rank As TimeSlot.SlotCategory

    Private kouka As Counter

    Private finalnum As Counter

    Private suki As Counter

    Private watasunuki As Counter

    ''' <summary>
    ''' 破壊
    ''' </summary>
    ''' <remarks></remarks>
    Private break As Counter

    Private control As Counter

    ''' <summary>
    ''' Kind gives the SlotCategory's numeric value. Any key without a case, such as FoodRooms, falls
    ''' through and returns 0.
    ''' </summary>
    Public Function GetValue(type As CombatValue) As Integer
        Select Case type
            Case CombatValue.Kind
                Return CInt(Me.rank)
            Case CombatValue.Health
                Return CInt(Me.kouka.GetValue())
            Case CombatValue.Poison
                Return CInt(Me.finalnum.GetValue())
            Case CombatValue.Blind
                Return CInt(Me.suki.GetValue())
            Case CombatValue.Energy
                Return CInt(Me.watasunuki.GetValue())
            Case CombatValue.Broken
                Return CInt(Me.break.GetValue())
            Case CombatValue.Cursed
                Return CInt(Me.control.GetValue())
        End Select
        Return 0
    End Function

    Public Function GetStatusText() As String

        ' Broken is tested before cursed, so a combatant that is both reports "破壊". Poison and
        ' blind never change the text.
        If IsBroken Then
            Return "破壊"
        ElseIf IsCursed Then
            Return "呪い"
        Else
            Return "良好"
        End If

    End Function
    Public Sub ClearBroken()
        Me.break.SetValue(0)
    End Sub
    Public Sub ClearCursed()
        Me.control.SetValue(0)
    End Sub
    Public Sub ApplyBlind()
        Me.suki.SetValue(1)
    End Sub
    Public Sub ApplyBreak()
        Me.break.SetValue(1)
    End Sub
    Public Sub ApplyCurse()
        Me.control.SetValue(1)
    End Sub
    Public Sub ApplyPoison()
        Me.finalnum.SetValue(1)
    End Sub
    Public ReadOnly Property Serial As Integer
        Get
            Return Me.serialNo
        End Get
    End Property
    Public ReadOnly Property Health As Integer
        Get
            Return CInt(Me.kouka.GetValue())
        End Get
    End Property
    Public ReadOnly Property IsPoisoned As Boolean
        Get
            ' Only exactly 1 reads as true; any other stored value reads as false.
            If Me.finalnum.GetValue() = 1 Then
                Return True
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property IsBlinded As Boolean
        Get
            If Me.suki.GetValue() = 1 Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property IsBroken As Boolean
        Get
            If Me.break.GetValue() = 1 Then
                Return True
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property IsCursed As Boolean
        Get
            If Me.control.GetValue() = 1 Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property Kind As TimeSlot.SlotCategory
        Get
            Return Me.rank
        End Get
    End Property
    Public ReadOnly Property Energy As Integer
        Get
            Return CInt(Me.watasunuki.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' All six counters share one key built from ID and stock, e.g. ID 7 with stock 30 gives
    ''' "7:30".
    ''' </summary>
    Public Sub New(ID As Integer, ranks As TimeSlot.SlotCategory, stock As Integer, udon As Integer)
        Dim ID_1 As String = CStr(ID) + ":" + CStr(stock)

        Me.serialNo = ID
        Me.rank = ranks

        Me.kouka = New Counter(ID_1, 0, "")
        ' Health is written through setInt after the counter is built, whereas energy is passed as
        ' the second constructor argument.
        Me.kouka.SetValue(stock)
        Me.finalnum = New Counter(ID_1, 0, "")
        Me.suki = New Counter(ID_1, 0, "")
        Me.watasunuki = New Counter(ID_1, udon, "")
        Me.break = New Counter(ID_1, 0, "")
        Me.control = New Counter(ID_1, 0, "")

    End Sub
    Public Enum CombatValue
        Kind = 1
        Health = 2
        Slot3 = 3
        Poison = 4
        Blind = 5
        Energy = 6
        Broken = 7
        Cursed = 8
    End Enum
End Class

Public Class CounterTrio

    Private ID As Counter
    Private Sitei As Counter
    Private nokori_kai As Counter
    ''' <summary>
    ''' Any key other than First, Second or Third ends in the empty Case Else and returns 0.
    ''' </summary>
    Public Function GetCounter(type As CounterKey) As Integer
        Select Case type
            Case CounterKey.First
                Return CInt(ID.GetValue())
            Case CounterKey.Second
                Return CInt(Sitei.GetValue())
            Case CounterKey.Third
                Return CInt(nokori_kai.GetValue())
            Case Else
        End Select
        Return 0
    End Function
    Public Property First As Integer
        Get
            Return CInt(Me.ID.GetValue())
        End Get
        Set(value As Integer)
            Me.ID.SetValue(value)
        End Set
    End Property

    Public Property Second As Integer
        Get
            Return CInt(Me.Sitei.GetValue())
        End Get
        Set(value As Integer)
            Me.Sitei.SetValue(value)
        End Set
    End Property
    Public Property Third As Integer
        Get
            Return CInt(Me.nokori_kai.GetValue())
        End Get
        Set(value As Integer)
            Me.nokori_kai.SetValue(value)
        End Set
    End Property

    Private Sub newe(ByRef obj As String)

        Me.ID = New Counter(obj, 0, "")
        Me.Sitei = New Counter(obj, 0, "")
        Me.nokori_kai = New Counter(obj, 0, "")

    End Sub

    Public Sub New(ByRef obj As String)
        newe(obj)
    End Sub
    ''' <summary>
    ''' Writes the values in First, Second, Third order joined by ";", e.g. "3;5;2". This is the
    ''' layout the two-argument constructor reads back, so the order must stay the same in both.
    ''' </summary>
    Public Function ToText() As String
        Dim buffs(2) As String
        buffs(0) = CStr(Me.ID.GetValue())
        buffs(1) = CStr(Me.Sitei.GetValue())
        buffs(2) = CStr(Me.nokori_kai.GetValue())

        Dim al As String = Join(buffs, ";")
        Return al
    End Function
    ''' <summary>
    ''' data needs at least three ";"-separated integer fields. Fewer raises
    ''' IndexOutOfRangeException, and a non-numeric field makes CInt throw.
    ''' </summary>
    Public Sub New(ByRef obj As String, data As String)
        Dim buff As String = data
        Dim buffs As String()
        buffs = buff.Split(";"c)

        ' The counter key comes from the first saved field, so "3;5;2" gives "ID3".
        Dim key As String = "ID" + buffs(0)
        newe(key)

        Me.ID.SetValue(CInt(buffs(0)))
        Me.Sitei.SetValue(CInt(buffs(1)))
        Me.nokori_kai.SetValue(CInt(buffs(2)))

    End Sub
    Public Enum CounterKey
        First = 1
        Second = 2
        Third = 3
    End Enum
End Class
