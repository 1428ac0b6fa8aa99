''' <summary>
''' 依頼 1 件（GameState の quests の要素）。
''' </summary>
Public Class QuestEntry

    Private gtnCounter As Counter
    Private gtoCounter As Counter
    Private gtsCounter As Counter
    Private gtpCounter As Counter
    Private gtqCounter As Counter
    Private gtrCounter As Counter

    ''' <summary>依頼番号</summary>
    Public Property gtn As Integer
        Get
            Return gtnCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            gtnCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>依頼の種類</summary>
    Public Property gto As GameState.QuestKind
        Get
            Return gtoCounter.GetValue()
        End Get
        Set(ByVal value As GameState.QuestKind)
            gtoCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>対象</summary>
    Public Property gts As Integer
        Get
            Return gtsCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            gtsCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>場所</summary>
    Public Property gtp As Integer
        Get
            Return gtpCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            gtpCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>受けたターン</summary>
    Public Property gtq As Integer
        Get
            Return gtqCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            gtqCounter.SetValue(value)
        End Set
    End Property
    ''' <summary>終えたターン（0 = 進行中）</summary>
    Public Property gtr As Integer
        Get
            Return gtrCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            gtrCounter.SetValue(value)
        End Set
    End Property

    Private Sub CreateCounters(ByVal key As String)
        gtnCounter = New Counter(key, 0, "")
        gtoCounter = New Counter(key, 0, "")
        gtsCounter = New Counter(key, 0, "")
        gtpCounter = New Counter(key, 0, "")
        gtqCounter = New Counter(key, 0, "")
        gtrCounter = New Counter(key, 0, "")
    End Sub

    Public Sub New(ByVal key As String)
        CreateCounters(key)
    End Sub

    ''' <summary>eyi の文字列（値を ";" でつないだもの）から作る</summary>
    Public Sub New(ByVal key As String, ByVal data As String)
        Dim values() As String = data.Split(";"c)
        CreateCounters(key)
        gtnCounter.SetValue(CInt(values(0)))
        gtoCounter.SetValue(CInt(values(1)))
        gtsCounter.SetValue(CInt(values(2)))
        gtpCounter.SetValue(CInt(values(3)))
        gtqCounter.SetValue(CInt(values(4)))
        gtrCounter.SetValue(CInt(values(5)))
    End Sub

    ''' <summary>保存用の文字列</summary>
    Public Function eyi() As String
        Dim values(5) As String
        values(0) = CStr(gtnCounter.GetValue())
        values(1) = CStr(gtoCounter.GetValue())
        values(2) = CStr(gtsCounter.GetValue())
        values(3) = CStr(gtpCounter.GetValue())
        values(4) = CStr(gtqCounter.GetValue())
        values(5) = CStr(gtrCounter.GetValue())
        Return String.Join(";", values)
    End Function
End Class
