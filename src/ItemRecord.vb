''' <summary>
''' Parses one comma-separated line into an integer id, a text title and six more integers, read
''' back through named properties or by ItemKind through GetValue. Parse assigns fields in order, so
''' an exception partway leaves earlier fields holding the new line's values and later ones
''' unchanged.
''' </summary>
Public Class ItemRecord
    Private z科目 As Integer
    Private z科目名 As String
    Private zいです As Integer
    Private zが納得 As Integer
    Private zに価値 As Integer
    Private z頑張 As Integer
    Private z頭が良 As Integer
    Private z手が良 As Integer

    ''' <summary>
    ''' Each member is one more than the Parse column of its field: Id = 1 is column 0 and Power = 3
    ''' is column 2. Value 2 is unused, matching the title's column, the only text field.
    ''' </summary>
    Enum ItemKind
        Id = 1
        Power = 3
        Accuracy
        Category
        TargetRange
        Bonus5
        EffectId
    End Enum

    Sub New()

    End Sub

    Public Sub Parse(txの内容 As String)

        ' Column 1 is kept as text; the other seven pass through CInt, so a missing column raises
        ' IndexOutOfRangeException and non-numeric text throws.
        Dim mArr() As String = txの内容.Split(","c)
        z科目 = CInt(mArr(0))
        z科目名 = mArr(1)
        zいです = CInt(mArr(2))
        zが納得 = CInt(mArr(3))
        zに価値 = CInt(mArr(4))
        z頑張 = CInt(mArr(5))
        z頭が良 = CInt(mArr(6))
        z手が良 = CInt(mArr(7))

    End Sub

    ReadOnly Property Id() As Integer
        Get
            Return z科目
        End Get
    End Property

    ReadOnly Property Title() As String
        Get
            Return z科目名
        End Get
    End Property

    ReadOnly Property Power() As Integer
        Get
            Return zいです
        End Get
    End Property

    ReadOnly Property Accuracy() As Integer
        Get
            Return zが納得
        End Get
    End Property

    ReadOnly Property Category() As Integer
        Get
            Return zに価値
        End Get
    End Property

    ReadOnly Property TargetRange() As Integer
        Get
            Return z頑張
        End Get
    End Property

    ReadOnly Property Bonus5() As Integer
        Get
            Return z頭が良
        End Get
    End Property

    ReadOnly Property EffectId() As Integer
        Get
            Return z手が良
        End Get
    End Property


    Public Function GetValue(ByVal zリード As ItemKind) As Integer
        Select Case zリード
            Case ItemKind.Id
                Return z科目
            Case ItemKind.Power
                Return zいです
            Case ItemKind.Accuracy
                Return zが納得
            Case ItemKind.Category
                Return zに価値
            Case ItemKind.TargetRange
                Return z頑張
            Case ItemKind.Bonus5
                Return z頭が良
            Case ItemKind.EffectId
                Return z手が良
        End Select
        ' Any value that is not a member, such as 0 or 2, falls through to 0, which looks the same
        ' as a stored zero.
        Return 0
    End Function

End Class
