''' <summary>
''' Parses one comma-separated line of six integers and exposes each through a read-only property.
''' Until Parse runs, every property reads 0.
''' </summary>
Public Class StatsRecord
    Private z精神力 As Integer
    Private z集中力 As Integer
    Private z気力 As Integer
    Private zさ As Integer
    Private zTargetRange As Integer
    Private zTurns As Integer

    ''' <summary>
    ''' Each member is one more than its Parse column, e.g. Turns = 6 is column 5.
    ''' </summary>
    Enum StatsKind
        SkillId = 1
        EffectKind
        Amount
        TargetSide
        TargetRange
        Turns
    End Enum

    Sub New()

    End Sub

    Public Sub Parse(txの内容 As String)

        ' Fewer than six fields raises IndexOutOfRangeException, extra fields are ignored, and
        ' non-numeric text makes CInt throw.
        Dim mArr() As String = txの内容.Split(","c)
        z精神力 = CInt(mArr(0))
        z集中力 = CInt(mArr(1))
        z気力 = CInt(mArr(2))
        zさ = CInt(mArr(3))
        zTargetRange = CInt(mArr(4))
        zTurns = CInt(mArr(5))

    End Sub

    ReadOnly Property SkillId() As Integer
        Get
            Return z精神力
        End Get
    End Property

    ReadOnly Property EffectKind() As Integer
        Get
            Return z集中力
        End Get
    End Property

    ReadOnly Property Amount() As Integer
        Get
            Return z気力
        End Get
    End Property

    ReadOnly Property TargetSide() As Integer
        Get
            Return zさ
        End Get
    End Property

    ReadOnly Property TargetRange() As Integer
        Get
            Return zTargetRange
        End Get
    End Property

    ReadOnly Property Turns() As Integer
        Get
            Return zTurns
        End Get
    End Property

End Class
