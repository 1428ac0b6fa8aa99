''' <summary>
''' Keeps seven integer values in Counter objects and exposes them through properties, a tag reader,
''' stock add and subtract helpers and a semicolon-joined save string. Serialize and the restoring
''' constructor share one field order, in which 魔化 comes before 増強, unlike declaration order. 初期設定
''' creates every Counter before any value is set, and the restoring constructor names them from
''' "ID" plus the first saved field. The seventh field is optional on restore, so six-field saves
''' still load.
''' </summary>
Public Class DeviceState
    Private goodIdCounter As Counter
    Private islandIdCounter As Counter
    Private 増強 As Counter
    Private 魔化 As Counter
    Private 血統点数 As Counter
    Private 血統 As Counter
    Private 魔人レベル As Counter

    Public Enum Channel
        GoodId = 1
        IslandId = 2
        Channel3 = 3
        BaseOutput = 4
        InvestmentCount = 5
    End Enum
    ''' <summary>
    ''' Channel3 reads 魔化 and BaseOutput reads 増強, the reverse of declaration order but matching the
    ''' saved order. Unknown tags return 0.
    ''' </summary>
    Public Function ReadValue(タグ As Channel) As Integer
        Dim 結果値 As Integer

        ' Stock and ProductionRemainder have no Channel tag and are reachable only through their
        ' properties.
        Select Case タグ
            Case Channel.GoodId
                結果値 = goodIdCounter.GetValue()
            Case Channel.IslandId
                結果値 = islandIdCounter.GetValue()
            Case Channel.Channel3
                結果値 = 魔化.GetValue()
            Case Channel.BaseOutput
                結果値 = 増強.GetValue()
            Case Channel.InvestmentCount
                結果値 = 血統.GetValue()
            Case Else
                結果値 = 0
        End Select

        Return 結果値
    End Function

    Public Property GoodId() As Integer
        Get
            Return goodIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            goodIdCounter.SetValue(value)
        End Set
    End Property
    Public Property IslandId() As Integer
        Get
            Return islandIdCounter.GetValue()
        End Get
        Set(ByVal value As Integer)
            islandIdCounter.SetValue(value)
        End Set
    End Property
    Public Property Flag() As Boolean
        Get
            Dim 結果値 As Boolean
            ' Flag is True only when 魔化 holds exactly 1, while ReadValue(Channel3) returns the raw
            ' stored number.
            If 魔化.GetValue() = 1 Then
                結果値 = True
            Else
                結果値 = False
            End If
            Return 結果値
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                魔化.SetValue(1)
            Else
                魔化.SetValue(0)
            End If
        End Set
    End Property
    Public Property BaseOutput() As Integer
        Get
            Return 増強.GetValue()
        End Get
        Set(ByVal value As Integer)
            増強.SetValue(value)
        End Set
    End Property
    Public Property Stock() As Integer
        Get
            Return 血統点数.GetValue()
        End Get
        Set(ByVal value As Integer)
            血統点数.SetValue(value)
        End Set
    End Property
    Public Property InvestmentCount() As Integer
        Get
            Return 血統.GetValue()
        End Get
        Set(ByVal value As Integer)
            血統.SetValue(value)
        End Set
    End Property
    Public Property ProductionRemainder() As Integer
        Get
            Return 魔人レベル.GetValue()
        End Get
        Set(ByVal value As Integer)
            魔人レベル.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Adds to the stock counter in place through AddValue, and the argument is passed on
    ''' unchanged, sign included.
    ''' </summary>
    Public Sub AddStock(加算値 As Integer)
        血統点数.AddValue(加算値)
    End Sub
    Public Sub RemoveStock(減算値 As Integer)
        血統点数.Subtract(減算値)
    End Sub

    ''' <summary>
    ''' Raises InvestmentCount by exactly one through the same AddValue path that AddStock uses.
    ''' </summary>
    Public Sub IncrementInvestmentCount()
        血統.AddValue(1)
    End Sub
    Private Sub 初期設定(ByRef 引数 As String)
        goodIdCounter = New Counter(引数, 0, "")
        islandIdCounter = New Counter(引数, 0, "")
        増強 = New Counter(引数, 0, "")
        魔化 = New Counter(引数, 0, "")
        血統点数 = New Counter(引数, 0, "")
        血統 = New Counter(引数, 0, "")
        魔人レベル = New Counter(引数, 0, "")
    End Sub
    Public Sub New(ByRef 引数 As String)
        初期設定(引数)
    End Sub

    ''' <summary>
    ''' The order is goodIdCounter, islandIdCounter, 魔化, 増強, 血統点数, 血統, 魔人レベル. With goodIdCounter 5, islandIdCounter 3, the flag set and the rest 0,
    ''' the result is "5;3;1;0;0;0;0".
    ''' </summary>
    Public Function Serialize() As String
        ' Upper bound 6 gives seven slots, so every counter is written, including 魔人レベル.
        Dim 結合データ(6) As String

        結合データ(0) = goodIdCounter.GetValue()
        結合データ(1) = islandIdCounter.GetValue()
        結合データ(2) = 魔化.GetValue()
        結合データ(3) = 増強.GetValue()
        結合データ(4) = 血統点数.GetValue()
        結合データ(5) = 血統.GetValue()
        結合データ(6) = 魔人レベル.GetValue()

        Return Join(結合データ, ";"c)
    End Function
    Public Sub New(ByRef 引数 As String, ByVal 内容 As String)
        ' Fields 0 to 5 are required: a shorter save throws IndexOutOfRangeException, and a
        ' non-numeric field makes CInt throw InvalidCastException.
        Dim 分解済みデータ() As String = 内容.Split(";"c)

        初期設定("ID" + 分解済みデータ(0))

        ' Values are read in Serialize's order, so index 2 goes to 魔化 and index 3 to 増強. Changing
        ' this on only one side would swap Flag and BaseOutput.
        goodIdCounter.SetValue(CInt(分解済みデータ(0)))
        islandIdCounter.SetValue(CInt(分解済みデータ(1)))
        魔化.SetValue(CInt(分解済みデータ(2)))
        増強.SetValue(CInt(分解済みデータ(3)))
        血統点数.SetValue(CInt(分解済みデータ(4)))
        血統.SetValue(CInt(分解済みデータ(5)))
        ' Only a save with exactly seven fields loads 魔人レベル. Six fields, or eight or more, leave
        ' it as 初期設定 created it.
        If UBound(分解済みデータ) = 6 Then
            魔人レベル.SetValue(CInt(分解済みデータ(6)))
        End If
    End Sub

End Class
