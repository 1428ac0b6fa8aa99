''' <summary>
''' クエスト部位
''' </summary>
Public Class ItemRecord2
    ''' <summary>
    ''' An item read from one comma-separated line of eight fields. ItemField has no value 2.
    ''' </summary>
    Private mId As Integer  '//アイテムid
    Private mName As String   '//名前
    Private mFirstPrerequisiteId As Integer  '// 建設費
    Private mSecondPrerequisiteId As Integer  '//維持費
    Private mBaseOutput As Integer  '//　食料費
    Private mBasePrice As Integer  '//　効果
    Private mCategory As Integer  '// 特徴１
    Private mRequiredTechLevel As Integer  '// 特徴２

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
        FirstPrerequisiteId = 3
        ''' <summary>
        ''' その他
        ''' </summary>
        SecondPrerequisiteId = 4
        ''' <summary>
        ''' 教育
        ''' </summary>
        BaseOutput = 5
        ''' <summary>
        ''' 迎賓館
        ''' </summary>
        BasePrice = 6
        ''' <summary>
        ''' 娯楽
        ''' </summary>
        Category = 7
        ''' <summary>
        ''' 広場
        ''' </summary>
        RequiredTechLevel = 8
    End Enum
    ''' <summary>
    ''' The field order is id, name, price, weight, power, range, attack, defense. Fewer than eight
    ''' fields throw IndexOutOfRangeException, and a non-number throws InvalidCastException.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim fields() As String = line.Split(","c)
        Me.mId = CInt(fields(0))
        Me.mName = fields(1)
        Me.mFirstPrerequisiteId = CInt(fields(2))
        Me.mSecondPrerequisiteId = CInt(fields(3))
        Me.mBaseOutput = CInt(fields(4))
        Me.mBasePrice = CInt(fields(5))
        Me.mCategory = CInt(fields(6))
        Me.mRequiredTechLevel = CInt(fields(7))

    End Sub

    Public ReadOnly Property Id() As Integer
        Get
            Return Me.mId
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return Me.mName
        End Get
    End Property
    Public ReadOnly Property FirstPrerequisiteId() As Integer
        Get
            Return Me.mFirstPrerequisiteId
        End Get
    End Property
    Public ReadOnly Property SecondPrerequisiteId() As Integer
        Get
            Return Me.mSecondPrerequisiteId
        End Get
    End Property
    Public ReadOnly Property BaseOutput() As Integer
        Get
            Return Me.mBaseOutput
        End Get
    End Property
    Public ReadOnly Property BasePrice() As Integer
        Get
            Return Me.mBasePrice
        End Get
    End Property
    Public ReadOnly Property Category() As Integer
        Get
            Return Me.mCategory
        End Get
    End Property
    Public ReadOnly Property RequiredTechLevel() As Integer
        Get
            Return Me.mRequiredTechLevel
        End Get
    End Property

    ''' <summary>
    ''' The key is an ItemField value, not a Parse position: FirstPrerequisiteId is 3 but is read from index 2.
    ''' Name has no key, and a key with no matching case, such as 2, returns 0.
    ''' </summary>
    Public Function GetField(ByVal key As ItemField) As Integer
        Dim result As Integer = 0
        Select Case key
            Case ItemField.Id
                result = Me.mId
            Case ItemField.FirstPrerequisiteId
                result = Me.mFirstPrerequisiteId
            Case ItemField.SecondPrerequisiteId
                result = Me.mSecondPrerequisiteId
            Case ItemField.BaseOutput
                result = Me.mBaseOutput
            Case ItemField.BasePrice
                result = Me.mBasePrice
            Case ItemField.Category
                result = Me.mCategory
            Case ItemField.RequiredTechLevel
                result = Me.mRequiredTechLevel
        End Select
        Return result
    End Function
End Class
