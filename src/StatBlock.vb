Public Class StatBlock

    Private 体力 As Counter
    Private 知力 As Counter
    Private 速度 As Counter
    Private 精神力 As Counter
    Private 生命力 As Counter
    Private 筋力 As Counter
    Private 外見 As Counter
    Private 応変力 As Counter
    Private 打撃力 As Counter
    Private 気力 As Counter
    Private 器用さ As Counter
    Private 歩く As Counter
    Private 動く As Counter
    Private 集中力 As Counter
    Private 支配力 As Counter
    Private 分析力 As Counter
    Private 数学 As Counter
    Private 人望 As Counter

    Enum SlotKey
        Key1 = 1
        Key2
        Key3
        Key4
        Key5
        Key6
        Key7
        Key8
        Key9
        Key10
        Key11
        Key12
        Key13
        Key14
        Key15
        Key16
        Key17
        Key18
    End Enum

    Public Function GetSlotValue(e As SlotKey) As Integer
        Select Case e
            Case SlotKey.Key1
                Return CInt(体力.vm())
            Case SlotKey.Key2
                Return CInt(知力.vm())
            Case SlotKey.Key3
                Return CInt(速度.vm())
            Case SlotKey.Key4
                Return CInt(精神力.vm())
            Case SlotKey.Key5
                Return CInt(生命力.vm())
            Case SlotKey.Key6
                Return CInt(筋力.vm())
            Case SlotKey.Key7
                Return CInt(外見.vm())
            Case SlotKey.Key8
                Return CInt(応変力.vm())
            Case SlotKey.Key9
                Return CInt(打撃力.vm())
            Case SlotKey.Key10
                Return CInt(気力.vm())
            Case SlotKey.Key11
                Return CInt(器用さ.vm())
            Case SlotKey.Key12
                Return CInt(歩く.vm())
            Case SlotKey.Key13
                Return CInt(動く.vm())
            Case SlotKey.Key14
                Return CInt(集中力.vm())
            Case SlotKey.Key15
                Return CInt(支配力.vm())
            Case SlotKey.Key16
                Return CInt(分析力.vm())
            Case SlotKey.Key17
                Return CInt(数学.vm())
            Case SlotKey.Key18
                Return CInt(人望.vm())
            Case Else : Return 0
        End Select
    End Function

    Public Property Slot1 As Integer
        Get
            Return CInt(体力.vm())
        End Get
        Set(value As Integer)
            体力.vn(value)
        End Set
    End Property
    Public Property Slot2 As Integer
        Get
            Return CInt(知力.vm())
        End Get
        Set(value As Integer)
            知力.vn(value)
        End Set
    End Property
    Public Property Slot3 As Integer
        Get
            Return CInt(速度.vm())
        End Get
        Set(value As Integer)
            速度.vn(value)
        End Set
    End Property
    Public Property Slot4 As Integer
        Get
            Return CInt(精神力.vm())
        End Get
        Set(value As Integer)
            精神力.vn(value)
        End Set
    End Property
    Public Property Slot5 As Integer
        Get
            Return CInt(生命力.vm())
        End Get
        Set(value As Integer)
            生命力.vn(value)
        End Set
    End Property
    Public Property Slot6 As Integer
        Get
            Return CInt(筋力.vm())
        End Get
        Set(value As Integer)
            筋力.vn(value)
        End Set
    End Property
    Public Property Slot7 As Integer
        Get
            Return CInt(外見.vm())
        End Get
        Set(value As Integer)
            外見.vn(value)
        End Set
    End Property
    Public Property Slot8 As Integer
        Get
            Return CInt(応変力.vm())
        End Get
        Set(value As Integer)
            応変力.vn(value)
        End Set
    End Property
    Public Property Slot9 As Integer
        Get
            Return CInt(打撃力.vm())
        End Get
        Set(value As Integer)
            打撃力.vn(value)
        End Set
    End Property
    Public Property Slot10 As Integer
        Get
            Return CInt(気力.vm())
        End Get
        Set(value As Integer)
            気力.vn(value)
        End Set
    End Property
    Public Property Slot11 As Integer
        Get
            Return CInt(器用さ.vm())
        End Get
        Set(value As Integer)
            器用さ.vn(value)
        End Set
    End Property
    Public Property Slot12 As Integer
        Get
            Return CInt(歩く.vm())
        End Get
        Set(value As Integer)
            歩く.vn(value)
        End Set
    End Property
    Public Property Slot13 As Integer
        Get
            Return CInt(動く.vm())
        End Get
        Set(value As Integer)
            動く.vn(value)
        End Set
    End Property
    Public Property Slot14 As Integer
        Get
            Return CInt(集中力.vm())
        End Get
        Set(value As Integer)
            集中力.vn(value)
        End Set
    End Property
    Public Property Slot15 As Integer
        Get
            Return CInt(支配力.vm())
        End Get
        Set(value As Integer)
            支配力.vn(value)
        End Set
    End Property
    Public Property Slot16 As Integer
        Get
            Return CInt(分析力.vm())
        End Get
        Set(value As Integer)
            分析力.vn(value)
        End Set
    End Property
    Public Property Slot17 As Integer
        Get
            Return CInt(数学.vm())
        End Get
        Set(value As Integer)
            数学.vn(value)
        End Set
    End Property
    Public Property Slot18 As Integer
        Get
            Return CInt(人望.vm())
        End Get
        Set(value As Integer)
            人望.vn(value)
        End Set
    End Property


    Private Sub 初期化(ByRef zDefID As String)


        体力 = New Counter(zDefID, 0, "")
        知力 = New Counter(zDefID, 0, "")
        速度 = New Counter(zDefID, 0, "")
        精神力 = New Counter(zDefID, 0, "")
        生命力 = New Counter(zDefID, 0, "")
        筋力 = New Counter(zDefID, 0, "")
        外見 = New Counter(zDefID, 0, "")
        応変力 = New Counter(zDefID, 0, "")
        打撃力 = New Counter(zDefID, 0, "")
        気力 = New Counter(zDefID, 0, "")
        器用さ = New Counter(zDefID, 0, "")
        歩く = New Counter(zDefID, 0, "")
        動く = New Counter(zDefID, 0, "")
        集中力 = New Counter(zDefID, 0, "")
        支配力 = New Counter(zDefID, 0, "")
        分析力 = New Counter(zDefID, 0, "")
        数学 = New Counter(zDefID, 0, "")
        人望 = New Counter(zDefID, 0, "")

        支配力.fsl = 99


    End Sub
    Public Sub New(ByRef zDefID As String)
        初期化(zDefID)
    End Sub

    Public Function Serialize() As String
        Dim mArr(17) As String
        mArr(0) = CStr(体力.vm())
        mArr(1) = CStr(知力.vm())
        mArr(2) = CStr(速度.vm())
        mArr(3) = CStr(精神力.vm())
        mArr(4) = CStr(生命力.vm())
        mArr(5) = CStr(筋力.vm())
        mArr(6) = CStr(外見.vm())
        mArr(7) = CStr(応変力.vm())
        mArr(8) = CStr(打撃力.vm())
        mArr(9) = CStr(気力.vm())
        mArr(10) = CStr(器用さ.vm())
        mArr(11) = CStr(歩く.vm())
        mArr(12) = CStr(動く.vm())
        mArr(13) = CStr(集中力.vm())
        mArr(14) = CStr(支配力.vm())
        mArr(15) = CStr(分析力.vm())
        mArr(16) = CStr(数学.vm())
        mArr(17) = CStr(人望.vm())
        Return Join(mArr, ";")
    End Function
    Public Sub New(ByRef zDefID As String, mString As String)
        Dim mArr() As String = mString.Split(";"c)

        初期化("ID" & mArr(0))

        体力.vn(CInt(mArr(0)))
        知力.vn(CInt(mArr(1)))
        速度.vn(CInt(mArr(2)))
        精神力.vn(CInt(mArr(3)))
        生命力.vn(CInt(mArr(4)))
        筋力.vn(CInt(mArr(5)))
        外見.vn(CInt(mArr(6)))
        応変力.vn(CInt(mArr(7)))
        打撃力.vn(CInt(mArr(8)))
        気力.vn(CInt(mArr(9)))
        器用さ.vn(CInt(mArr(10)))
        歩く.vn(CInt(mArr(11)))
        動く.vn(CInt(mArr(12)))
        集中力.vn(CInt(mArr(13)))
        支配力.vn(CInt(mArr(14)))
        分析力.vn(CInt(mArr(15)))
        数学.vn(CInt(mArr(16)))
        人望.vn(CInt(mArr(17)))

    End Sub

End Class
