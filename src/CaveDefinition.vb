''' <summary>
''' 洞窟の定義 (データ第10部)。行は "ID,名前,島ID,ランク,横幅,縦幅"。
''' </summary>
Public Class CaveDefinition
    Private z洞窟ID As Integer
    Private z洞窟名 As String
    Private z島ID As Integer
    Private zランク As Integer
    Private z横幅 As Integer
    Private z縦幅 As Integer

    Sub New()

    End Sub

    Public Sub Parse(txの内容 As String)

        ' Splits on every comma with no quoting, so the name field cannot hold a comma. Fewer than
        ' six fields raise IndexOutOfRangeException, and a non-numeric number field makes CInt
        ' throw.
        Dim mArr() As String = txの内容.Split(","c)
        ' For example, "3,name,2,1,40,30" gives Id 3, RegionId 2, Rank 1, Width 40 and Height 30.
        z洞窟ID = CInt(mArr(0))
        z洞窟名 = mArr(1)
        z島ID = CInt(mArr(2))
        zランク = CInt(mArr(3))
        z横幅 = CInt(mArr(4))
        z縦幅 = CInt(mArr(5))

    End Sub

    ''' <summary>洞窟ID (1～100)</summary>
    ReadOnly Property Id() As Integer
        Get
            Return z洞窟ID
        End Get
    End Property

    ReadOnly Property Name() As String
        Get
            Return z洞窟名
        End Get
    End Property

    ''' <summary>洞窟のある島のID</summary>
    ReadOnly Property RegionId() As Integer
        Get
            Return z島ID
        End Get
    End Property

    ''' <summary>洞窟のランク (1～5)</summary>
    ReadOnly Property Rank() As Integer
        Get
            Return zランク
        End Get
    End Property

    ''' <summary>フロアの横幅</summary>
    ReadOnly Property Width() As Integer
        Get
            Return z横幅
        End Get
    End Property

    ''' <summary>フロアの縦幅</summary>
    ReadOnly Property Height() As Integer
        Get
            Return z縦幅
        End Get
    End Property

End Class
