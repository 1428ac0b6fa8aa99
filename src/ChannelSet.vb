' Holds five integer values, each in its own Counter, and exposes them through typed properties, a
' tag-based reader and a semicolon-joined text form. Serialize writes the five values in field
' order, and the two-argument constructor reads them back in that same order, so the two must
' change together. Both constructors build every Counter through 初期設定 before any value is set. The
' restoring constructor names the Counters from "ID" plus the first saved field.
Partial Public Class ChannelSet
    Private アイテム数 As Counter
    Private 授与可能数 As Counter
    Private ロック数 As Counter
    Private 限界数 As Counter
    Private 消滅不可能 As Counter
    ''' <summary>
    ''' 消滅不可能 has no slot and is reached only through Announced.
    ''' </summary>
    Public Enum Slot
        Id = 1
        IslandId = 2
        GoodId = 3
        AmountSold = 4

    End Enum
    Public Function ReadValue(タグ As Slot) As Integer
        Dim 結果値 As Integer

        ' Any tag value outside 1 to 4, such as 0 or 5, falls to Case Else and returns 0, which
        ' looks the same as a stored zero.
        Select Case タグ
            Case Slot.Id
                結果値 = アイテム数.GetValue()
            Case Slot.IslandId
                結果値 = 授与可能数.GetValue()
            Case Slot.GoodId
                結果値 = ロック数.GetValue()
            Case Slot.AmountSold
                結果値 = 限界数.GetValue()
            Case Else
                結果値 = 0
        End Select

        Return 結果値
    End Function
    Public Property Id() As Integer
        Get
            Return アイテム数.GetValue()
        End Get
        Set(ByVal value As Integer)
            アイテム数.SetValue(value)

        End Set
    End Property
    Public Property IslandId() As Integer
        Get
            Return 授与可能数.GetValue()
        End Get
        Set(ByVal value As Integer)
            授与可能数.SetValue(value)
        End Set
    End Property
    Public Property GoodId() As Integer
        Get
            Return ロック数.GetValue()
        End Get
        Set(ByVal value As Integer)
            ロック数.SetValue(value)
        End Set
    End Property
    Public Property AmountSold() As Integer
        Get
            Return 限界数.GetValue()
        End Get
        Set(ByVal value As Integer)
            限界数.SetValue(value)
        End Set
    End Property
    Public Property Announced() As Boolean
        Get
            Dim 結果値 As Boolean
            ' Only a stored 1 counts as True, so a restored 2 reads False here.
            If 消滅不可能.GetValue() = 1 Then
                結果値 = True
            Else
                結果値 = False
            End If
            Return 結果値
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                消滅不可能.SetValue(1)
            Else
                消滅不可能.SetValue(0)
            End If

        End Set
    End Property
    Public Function Serialize() As String
        ' Upper bound 4 gives five elements. With Id 7, IslandId 2, GoodId 0, AmountSold 12 and
        ' Announced set, Join returns "7;2;0;12;1".
        Dim 結合データ(4) As String
        結合データ(0) = アイテム数.GetValue()
        結合データ(1) = 授与可能数.GetValue()
        結合データ(2) = ロック数.GetValue()
        結合データ(3) = 限界数.GetValue()
        結合データ(4) = 消滅不可能.GetValue()
        Return Join(結合データ, ";"c)
    End Function

    Private Sub 初期設定(ByRef 引数 As String)
        アイテム数 = New Counter(引数, 0, "")
        授与可能数 = New Counter(引数, 0, "")
        ロック数 = New Counter(引数, 0, "")
        限界数 = New Counter(引数, 0, "")
        消滅不可能 = New Counter(引数, 0, "")
    End Sub
    Public Sub New(ByRef 引数 As String)
        初期設定(引数)
    End Sub
    Public Sub New(ByRef 引数 As String, ByVal 内容 As String)
        ' A text with fewer than five fields throws IndexOutOfRangeException, and a non-numeric
        ' field makes CInt throw InvalidCastException.
        Dim 分解済みデータ() As String = 内容.Split(";"c)

        初期設定("ID" + 分解済みデータ(0))
        アイテム数.SetValue(CInt(分解済みデータ(0)))
        授与可能数.SetValue(CInt(分解済みデータ(1)))
        ロック数.SetValue(CInt(分解済みデータ(2)))
        限界数.SetValue(CInt(分解済みデータ(3)))
        消滅不可能.SetValue(CInt(分解済みデータ(4)))
    End Sub
End Class
