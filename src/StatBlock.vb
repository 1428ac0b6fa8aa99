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
                Return CInt(体力.GetValue())
            Case SlotKey.Key2
                Return CInt(知力.GetValue())
            Case SlotKey.Key3
                Return CInt(速度.GetValue())
            Case SlotKey.Key4
                Return CInt(精神力.GetValue())
            Case SlotKey.Key5
                Return CInt(生命力.GetValue())
            Case SlotKey.Key6
                Return CInt(筋力.GetValue())
            Case SlotKey.Key7
                Return CInt(外見.GetValue())
            Case SlotKey.Key8
                Return CInt(応変力.GetValue())
            Case SlotKey.Key9
                Return CInt(打撃力.GetValue())
            Case SlotKey.Key10
                Return CInt(気力.GetValue())
            Case SlotKey.Key11
                Return CInt(器用さ.GetValue())
            Case SlotKey.Key12
                Return CInt(歩く.GetValue())
            Case SlotKey.Key13
                Return CInt(動く.GetValue())
            Case SlotKey.Key14
                Return CInt(集中力.GetValue())
            Case SlotKey.Key15
                Return CInt(支配力.GetValue())
            Case SlotKey.Key16
                Return CInt(分析力.GetValue())
            Case SlotKey.Key17
                Return CInt(数学.GetValue())
            Case SlotKey.Key18
                Return CInt(人望.GetValue())
            Case Else : Return 0
        End Select
    End Function

    Public Property Slot1 As Integer
        Get
            Return CInt(体力.GetValue())
        End Get
        Set(value As Integer)
            体力.SetValue(value)
        End Set
    End Property
    Public Property Slot2 As Integer
        Get
            Return CInt(知力.GetValue())
        End Get
        Set(value As Integer)
            知力.SetValue(value)
        End Set
    End Property
    Public Property Slot3 As Integer
        Get
            Return CInt(速度.GetValue())
        End Get
        Set(value As Integer)
            速度.SetValue(value)
        End Set
    End Property
    Public Property Slot4 As Integer
        Get
            Return CInt(精神力.GetValue())
        End Get
        Set(value As Integer)
            精神力.SetValue(value)
        End Set
    End Property
    Public Property Slot5 As Integer
        Get
            Return CInt(生命力.GetValue())
        End Get
        Set(value As Integer)
            生命力.SetValue(value)
        End Set
    End Property
    Public Property Slot6 As Integer
        Get
            Return CInt(筋力.GetValue())
        End Get
        Set(value As Integer)
            筋力.SetValue(value)
        End Set
    End Property
    Public Property Slot7 As Integer
        Get
            Return CInt(外見.GetValue())
        End Get
        Set(value As Integer)
            外見.SetValue(value)
        End Set
    End Property
    Public Property Slot8 As Integer
        Get
            Return CInt(応変力.GetValue())
        End Get
        Set(value As Integer)
            応変力.SetValue(value)
        End Set
    End Property
    Public Property Slot9 As Integer
        Get
            Return CInt(打撃力.GetValue())
        End Get
        Set(value As Integer)
            打撃力.SetValue(value)
        End Set
    End Property
    Public Property Slot10 As Integer
        Get
            Return CInt(気力.GetValue())
        End Get
        Set(value As Integer)
            気力.SetValue(value)
        End Set
    End Property
    Public Property Slot11 As Integer
        Get
            Return CInt(器用さ.GetValue())
        End Get
        Set(value As Integer)
            器用さ.SetValue(value)
        End Set
    End Property
    Public Property Slot12 As Integer
        Get
            Return CInt(歩く.GetValue())
        End Get
        Set(value As Integer)
            歩く.SetValue(value)
        End Set
    End Property
    Public Property Slot13 As Integer
        Get
            Return CInt(動く.GetValue())
        End Get
        Set(value As Integer)
            動く.SetValue(value)
        End Set
    End Property
    Public Property Slot14 As Integer
        Get
            Return CInt(集中力.GetValue())
        End Get
        Set(value As Integer)
            集中力.SetValue(value)
        End Set
    End Property
    Public Property Slot15 As Integer
        Get
            Return CInt(支配力.GetValue())
        End Get
        Set(value As Integer)
            支配力.SetValue(value)
        End Set
    End Property
    Public Property Slot16 As Integer
        Get
            Return CInt(分析力.GetValue())
        End Get
        Set(value As Integer)
            分析力.SetValue(value)
        End Set
    End Property
    Public Property Slot17 As Integer
        Get
            Return CInt(数学.GetValue())
        End Get
        Set(value As Integer)
            数学.SetValue(value)
        End Set
    End Property
    Public Property Slot18 As Integer
        Get
            Return CInt(人望.GetValue())
        End Get
        Set(value As Integer)
            人望.SetValue(value)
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

        支配力.Maximum = 99


    End Sub
    Public Sub New(ByRef zDefID As String)
        初期化(zDefID)
    End Sub

    Public Function Serialize() As String
        Dim mArr(17) As String
        mArr(0) = CStr(体力.GetValue())
        mArr(1) = CStr(知力.GetValue())
        mArr(2) = CStr(速度.GetValue())
        mArr(3) = CStr(精神力.GetValue())
        mArr(4) = CStr(生命力.GetValue())
        mArr(5) = CStr(筋力.GetValue())
        mArr(6) = CStr(外見.GetValue())
        mArr(7) = CStr(応変力.GetValue())
        mArr(8) = CStr(打撃力.GetValue())
        mArr(9) = CStr(気力.GetValue())
        mArr(10) = CStr(器用さ.GetValue())
        mArr(11) = CStr(歩く.GetValue())
        mArr(12) = CStr(動く.GetValue())
        mArr(13) = CStr(集中力.GetValue())
        mArr(14) = CStr(支配力.GetValue())
        mArr(15) = CStr(分析力.GetValue())
        mArr(16) = CStr(数学.GetValue())
        mArr(17) = CStr(人望.GetValue())
        Return Join(mArr, ";")
    End Function
    Public Sub New(ByRef zDefID As String, mString As String)
        Dim mArr() As String = mString.Split(";"c)

        初期化("ID" & mArr(0))

        体力.SetValue(CInt(mArr(0)))
        知力.SetValue(CInt(mArr(1)))
        速度.SetValue(CInt(mArr(2)))
        精神力.SetValue(CInt(mArr(3)))
        生命力.SetValue(CInt(mArr(4)))
        筋力.SetValue(CInt(mArr(5)))
        外見.SetValue(CInt(mArr(6)))
        応変力.SetValue(CInt(mArr(7)))
        打撃力.SetValue(CInt(mArr(8)))
        気力.SetValue(CInt(mArr(9)))
        器用さ.SetValue(CInt(mArr(10)))
        歩く.SetValue(CInt(mArr(11)))
        動く.SetValue(CInt(mArr(12)))
        集中力.SetValue(CInt(mArr(13)))
        支配力.SetValue(CInt(mArr(14)))
        分析力.SetValue(CInt(mArr(15)))
        数学.SetValue(CInt(mArr(16)))
        人望.SetValue(CInt(mArr(17)))

    End Sub

End Class
