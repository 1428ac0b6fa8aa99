''' <summary>
''' 島ごとの造船所の船 1 隻（Squad の shipyardShips の要素）。
''' </summary>
Public Class UnitSlot

    ''' <summary>
    ''' IslandId and ShipTypeId are held in Counter objects. The properties only forward to GetValue
    ''' and SetValue.
    ''' </summary>
    Private IslandIdCounter As Counter
    Private ShipTypeIdCounter As Counter

    ''' <summary>島ID</summary>
    Public Property IslandId As Integer
        Get
            Return IslandIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            IslandIdCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>船の種類ID</summary>
    Public Property ShipTypeId As Integer
        Get
            Return ShipTypeIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            ShipTypeIdCounter.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Shared by both constructors, so the counters exist before any value is set. Both use the
    ''' same key and start at 0.
    ''' </summary>
    Private Sub CreateCounters(ByVal key As String)
        IslandIdCounter = New Counter(key, 0, "")
        ShipTypeIdCounter = New Counter(key, 0, "")
    End Sub

    Public Sub New(ByVal key As String)
        CreateCounters(key)
    End Sub

    ''' <summary>Serialize の文字列（値を ";" でつないだもの）から作る</summary>
    Public Sub New(ByVal key As String, ByVal data As String)
        ' Reads the two ';'-separated values that Serialize writes, island first. For example,
        ' "3;7" gives IslandId 3 and ShipTypeId 7. Fewer than two parts or non-numeric text
        ' throws.
        Dim values() As String = data.Split(";"c)
        CreateCounters(key)
        IslandIdCounter.SetValue(CInt(values(0)))
        ShipTypeIdCounter.SetValue(CInt(values(1)))
    End Sub

    ''' <summary>保存用の文字列</summary>
    Public Function Serialize() As String
        ' Upper bound 1 gives two elements, written in the order the data constructor reads them.
        Dim values(1) As String
        values(0) = CStr(IslandIdCounter.GetValue())
        values(1) = CStr(ShipTypeIdCounter.GetValue())
        Return String.Join(";", values)
    End Function
End Class
