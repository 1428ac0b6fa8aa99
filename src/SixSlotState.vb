''' <summary>
''' Holds six integers in Counter objects, two of them used as 1-or-0 flags, and exposes them
''' through properties, a lane-based reader and a semicolon-joined save string. Serialize and the
''' restoring constructor share declaration order, so Completed's counter is the fifth field and
''' Accepted's counter is the sixth. The restoring constructor names its Counters from "ID" plus the
''' fourth field, which is RequestId's value, rather than the first.
''' </summary>
Public Class SixSlotState
    Private 判定条件 As Counter
    Private ステータス As Counter
    Private 判定条件2 As Counter
    Private 判定条件4 As Counter
    Private 成功確率 As Counter
    Private 失敗回数増加 As Counter
    Public Enum Lane
        IslandId = 1
        Level = 2
        MonsterId = 3
        RequestId = 4
        Completed = 5
    End Enum

    ''' <summary>
    ''' Lane.Completed returns 成功確率 raw, so it can exceed 1 after a restore while the Completed property reads False. 失敗回数増加
    ''' has no lane. Unknown tags return 0.
    ''' </summary>
    Public Function ReadValue(タグ As Lane) As Integer
        Dim 結果値 As Integer

        ' Lane.RequestId (4) returns 判定条件4, the same counter whose saved value names every Counter
        ' on restore.
        Select Case タグ
            Case Lane.IslandId
                結果値 = 判定条件.GetValue()
            Case Lane.Level
                結果値 = ステータス.GetValue()
            Case Lane.MonsterId
                結果値 = 判定条件2.GetValue()
            Case Lane.RequestId
                結果値 = 判定条件4.GetValue()
            Case Lane.Completed
                結果値 = 成功確率.GetValue()
            Case Else
                結果値 = 0
        End Select

        Return 結果値
    End Function

    Public Property IslandId() As Integer
        Get
            Return 判定条件.GetValue()
        End Get
        Set(ByVal value As Integer)
            判定条件.SetValue(value)
        End Set
    End Property
    Public Property Level() As Integer
        Get
            Return ステータス.GetValue()
        End Get
        Set(ByVal value As Integer)
            ステータス.SetValue(value)
        End Set
    End Property
    Public Property MonsterId() As Integer
        Get
            Return 判定条件2.GetValue()
        End Get
        Set(ByVal value As Integer)
            判定条件2.SetValue(value)
        End Set
    End Property
    Public Property RequestId() As Integer
        Get
            Return 判定条件4.GetValue()
        End Get
        Set(ByVal value As Integer)
            判定条件4.SetValue(value)
        End Set
    End Property
    Public Property Accepted() As Boolean
        Get
            Dim 結果値 As Boolean
            ' Accepted is True only for a stored 1 in 失敗回数増加, and the setter writes only 1 or 0.
            If 失敗回数増加.GetValue() = 1 Then
                結果値 = True
            Else
                結果値 = False
            End If
            Return 結果値
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                失敗回数増加.SetValue(1)
            Else
                失敗回数増加.SetValue(0)

            End If
        End Set
    End Property
    Public Property Completed() As Boolean
        Get
            Dim 結果値 As Boolean
            If 成功確率.GetValue() = 1 Then
                結果値 = True
            Else
                結果値 = False
            End If
            Return 結果値
        End Get
        Set(ByVal value As Boolean)
            ' Setting Completed overwrites 成功確率 with 1 or 0, which discards any other restored
            ' number.
            If value = True Then
                成功確率.SetValue(1)
            Else
                成功確率.SetValue(0)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Creates all six Counters from the same argument. Every property, ReadValue and Serialize
    ''' depend on this having run first.
    ''' </summary>
    Private Sub 初期設定(ByRef 引数 As String)
        判定条件 = New Counter(引数, 0, "")
        ステータス = New Counter(引数, 0, "")
        判定条件2 = New Counter(引数, 0, "")
        判定条件4 = New Counter(引数, 0, "")
        成功確率 = New Counter(引数, 0, "")
        失敗回数増加 = New Counter(引数, 0, "")
    End Sub
    Public Sub New(ByRef 引数 As String)
        初期設定(引数)
    End Sub
    ''' <summary>
    ''' Values 1, 3, 0 and 7 with Completed set and Accepted clear give "1;3;0;7;1;0".
    ''' </summary>
    Public Function Serialize() As String
        ' Accepted's counter is written last, after Completed's, which matches the constructor's
        ' index 5.
        Dim 結合データ(5) As String
        結合データ(0) = 判定条件.GetValue()
        結合データ(1) = ステータス.GetValue()
        結合データ(2) = 判定条件2.GetValue()
        結合データ(3) = 判定条件4.GetValue()
        結合データ(4) = 成功確率.GetValue()
        結合データ(5) = 失敗回数増加.GetValue()
        Return Join(結合データ, ";"c)
    End Function
    Public Sub New(ByRef 引数 As String, ByVal 内容 As String)
        ' Six fields are required: fewer throws IndexOutOfRangeException, a non-numeric field
        ' makes CInt throw InvalidCastException, and extras are ignored. For "1;3;0;7;1;0" the
        ' Counters are named "ID7", IslandId is 1, RequestId is 7, Completed is True and Accepted
        ' is False.
        Dim 分解済みデータ() As String = 内容.Split(";"c)

        初期設定("ID" + 分解済みデータ(3))
        判定条件.SetValue(CInt(分解済みデータ(0)))
        ステータス.SetValue(CInt(分解済みデータ(1)))
        判定条件2.SetValue(CInt(分解済みデータ(2)))
        判定条件4.SetValue(CInt(分解済みデータ(3)))
        成功確率.SetValue(CInt(分解済みデータ(4)))
        失敗回数増加.SetValue(CInt(分解済みデータ(5)))
    End Sub
End Class
