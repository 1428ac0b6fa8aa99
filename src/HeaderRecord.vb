Public Class HeaderRecord
    Private zint As Integer
    Private zhp As Integer
    Private zLV As Integer
    Private z攻撃用特性1 As String
    Private z攻撃用特性2 As String

    Enum HeaderKind
        First = 1
        Second
        Third
    End Enum


    Sub New()

    End Sub

    Public Sub Parse(txの内容 As String)

        Dim mArr() As String = txの内容.Split(","c)
        zint = CInt(mArr(0))
        zhp = CInt(mArr(1))
        zLV = CInt(mArr(2))
        z攻撃用特性1 = mArr(3)
        z攻撃用特性2 = mArr(4)

    End Sub

    ReadOnly Property First() As Integer
        Get
            Return zint
        End Get
    End Property

    ReadOnly Property Second() As Integer
        Get
            Return zhp
        End Get
    End Property

    ReadOnly Property Third() As Integer
        Get
            Return zLV
        End Get
    End Property


    ReadOnly Property Label() As String
        Get
            Return z攻撃用特性1
        End Get
    End Property

    ReadOnly Property Note() As String
        Get
            Return z攻撃用特性2
        End Get
    End Property

End Class
