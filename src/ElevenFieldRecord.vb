''' <summary>
''' One definition line of eleven columns: an integer ID, a text column served as Title, then nine
''' integers.
''' </summary>
Public Class ElevenFieldRecord
    Private 素材Index As Integer
    Private 個数 As String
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
        Column3 = 4
        Column4 = 5
        Column5 = 6
        Column6 = 7
        Column7 = 8
        Column8 = 9
        Column9 = 10
        Column10 = 11
    End Enum
    ''' <summary>
    ''' Needs at least eleven fields or indexing throws, and later ones are ignored. A comma in the
    ''' text column shifts all following values.
    ''' </summary>
    Public Sub Parse(保存データ As String)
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
    Public ReadOnly Property Id() As Integer
        Get
            Return 素材Index
        End Get
    End Property
    Public ReadOnly Property Title() As String
        Get
            Return 個数
        End Get
    End Property
    Public ReadOnly Property Column2() As Integer
        Get
            Return 雇用条件1
        End Get
    End Property
    Public ReadOnly Property Column3() As Integer
        Get
            Return 雇用条件2
        End Get
    End Property
    Public ReadOnly Property Column4() As Integer
        Get
            Return 雇用条件3
        End Get
    End Property
    Public ReadOnly Property Column5() As Integer
        Get
            Return 雇用条件4
        End Get
    End Property
    Public ReadOnly Property Column6() As Integer
        Get
            Return 雇用条件5
        End Get
    End Property
    Public ReadOnly Property Column7() As Integer
        Get
            Return 雇用条件6
        End Get
    End Property
    Public ReadOnly Property Column8() As Integer
        Get
            Return 雇用条件7
        End Get
    End Property
    Public ReadOnly Property Column9() As Integer
        Get
            Return 雇用条件8
        End Get
    End Property
    Public ReadOnly Property Column10() As Integer
        Get
            Return 雇用条件9
        End Get
    End Property
    ''' <summary>
    ''' Title is not reachable here because it is text. Tags outside the enum return 0.
    ''' </summary>
    Public Function ReadValue(タグ As RecordField) As Integer
        Dim 結果値 As Integer = 0

        Select Case タグ
            Case RecordField.Id
                結果値 = 素材Index
            Case RecordField.Column2
                結果値 = 雇用条件1
            Case RecordField.Column3
                結果値 = 雇用条件2
            Case RecordField.Column4
                結果値 = 雇用条件3
            Case RecordField.Column5
                結果値 = 雇用条件4
            Case RecordField.Column6
                結果値 = 雇用条件5
            Case RecordField.Column7
                結果値 = 雇用条件6
            Case RecordField.Column8
                結果値 = 雇用条件7
            Case RecordField.Column9
                結果値 = 雇用条件8
            Case RecordField.Column10
                結果値 = 雇用条件9
        End Select

        Return 結果値
    End Function
End Class
