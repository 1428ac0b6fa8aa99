''' <summary>
''' 船荷 1 種類（Squad の cargoList の要素）。
''' </summary>
Public Class SquadSlot

    ''' <summary>
    ''' Both values live in Counter objects. The properties below only forward to their GetValue and
    ''' SetValue.
    ''' </summary>
    Private GoodsIdCounter As Counter
    Private AmountCounter As Counter

    ''' <summary>特産品ID</summary>
    Public Property GoodsId As Integer
        Get
            Return GoodsIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            GoodsIdCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>数量</summary>
    Public Property Amount As Integer
        Get
            Return AmountCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            AmountCounter.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Both constructors go through here, so the counters exist before any value is set. Both are
    ''' made with the same key and start at 0.
    ''' </summary>
    Private Sub CreateCounters(ByVal key As String)
        GoodsIdCounter = New Counter(key, 0, "")
        AmountCounter = New Counter(key, 0, "")
    End Sub

    Public Sub New(ByVal key As String)
        CreateCounters(key)
    End Sub

    ''' <summary>Serialize の文字列（値を ";" でつないだもの）から作る</summary>
    Public Sub New(ByVal key As String, ByVal data As String)
        ' Expects at least two ';'-separated parts, as Serialize writes them. For example, "12;30"
        ' gives GoodsId 12 and Amount 30. Fewer parts or non-numeric text make the indexing or
        ' CInt throw.
        Dim values() As String = data.Split(";"c)
        CreateCounters(key)
        GoodsIdCounter.SetValue(CInt(values(0)))
        AmountCounter.SetValue(CInt(values(1)))
    End Sub

    ''' <summary>保存用の文字列</summary>
    Public Function Serialize() As String
        ' A two-element array (upper bound 1), joined in the same order the data constructor reads
        ' back.
        Dim values(1) As String
        values(0) = CStr(GoodsIdCounter.GetValue())
        values(1) = CStr(AmountCounter.GetValue())
        Return String.Join(";", values)
    End Function
End Class
