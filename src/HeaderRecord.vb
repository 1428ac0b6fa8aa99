''' <summary>
''' Parses one comma-separated line into three integers and two strings and exposes them through
''' read-only properties. Until Parse runs, the integers read 0 and the strings Nothing.
''' </summary>
Public Class HeaderRecord
    Private zId As Integer
    Private zFrameRows As Integer
    Private zFrameColumns As Integer
    Private z攻撃用特性1 As String
    Private z攻撃用特性2 As String

    Enum HeaderKind
        Id = 1
        FrameRows
        FrameColumns
    End Enum


    Sub New()

    End Sub

    Public Sub Parse(txの内容 As String)

        ' Fields are taken by position: fewer than five raises IndexOutOfRangeException, extra
        ' ones are ignored, and non-numeric text in the first three makes CInt throw.
        Dim mArr() As String = txの内容.Split(","c)
        zId = CInt(mArr(0))
        zFrameRows = CInt(mArr(1))
        zFrameColumns = CInt(mArr(2))
        z攻撃用特性1 = mArr(3)
        z攻撃用特性2 = mArr(4)

    End Sub

    ReadOnly Property Id() As Integer
        Get
            Return zId
        End Get
    End Property

    ReadOnly Property FrameRows() As Integer
        Get
            Return zFrameRows
        End Get
    End Property

    ReadOnly Property FrameColumns() As Integer
        Get
            Return zFrameColumns
        End Get
    End Property


    ReadOnly Property ImageKey() As String
        Get
            Return z攻撃用特性1
        End Get
    End Property

    ReadOnly Property SoundKey() As String
        Get
            Return z攻撃用特性2
        End Get
    End Property

End Class
