''' <summary>
''' 洞窟ごとの円盤石 1 個（CaveState の marks の要素）。
''' </summary>
Public Class Mark

    ''' <summary>
    ''' Holds one cave's disc stone as four Counter-backed values (cave, effect, unidentified name,
    ''' identified flag) and converts it to and from a semicolon-separated save string. Both
    ''' constructors call CreateCounters before any property is used. The data constructor reads the
    ''' parts in the same order that the Serialize property writes them.
    ''' </summary>
    Private caveIdCounter As Counter
    Private effectIdCounter As Counter
    Private nameIdCounter As Counter
    Private identifiedCounter As Counter

    ''' <summary>洞窟ID</summary>
    Public Property CaveId As Integer
        Get
            Return caveIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            caveIdCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>効果ID</summary>
    Public Property EffectId As Integer
        Get
            Return effectIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            effectIdCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>未識別のときの名前ID</summary>
    Public Property NameId As Integer
        Get
            Return nameIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            nameIdCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>識別済み</summary>
    Public Property Identified As Boolean
        Get
            ' Only a stored 1 reads as True; any other stored number reads as False.
            Return identifiedCounter.GetValue() = 1
        End Get
        Set(ByVal value As Boolean)
            identifiedCounter.SetValue(If(value, 1, 0))
        End Set
    End Property

    Private Sub CreateCounters(ByVal key As String)
        caveIdCounter = New Counter(key, 0, "")
        effectIdCounter = New Counter(key, 0, "")
        nameIdCounter = New Counter(key, 0, "")
        identifiedCounter = New Counter(key, 0, "")
    End Sub

    Public Sub New(ByVal key As String)
        CreateCounters(key)
    End Sub

    ''' <summary>Serialize の文字列（値を ";" でつないだもの）から作る</summary>
    Public Sub New(ByVal key As String, ByVal data As String)
        ' "2;5;11;0" gives cave 2, effect 5, name 11, not identified. Fewer than four parts throw
        ' on indexing, and a non-numeric part throws in CInt.
        Dim values() As String = data.Split(";"c)
        CreateCounters(key)
        caveIdCounter.SetValue(CInt(values(0)))
        effectIdCounter.SetValue(CInt(values(1)))
        nameIdCounter.SetValue(CInt(values(2)))
        identifiedCounter.SetValue(CInt(values(3)))
    End Sub

    ''' <summary>保存用の文字列</summary>
    Public ReadOnly Property Serialize As String
        Get
            ' Serialize is a read-only property here, not a function, so callers use it without
            ' parentheses. values(3) declares four slots, because VB array bounds are upper
            ' indices.
            Dim values(3) As String
            values(0) = CStr(caveIdCounter.GetValue())
            values(1) = CStr(effectIdCounter.GetValue())
            values(2) = CStr(nameIdCounter.GetValue())
            values(3) = CStr(identifiedCounter.GetValue())
            Return String.Join(";", values)
        End Get
    End Property
End Class
