''' <summary>
''' 島ごとの造船所の船 1 隻（Squad の unitList の要素）。
''' </summary>
Public Class UnitSlot

    Private GroupIdCounter As Counter
    Private ProfileIdCounter As Counter

    ''' <summary>島ID</summary>
    Public Property GroupId As Integer
        Get
            Return GroupIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            GroupIdCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>船の種類ID</summary>
    Public Property ProfileId As Integer
        Get
            Return ProfileIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            ProfileIdCounter.SetValue(value)
        End Set
    End Property

    Private Sub CreateCounters(ByVal key As String)
        GroupIdCounter = New Counter(key, 0, "")
        ProfileIdCounter = New Counter(key, 0, "")
    End Sub

    Public Sub New(ByVal key As String)
        CreateCounters(key)
    End Sub

    ''' <summary>Serialize の文字列（値を ";" でつないだもの）から作る</summary>
    Public Sub New(ByVal key As String, ByVal data As String)
        Dim values() As String = data.Split(";"c)
        CreateCounters(key)
        GroupIdCounter.SetValue(CInt(values(0)))
        ProfileIdCounter.SetValue(CInt(values(1)))
    End Sub

    ''' <summary>保存用の文字列</summary>
    Public Function Serialize() As String
        Dim values(1) As String
        values(0) = CStr(GroupIdCounter.GetValue())
        values(1) = CStr(ProfileIdCounter.GetValue())
        Return String.Join(";", values)
    End Function
End Class
