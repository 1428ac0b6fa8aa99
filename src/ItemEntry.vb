''' <summary>
''' 所持アイテム 1 個（EquipmentManager の items の要素）。
''' </summary>
Public Class ItemEntry

    Private gsnCounter As Counter
    Private gspCounter As Counter
    Private gsoCounter As Counter

    ''' <summary>アイテム番号（通し番号）</summary>
    Public Property gsn As Integer
        Get
            Return gsnCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            gsnCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>アイテムID</summary>
    Public Property gsp As Integer
        Get
            Return gspCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            gspCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>装備しているキャラクターID（0 = 装備なし）</summary>
    Public Property gso As Integer
        Get
            Return gsoCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            gsoCounter.SetValue(value)
        End Set
    End Property

    Private Sub CreateCounters(ByVal key As String)
        gsnCounter = New Counter(key, 0, "")
        gspCounter = New Counter(key, 0, "")
        gsoCounter = New Counter(key, 0, "")
    End Sub

    Public Sub New(ByVal key As String)
        CreateCounters(key)
    End Sub

    ''' <summary>esq の文字列（値を ";" でつないだもの）から作る</summary>
    Public Sub New(ByVal key As String, ByVal data As String)
        Dim values() As String = data.Split(";"c)
        CreateCounters(key)
        gsnCounter.SetValue(CInt(values(0)))
        gspCounter.SetValue(CInt(values(1)))
        gsoCounter.SetValue(CInt(values(2)))
    End Sub

    ''' <summary>保存用の文字列</summary>
    Public Function esq() As String
        Dim values(2) As String
        values(0) = CStr(gsnCounter.GetValue())
        values(1) = CStr(gspCounter.GetValue())
        values(2) = CStr(gsoCounter.GetValue())
        Return String.Join(";", values)
    End Function
End Class
