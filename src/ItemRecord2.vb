''' <summary>
''' クエスト部位
''' </summary>
Public Class ItemRecord2
    ''' <summary>
    ''' An item read from one comma-separated line of eight fields. ItemField has no value 2.
    ''' </summary>
    Private mId As Integer  '//アイテムid
    Private mName As String   '//名前
    Private mPrice As Integer  '// 建設費
    Private mWeight As Integer  '//維持費
    Private mPower As Integer  '//　食料費
    Private mRange As Integer  '//　効果
    Private mAttack As Integer  '// 特徴１
    Private mDefense As Integer  '// 特徴２

    ''' <summary>
    ''' 部位種類
    ''' </summary>
    Public Enum ItemField
        ''' <summary>
        ''' 住居
        ''' </summary>
        Id = 1
        ''' <summary>
        ''' 漁業・農業
        ''' </summary>
        Price = 3
        ''' <summary>
        ''' その他
        ''' </summary>
        Weight = 4
        ''' <summary>
        ''' 教育
        ''' </summary>
        Power = 5
        ''' <summary>
        ''' 迎賓館
        ''' </summary>
        Range = 6
        ''' <summary>
        ''' 娯楽
        ''' </summary>
        Attack = 7
        ''' <summary>
        ''' 広場
        ''' </summary>
        Defense = 8
    End Enum
    ''' <summary>
    ''' The field order is id, name, price, weight, power, range, attack, defense. Fewer than eight
    ''' fields throw IndexOutOfRangeException, and a non-number throws InvalidCastException.
    ''' </summary>
    Public Sub Parse(ByVal cmd As String)
        Dim cmd2() As String = cmd.Split(","c)
        Me.mId = CInt(cmd2(0))
        Me.mName = cmd2(1)
        Me.mPrice = CInt(cmd2(2))
        Me.mWeight = CInt(cmd2(3))
        Me.mPower = CInt(cmd2(4))
        Me.mRange = CInt(cmd2(5))
        Me.mAttack = CInt(cmd2(6))
        Me.mDefense = CInt(cmd2(7))

    End Sub

    Public ReadOnly Property Id() As Integer
        Get
            Dim j As Integer = Me.mId
            Return j
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Dim j As String = Me.mName
            Return j
        End Get
    End Property
    Public ReadOnly Property Price() As Integer
        Get
            Dim j As Integer = Me.mPrice
            Return j
        End Get
    End Property
    Public ReadOnly Property Weight() As Integer
        Get
            Dim j As Integer = Me.mWeight
            Return j
        End Get
    End Property
    Public ReadOnly Property Power() As Integer
        Get
            Dim j As Integer = Me.mPower
            Return j
        End Get
    End Property
    Public ReadOnly Property Range() As Integer
        Get
            Dim j As Integer = Me.mRange
            Return j
        End Get
    End Property
    Public ReadOnly Property Attack() As Integer
        Get
            Dim j As Integer = Me.mAttack
            Return j
        End Get
    End Property
    Public ReadOnly Property Defense() As Integer
        Get
            Dim j As Integer = Me.mDefense
            Return j
        End Get
    End Property

    ''' <summary>
    ''' The key is an ItemField value, not a Parse position: Price is 3 but is read from index 2.
    ''' Name has no key, and a key with no matching case, such as 2, returns 0.
    ''' </summary>
    Public Function GetField(ByVal key As ItemField) As Integer
        Dim e As Integer = 0
        Select Case key
            Case ItemField.Id
                e = Me.mId
            Case ItemField.Price
                e = Me.mPrice
            Case ItemField.Weight
                e = Me.mWeight
            Case ItemField.Power
                e = Me.mPower
            Case ItemField.Range
                e = Me.mRange
            Case ItemField.Attack
                e = Me.mAttack
            Case ItemField.Defense
                e = Me.mDefense
        End Select
        Return e
    End Function
End Class
