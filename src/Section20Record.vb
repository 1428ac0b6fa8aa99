''' <summary>
''' 船員の加入条件 (データ第20部)。行は "ID,条件の種類,条件の値"。
''' </summary>
Public Class Section20Record
    Private zId As Integer
    Private z種類 As Integer
    Private z値 As Integer

    Sub New()

    End Sub

    Public Sub Parse(txの内容 As String)

        ' Needs at least three fields, and extra ones are ignored. "5,2,300" gives Id 5, Kind 2
        ' and Value 300. A non-numeric field makes CInt throw, possibly after Id has been set.
        Dim mArr() As String = txの内容.Split(","c)
        zId = CInt(mArr(0))
        z種類 = CInt(mArr(1))
        z値 = CInt(mArr(2))

    End Sub

    ReadOnly Property Id() As Integer
        Get
            Return zId
        End Get
    End Property

    ''' <summary>条件の種類 (GameState.QuestKind)</summary>
    ReadOnly Property Kind() As Integer
        Get
            Return z種類
        End Get
    End Property

    ''' <summary>条件の値 (アイテムID・金額・海の魔物ID・海賊ID)</summary>
    ReadOnly Property Value() As Integer
        Get
            Return z値
        End Get
    End Property

End Class
