''' <summary>
''' One definition line of eleven columns: an integer ID, a text column served as Name, then nine
''' integers.
''' </summary>
Public Class ElevenFieldRecord
    ''' <summary>
    ''' Integer ID from column 0, returned by Id and by ReadValue(RecordField.Id).
    ''' </summary>
    Private 素材Index As Integer
    ''' <summary>
    ''' Column 1, kept as text and returned as Name. It is the only field that is not converted to
    ''' Integer.
    ''' </summary>
    Private 個数 As String
    ''' <summary>
    ''' Columns 2 to 10 go into 雇用条件1 to 雇用条件9 in order, and Column2 through BoardingSkill serve
    ''' them.
    ''' </summary>
    Private 雇用条件1 As Integer
    Private 雇用条件2 As Integer
    Private 雇用条件3 As Integer
    Private 雇用条件4 As Integer
    Private 雇用条件5 As Integer
    Private 雇用条件6 As Integer
    Private 雇用条件7 As Integer
    Private 雇用条件8 As Integer
    Private 雇用条件9 As Integer
    ''' <summary>
    ''' Each value is its column's zero-based position plus one, so ShieldFactor = 3 reads column 2. The
    ''' text column has no entry.
    ''' </summary>
    Public Enum RecordField
        Id = 1
        Column2 = 3
        Level = 4
        ShipTypeId = 5
        CannonId = 6
        Cannons = 7
        CrewRooms = 8
        ShotRooms = 9
        GunnerySkill = 10
        BoardingSkill = 11
    End Enum
    Public Sub Parse(保存データ As String)
        ' Assigns by position, and each string reaches its Integer field through implicit
        ' conversion. A non-numeric value in any column except 1 throws InvalidCastException.
        ' Fewer than eleven columns throws IndexOutOfRangeException after the earlier fields are
        ' already overwritten, and extra columns are ignored. A comma inside the text column
        ' shifts every later column. For "4,Alpha,0,2,1,3,6,1,1,2,0", Id is 4, Name is "Alpha",
        ' Column2 is 0, Level is 2 and BoardingSkill is 0.
        Dim 分解済みデータ As String()
        分解済みデータ = 保存データ.Split(","c)
        素材Index = 分解済みデータ(0)
        個数 = 分解済みデータ(1)
        雇用条件1 = 分解済みデータ(2)
        雇用条件2 = 分解済みデータ(3)
        雇用条件3 = 分解済みデータ(4)
        雇用条件4 = 分解済みデータ(5)
        雇用条件5 = 分解済みデータ(6)
        雇用条件6 = 分解済みデータ(7)
        雇用条件7 = 分解済みデータ(8)
        雇用条件8 = 分解済みデータ(9)
        雇用条件9 = 分解済みデータ(10)
    End Sub
    ''' <summary>
    ''' Until Parse runs, every integer reads 0 and Name is Nothing.
    ''' </summary>
    Public ReadOnly Property Id() As Integer
        Get
            Return 素材Index
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return 個数
        End Get
    End Property
    Public ReadOnly Property Column2() As Integer
        Get
            Return 雇用条件1
        End Get
    End Property
    Public ReadOnly Property Level() As Integer
        Get
            Return 雇用条件2
        End Get
    End Property
    Public ReadOnly Property ShipTypeId() As Integer
        Get
            Return 雇用条件3
        End Get
    End Property
    Public ReadOnly Property CannonId() As Integer
        Get
            Return 雇用条件4
        End Get
    End Property
    Public ReadOnly Property Cannons() As Integer
        Get
            Return 雇用条件5
        End Get
    End Property
    Public ReadOnly Property CrewRooms() As Integer
        Get
            Return 雇用条件6
        End Get
    End Property
    Public ReadOnly Property ShotRooms() As Integer
        Get
            Return 雇用条件7
        End Get
    End Property
    Public ReadOnly Property GunnerySkill() As Integer
        Get
            Return 雇用条件8
        End Get
    End Property
    Public ReadOnly Property BoardingSkill() As Integer
        Get
            Return 雇用条件9
        End Get
    End Property
    ''' <summary>
    ''' Name is not reachable here because it is text. Tags outside the enum return 0.
    ''' </summary>
    Public Function ReadValue(タグ As RecordField) As Integer
        Dim 結果値 As Integer = 0

        ' For RecordField.Level (4) the result is 雇用条件2, parsed from column 3, which matches the
        ' Level property.
        Select Case タグ
            Case RecordField.Id
                結果値 = 素材Index
            Case RecordField.Column2
                結果値 = 雇用条件1
            Case RecordField.Level
                結果値 = 雇用条件2
            Case RecordField.ShipTypeId
                結果値 = 雇用条件3
            Case RecordField.CannonId
                結果値 = 雇用条件4
            Case RecordField.Cannons
                結果値 = 雇用条件5
            Case RecordField.CrewRooms
                結果値 = 雇用条件6
            Case RecordField.ShotRooms
                結果値 = 雇用条件7
            Case RecordField.GunnerySkill
                結果値 = 雇用条件8
            Case RecordField.BoardingSkill
                結果値 = 雇用条件9
        End Select

        Return 結果値
    End Function
End Class
