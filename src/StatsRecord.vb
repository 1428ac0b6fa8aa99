Public Class StatsRecord
    Private z精神力 As Integer
    Private z集中力 As Integer
    Private z気力 As Integer
    Private zさ As Integer
    Private zSTR As Integer
    Private zAGI As Integer

    Enum StatsKind
        First = 1
        Second
        Third
        Fourth
        Fifth
        Sixth
    End Enum

    Sub New()

    End Sub

    Public Sub Parse(txの内容 As String)

        Dim mArr() As String = txの内容.Split(","c)
        z精神力 = CInt(mArr(0))
        z集中力 = CInt(mArr(1))
        z気力 = CInt(mArr(2))
        zさ = CInt(mArr(3))
        zSTR = CInt(mArr(4))
        zAGI = CInt(mArr(5))

    End Sub

    ReadOnly Property Stat1() As Integer
        Get
            Return z精神力
        End Get
    End Property

    ReadOnly Property Stat2() As Integer
        Get
            Return z集中力
        End Get
    End Property

    ReadOnly Property Stat3() As Integer
        Get
            Return z気力
        End Get
    End Property

    ReadOnly Property Stat4() As Integer
        Get
            Return zさ
        End Get
    End Property

    ReadOnly Property Stat5() As Integer
        Get
            Return zSTR
        End Get
    End Property

    ReadOnly Property Stat6() As Integer
        Get
            Return zAGI
        End Get
    End Property

End Class
