''' <summary>
''' Holds one comma-separated record: an integer, one text value, then thirteen more integers.
''' Until Parse runs, the numbers are 0 and Text is Nothing.
''' </summary>
Public Class ProfileRecord
#Region "ヘッー"

    Private pId As Integer

    Private pStr As String

    Private pValue2 As Integer
    Private pValue3 As Integer
    Private pValue4 As Integer
    Private pValue5 As Integer
    Private pValue6 As Integer
    Private pValue7 As Integer
    Private pValue8 As Integer
    Private pValue9 As Integer
    Private pValue10 As Integer
    Private pValue11 As Integer
    Private pValue12 As Integer
    Private pValue13 As Integer
    Private pValue14 As Integer

#End Region

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The line needs at least 15 fields, or an index lookup throws. Extra fields are ignored.
    ''' Non-numeric text in any number field makes CInt throw, and any fields assigned before
    ''' that keep their new values.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String = line.Split(","c)
        pId = CInt(parts(0))
        ' Field 1 is taken as is. A comma inside the text would move every later number by one
        ' field.
        pStr = parts(1)
        pValue2 = CInt(parts(2))
        pValue3 = CInt(parts(3))
        pValue4 = CInt(parts(4))
        pValue5 = CInt(parts(5))
        pValue6 = CInt(parts(6))
        pValue7 = CInt(parts(7))
        pValue8 = CInt(parts(8))
        pValue9 = CInt(parts(9))
        pValue10 = CInt(parts(10))
        pValue11 = CInt(parts(11))
        pValue12 = CInt(parts(12))
        pValue13 = CInt(parts(13))
        pValue14 = CInt(parts(14))
    End Sub

    ''' <summary>
    ''' Returns field 0, the value stored in pId.
    ''' </summary>
    Public ReadOnly Property Value1() As Integer
        Get
            Return pId
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return pStr
        End Get
    End Property

    Public ReadOnly Property Value2() As Integer
        Get
            Return pValue2
        End Get
    End Property

    Public ReadOnly Property Value3() As Integer
        Get
            Return pValue3
        End Get
    End Property

    Public ReadOnly Property Value4() As Integer
        Get
            Return pValue4
        End Get
    End Property

    Public ReadOnly Property Value5() As Integer
        Get
            Return pValue5
        End Get
    End Property

    Public ReadOnly Property Value6() As Integer
        Get
            Return pValue6
        End Get
    End Property

    Public ReadOnly Property Value7() As Integer
        Get
            Return pValue7
        End Get
    End Property

    Public ReadOnly Property Value8() As Integer
        Get
            Return pValue8
        End Get
    End Property

    Public ReadOnly Property Value9() As Integer
        Get
            Return pValue9
        End Get
    End Property

    Public ReadOnly Property Value10() As Integer
        Get
            Return pValue10
        End Get
    End Property

    Public ReadOnly Property Value11() As Integer
        Get
            Return pValue11
        End Get
    End Property

    Public ReadOnly Property Value12() As Integer
        Get
            Return pValue12
        End Get
    End Property

    Public ReadOnly Property Value13() As Integer
        Get
            Return pValue13
        End Get
    End Property

    Public ReadOnly Property Value14() As Integer
        Get
            Return pValue14
        End Get
    End Property

    ''' <summary>
    ''' There is no member with value 2, so casting 2 to this enum gives an unnamed value.
    ''' </summary>
    Public Enum RecordTag As Integer
        Tag1 = 1
        Tag3 = 3
        Tag4 = 4
        Tag5 = 5
        Tag6 = 6
        Tag7 = 7
        Tag8 = 8
        Tag9 = 9
        Tag10 = 10
        Tag11 = 11
        Tag12 = 12
        Tag13 = 13
        Tag14 = 14
        Tag15 = 15
    End Enum

End Class
