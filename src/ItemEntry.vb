''' <summary>
''' 所持アイテム 1 個（EquipmentManager の items の要素）。
''' </summary>
Public Class ItemEntry

    ''' <summary>
    ''' Each value is held in its own Counter, and CreateCounters builds all three with the same
    ''' key. The properties below only forward to GetValue and SetValue.
    ''' </summary>
    Private entryIdCounter As Counter
    Private itemIdCounter As Counter
    Private ownerIdCounter As Counter

    ''' <summary>アイテム番号（通し番号）</summary>
    Public Property EntryId As Integer
        Get
            Return entryIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            entryIdCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>アイテムID</summary>
    Public Property ItemId As Integer
        Get
            Return itemIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            itemIdCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>装備しているキャラクターID（0 = 装備なし）</summary>
    Public Property OwnerId As Integer
        Get
            Return ownerIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            ownerIdCounter.SetValue(value)
        End Set
    End Property

    Private Sub CreateCounters(ByVal key As String)
        entryIdCounter = New Counter(key, 0, "")
        itemIdCounter = New Counter(key, 0, "")
        ownerIdCounter = New Counter(key, 0, "")
    End Sub

    Public Sub New(ByVal key As String)
        CreateCounters(key)
    End Sub

    ''' <summary>Serialize の文字列（値を ";" でつないだもの）から作る</summary>
    Public Sub New(ByVal key As String, ByVal data As String)
        ' Expects at least three ';'-separated integers in EntryId;ItemId;OwnerId order, e.g.
        ' "12;305;0". Fewer parts throw IndexOutOfRangeException, non-numeric parts make CInt
        ' throw, and extra parts are ignored.
        Dim values() As String = data.Split(";"c)
        CreateCounters(key)
        entryIdCounter.SetValue(CInt(values(0)))
        itemIdCounter.SetValue(CInt(values(1)))
        ownerIdCounter.SetValue(CInt(values(2)))
    End Sub

    ''' <summary>保存用の文字列</summary>
    Public Function Serialize() As String
        ' Writes the three values in the order the data constructor reads them, so New(key,
        ' entry.Serialize()) restores them; 12, 305 and 0 become "12;305;0".
        Dim values(2) As String
        values(0) = CStr(entryIdCounter.GetValue())
        values(1) = CStr(itemIdCounter.GetValue())
        values(2) = CStr(ownerIdCounter.GetValue())
        Return String.Join(";", values)
    End Function
End Class
