''' <summary>
''' 海戦の相手の海の魔物 (データ第16部から作る)。
''' </summary>
Public Class EnemyShip
    ''' <summary>魔物ID</summary>
    Public Property Id As Integer
    ''' <summary>HP</summary>
    Public Property HitPoints As Integer
    ''' <summary>攻撃力</summary>
    Public Property Attack As Integer
    ''' <summary>回避</summary>
    Public Property Evasion As Integer
    ''' <summary>名前 (画像のキー)</summary>
    Public Property Name As String
    ''' <summary>攻撃の型</summary>
    Public Property SizeClass As Integer

    Public Sub New(ByVal 名前 As String)
        Name = 名前
    End Sub
End Class
