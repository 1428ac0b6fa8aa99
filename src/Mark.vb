''' <summary>
''' 洞窟ごとの円盤石 1 個（CaveState の marks の要素）。
''' </summary>
Public Class Mark

    Private gsjCounter As Counter
    Private gskCounter As Counter
    Private gslCounter As Counter
    Private gsmCounter As Counter

    ''' <summary>洞窟ID</summary>
    Public Property gsj As Integer
        Get
            Return gsjCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            gsjCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>効果ID</summary>
    Public Property gsk As Integer
        Get
            Return gskCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            gskCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>未識別のときの名前ID</summary>
    Public Property gsl As Integer
        Get
            Return gslCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            gslCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>識別済み</summary>
    Public Property gsm As Boolean
        Get
            Return gsmCounter.GetValue() = 1
        End Get
        Set(ByVal value As Boolean)
            gsmCounter.SetValue(If(value, 1, 0))
        End Set
    End Property

    Private Sub CreateCounters(ByVal key As String)
        gsjCounter = New Counter(key, 0, "")
        gskCounter = New Counter(key, 0, "")
        gslCounter = New Counter(key, 0, "")
        gsmCounter = New Counter(key, 0, "")
    End Sub

    Public Sub New(ByVal key As String)
        CreateCounters(key)
    End Sub

    ''' <summary>epg の文字列（値を ";" でつないだもの）から作る</summary>
    Public Sub New(ByVal key As String, ByVal data As String)
        Dim values() As String = data.Split(";"c)
        CreateCounters(key)
        gsjCounter.SetValue(CInt(values(0)))
        gskCounter.SetValue(CInt(values(1)))
        gslCounter.SetValue(CInt(values(2)))
        gsmCounter.SetValue(CInt(values(3)))
    End Sub

    ''' <summary>保存用の文字列</summary>
    Public ReadOnly Property epg As String
        Get
            Dim values(3) As String
            values(0) = CStr(gsjCounter.GetValue())
            values(1) = CStr(gskCounter.GetValue())
            values(2) = CStr(gslCounter.GetValue())
            values(3) = CStr(gsmCounter.GetValue())
            Return String.Join(";", values)
        End Get
    End Property
End Class
