' Holds seven integers in Counter objects: four plain values, a Level value and two flags stored
' as 1 or 0. They are exposed through typed properties, a tag reader and a semicolon-joined save
' string. Serialize and the restoring constructor use declaration order for all seven fields, so
' adding a counter means changing both. 初期設定 must create every Counter before any property is
' used. The restoring constructor names them from "ID" plus the first field, which is RequestId's
' value.
Partial Public Class SevenSlotState
    Private 条件 As Counter
    Private 条件変数1 As Counter
    Private 条件否定フラグ As Counter
    Private 条件変数2 As Counter
    Private 成功確率 As Counter
    Private 失敗回数増加 As Counter
    Private 成功 As Counter
    ''' <summary>
    ''' Port numbers are not storage positions: IslandId (6) reads the fourth counter, which
    ''' Serialize writes at index 3.
    ''' </summary>
    Public Enum Port
        RequestId = 1
        ItemId = 2
        Accepted = 3
        Port4 = 4
        Port5 = 5
        IslandId = 6
        Level = 7
        CaveId = 8
    End Enum


    Public Property RequestId() As Integer
        Get
            Return 条件.GetValue()
        End Get
        Set(ByVal value As Integer)
            条件.SetValue(value)
        End Set
    End Property
    Public Property ItemId() As Integer
        Get
            Return 条件変数1.GetValue()
        End Get
        Set(ByVal value As Integer)
            条件変数1.SetValue(value)
        End Set
    End Property
    Public Property Accepted() As Boolean
        Get
            Dim 結果値 As Boolean
            ' Accepted is True only for a stored 1. ReadValue(Accepted) returns the raw number, so
            ' a restored 2 gives 2 there and False here.
            If 条件否定フラグ.GetValue() = 1 Then
                結果値 = True
            Else
                結果値 = False
            End If
            Return 結果値
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                条件否定フラグ.SetValue(1)
            Else
                条件否定フラグ.SetValue(0)
            End If

        End Set
    End Property
    Public Property IslandId() As Integer
        Get
            Return 条件変数2.GetValue()
        End Get
        Set(ByVal value As Integer)
            条件変数2.SetValue(value)
        End Set
    End Property
    Public Property Level() As Integer
        Get
            Return 成功確率.GetValue()
        End Get
        Set(ByVal value As Integer)
            成功確率.SetValue(value)
        End Set
    End Property
    Public Property CaveId() As Integer
        Get
            Return 失敗回数増加.GetValue()
        End Get
        Set(ByVal value As Integer)
            失敗回数増加.SetValue(value)
        End Set
    End Property
    Public Property Completed() As Boolean
        Get
            Dim 結果値 As Boolean
            ' Completed applies the exactly-1 rule to 成功, which Serialize writes as the seventh
            ' field.
            If 成功.GetValue() = 1 Then
                結果値 = True
            Else
                結果値 = False
            End If
            Return 結果値
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                成功.SetValue(1)
            Else
                成功.SetValue(0)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Port4 and Port5 fall to Case Else and return 0, while IslandId to CaveId read the fourth to
    ''' sixth counters. 成功 has no port and is reached only through Completed.
    ''' </summary>
    Public Function ReadValue(タグ As Port) As Integer
        Dim 結果値 As Integer = 0
        ' For Port.Level (7) the result is 成功確率, the fifth counter and the fifth saved field.
        Select Case タグ
            Case Port.RequestId
                結果値 = 条件.GetValue()
            Case Port.ItemId
                結果値 = 条件変数1.GetValue()
            Case Port.Accepted
                結果値 = 条件否定フラグ.GetValue()
            Case Port.IslandId
                結果値 = 条件変数2.GetValue()
            Case Port.Level
                結果値 = 成功確率.GetValue()
            Case Port.CaveId
                結果値 = 失敗回数増加.GetValue()
            Case Else
                結果値 = 0
        End Select
        Return 結果値
    End Function

    Private Sub 初期設定(ByRef 引数 As String)
        条件 = New Counter(引数, 0, "")
        条件変数1 = New Counter(引数, 0, "")
        条件否定フラグ = New Counter(引数, 0, "")
        条件変数2 = New Counter(引数, 0, "")
        成功確率 = New Counter(引数, 0, "")
        失敗回数増加 = New Counter(引数, 0, "")
        成功 = New Counter(引数, 0, "")
    End Sub
    Public Sub New(ByRef 引数 As String)
        初期設定(引数)
    End Sub
    Public Function Serialize() As String
        ' Upper bound 6 gives seven fields. RequestId 12, ItemId 40, Accepted set, IslandId 3,
        ' Level 2, CaveId 0 and Completed clear give "12;40;1;3;2;0;0".
        Dim 結合データ(6) As String
        結合データ(0) = 条件.GetValue()
        結合データ(1) = 条件変数1.GetValue()
        結合データ(2) = 条件否定フラグ.GetValue()
        結合データ(3) = 条件変数2.GetValue()
        結合データ(4) = 成功確率.GetValue()
        結合データ(5) = 失敗回数増加.GetValue()
        結合データ(6) = 成功.GetValue()
        Return Join(結合データ, ";"c)
    End Function
    Public Sub New(ByRef 引数 As String, ByVal 内容 As String)
        ' All seven fields are required: fewer throws IndexOutOfRangeException, a non-numeric one
        ' makes CInt throw InvalidCastException, and extras are ignored. Flag fields are stored as
        ' given, so a saved 2 survives the round trip.
        Dim 分解済みデータ() As String = 内容.Split(";"c)

        初期設定("ID" + 分解済みデータ(0))
        条件.SetValue(CInt(分解済みデータ(0)))
        条件変数1.SetValue(CInt(分解済みデータ(1)))
        条件否定フラグ.SetValue(CInt(分解済みデータ(2)))
        条件変数2.SetValue(CInt(分解済みデータ(3)))
        成功確率.SetValue(CInt(分解済みデータ(4)))
        失敗回数増加.SetValue(CInt(分解済みデータ(5)))
        成功.SetValue(CInt(分解済みデータ(6)))

    End Sub
End Class
