''' <summary>
''' 海戦の相手の海賊船 (データ第14部から作る)。
''' </summary>
Public Class EnemyFleet
    ''' <summary>海賊ID</summary>
    Public Property gtw As Integer
    ''' <summary>大砲ID</summary>
    Public Property gtx As Integer
    ''' <summary>一斉射撃の門数</summary>
    Public Property gty As Integer
    ''' <summary>船員数</summary>
    Public Property gtz As Integer
    ''' <summary>砲弾数</summary>
    Public Property gua As Integer
    Public Property gub As Integer
    ''' <summary>白兵戦の強さ</summary>
    Public Property guc As Integer
    ''' <summary>船体の耐久</summary>
    Public Property gud As Integer
    ''' <summary>大砲のレベル</summary>
    Public Property gue As Integer
    ''' <summary>船体の最大耐久</summary>
    Public Property guf As Integer
    Public Property gug As Integer
    ''' <summary>船種ID</summary>
    Public Property guh As Integer
    Public Property gui As Integer
    ''' <summary>船名</summary>
    Public Property guj As String

    Public Sub New(ByVal キー As String, ByVal 船名 As String)
        guj = 船名
    End Sub
End Class
