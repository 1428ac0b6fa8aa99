' Stores six integers in Counter objects, two of them used as 1-or-0 flags, behind properties, a
' bank-based reader and a semicolon-joined save string. Fields are saved and restored in
' declaration order, so Completed's counter is the fourth field and Accepted's counter is the
' sixth. The restoring constructor names its Counters from "ID" plus the third field, which is
' RequestId's value.
Partial Public Class SixSlotStore
    Private 判定条件 As Counter
    Private 判定条件2 As Counter
    Private 判定条件3 As Counter
    Private 判定条件4 As Counter
    Private 成功確率 As Counter
    Private 失敗回数増加 As Counter
    Public Enum Bank
        IslandId = 1
        Level = 2
        RequestId = 3
        Completed = 4
        FleetId = 5
    End Enum

    ''' <summary>
    ''' Bank.Completed returns 判定条件4 raw, the same counter the Completed property reads. 失敗回数増加 has no bank. Unknown tags
    ''' return 0.
    ''' </summary>
    Public Function ReadValue(タグ As Bank) As Integer
        Dim 結果値 As Integer

        ' Bank numbers follow counter order for the first five counters, so Bank.FleetId (5)
        ' returns 成功確率, the fifth.
        Select Case タグ
            Case Bank.IslandId
                結果値 = 判定条件.GetValue()
            Case Bank.Level
                結果値 = 判定条件2.GetValue()
            Case Bank.RequestId
                結果値 = 判定条件3.GetValue()
            Case Bank.Completed
                結果値 = 判定条件4.GetValue()
            Case Bank.FleetId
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
            Return 判定条件2.GetValue()
        End Get
        Set(ByVal value As Integer)
            判定条件2.SetValue(value)
        End Set
    End Property
    Public Property RequestId() As Integer
        Get
            Return 判定条件3.GetValue()
        End Get
        Set(ByVal value As Integer)
            判定条件3.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' True only for exactly 1. A restored 2 reads False here although ReadValue(Completed) returns 2.
    ''' </summary>
    Public Property Completed() As Boolean
        Get
            Dim 結果値 As Boolean
            If 判定条件4.GetValue() = 1 Then
                結果値 = True
            Else
                結果値 = False
            End If
            Return 結果値
        End Get
        Set(ByVal value As Boolean)
            ' The setter stores only 1 or 0, so setting Completed replaces any other restored
            ' number.
            If value = True Then
                判定条件4.SetValue(1)
            Else
                判定条件4.SetValue(0)
            End If
        End Set
    End Property
    Public Property FleetId() As Integer
        Get
            Return 成功確率.GetValue()
        End Get
        Set(ByVal value As Integer)
            成功確率.SetValue(value)
        End Set
    End Property
    Public Property Accepted() As Boolean
        Get
            Dim 結果値 As Boolean
            ' Accepted applies the same exactly-1 rule to 失敗回数増加, and its setter writes only 1 or
            ' 0.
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
    ''' <summary>
    ''' Creates all six Counters from one argument. Properties, ReadValue and Serialize all need
    ''' this to have run.
    ''' </summary>
    Private Sub 初期設定(ByRef 引数 As String)
        判定条件 = New Counter(引数, 0, "")
        判定条件2 = New Counter(引数, 0, "")
        判定条件3 = New Counter(引数, 0, "")
        判定条件4 = New Counter(引数, 0, "")
        成功確率 = New Counter(引数, 0, "")
        失敗回数増加 = New Counter(引数, 0, "")
    End Sub
    Public Sub New(ByRef 引数 As String)
        初期設定(引数)
    End Sub
    ''' <summary>
    ''' Values 2, 0 and 5, Completed set, 30 and Accepted clear give "2;0;5;1;30;0".
    ''' </summary>
    Public Function Serialize() As String
        ' Upper bound 5 gives six fields, written in the order the constructor reads them back.
        Dim 結合データ(5) As String
        結合データ(0) = 判定条件.GetValue()
        結合データ(1) = 判定条件2.GetValue()
        結合データ(2) = 判定条件3.GetValue()
        結合データ(3) = 判定条件4.GetValue()
        結合データ(4) = 成功確率.GetValue()
        結合データ(5) = 失敗回数増加.GetValue()
        Return Join(結合データ, ";"c)
    End Function
    Public Sub New(ByRef 引数 As String, ByVal 内容 As String)
        ' Six fields are required: fewer throws IndexOutOfRangeException, a non-numeric field
        ' makes CInt throw InvalidCastException, and extras are ignored. For "2;0;5;1;30;0" the
        ' Counters are named "ID5", RequestId is 5, Completed is True, FleetId is 30 and Accepted
        ' is False.
        Dim 分解済みデータ() As String = 内容.Split(";"c)

        初期設定("ID" + 分解済みデータ(2))
        判定条件.SetValue(CInt(分解済みデータ(0)))
        判定条件2.SetValue(CInt(分解済みデータ(1)))
        判定条件3.SetValue(CInt(分解済みデータ(2)))
        判定条件4.SetValue(CInt(分解済みデータ(3)))
        成功確率.SetValue(CInt(分解済みデータ(4)))
        失敗回数増加.SetValue(CInt(分解済みデータ(5)))
    End Sub
End Class
