''' <summary>
''' 海戦の相手の海の魔物 (データ第16部から作る)。
''' </summary>
Public Class EnemyShip
    ''' <summary>魔物ID</summary>
    Public Property guk As Integer
    ''' <summary>HP</summary>
    Public Property gul As Integer
    ''' <summary>攻撃力</summary>
    Public Property gum As Integer
    ''' <summary>回避</summary>
    Public Property gun As Integer
    ''' <summary>名前 (画像のキー)</summary>
    Public Property guo As String
    ''' <summary>攻撃の型</summary>
    Public Property gup As Integer

    Public Sub New(ByVal 名前 As String)
        guo = 名前
    End Sub
End Class
