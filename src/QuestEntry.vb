''' <summary>
''' 依頼 1 件（GameState の quests の要素）。
''' </summary>
Public Class QuestEntry

    ''' <summary>
    ''' Holds one quest as six Counter-backed values and converts it to and from a
    ''' semicolon-separated save string. Both constructors run CreateCounters before anything else,
    ''' since every property reads or writes those counters. The data constructor and Serialize
    ''' share the field order: id, kind, source, target, accepted turn, completed turn. Adding a
    ''' field means changing both in step.
    ''' </summary>
    Private idCounter As Counter
    Private kindCounter As Counter
    Private sourceIdCounter As Counter
    Private targetIdCounter As Counter
    Private acceptedTurnCounter As Counter
    Private completedTurnCounter As Counter

    ''' <summary>依頼番号</summary>
    Public Property Id As Integer
        Get
            Return idCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            idCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>依頼の種類</summary>
    Public Property Kind As GameState.QuestKind
        Get
            ' Kind is stored as a plain number and converted to GameState.QuestKind on read.
            Return kindCounter.GetValue()
        End Get
        Set(ByVal value As GameState.QuestKind)
            kindCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>対象</summary>
    Public Property SourceId As Integer
        Get
            Return sourceIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            sourceIdCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>場所</summary>
    Public Property TargetId As Integer
        Get
            Return targetIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            targetIdCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>受けたターン</summary>
    Public Property AcceptedTurn As Integer
        Get
            Return acceptedTurnCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            acceptedTurnCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>終えたターン（0 = 進行中）</summary>
    Public Property CompletedTurn As Integer
        Get
            Return completedTurnCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            completedTurnCounter.SetValue(value)
        End Set
    End Property

    Private Sub CreateCounters(ByVal key As String)
        idCounter = New Counter(key, 0, "")
        kindCounter = New Counter(key, 0, "")
        sourceIdCounter = New Counter(key, 0, "")
        targetIdCounter = New Counter(key, 0, "")
        acceptedTurnCounter = New Counter(key, 0, "")
        completedTurnCounter = New Counter(key, 0, "")
    End Sub

    Public Sub New(ByVal key As String)
        CreateCounters(key)
    End Sub

    ''' <summary>Serialize の文字列（値を ";" でつないだもの）から作る</summary>
    Public Sub New(ByVal key As String, ByVal data As String)
        ' "7;1;4;9;120;0" gives quest 7 of kind 1, source 4, target 9, accepted on turn 120 and
        ' still open. Fewer than six parts throw on indexing, and a non-numeric part throws in
        ' CInt.
        Dim values() As String = data.Split(";"c)
        CreateCounters(key)
        idCounter.SetValue(CInt(values(0)))
        kindCounter.SetValue(CInt(values(1)))
        sourceIdCounter.SetValue(CInt(values(2)))
        targetIdCounter.SetValue(CInt(values(3)))
        acceptedTurnCounter.SetValue(CInt(values(4)))
        completedTurnCounter.SetValue(CInt(values(5)))
    End Sub

    ''' <summary>保存用の文字列</summary>
    Public Function Serialize() As String
        ' values(5) declares six slots, because VB array bounds are upper indices. A quest
        ' finished on turn 130 serializes with ";130" at the end.
        Dim values(5) As String
        values(0) = CStr(idCounter.GetValue())
        values(1) = CStr(kindCounter.GetValue())
        values(2) = CStr(sourceIdCounter.GetValue())
        values(3) = CStr(targetIdCounter.GetValue())
        values(4) = CStr(acceptedTurnCounter.GetValue())
        values(5) = CStr(completedTurnCounter.GetValue())
        Return String.Join(";", values)
    End Function
End Class
