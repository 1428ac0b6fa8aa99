Partial Public Class ShopView

	''' <summary>クローズイベント型</summary>
	Public Delegate Sub DismissHandler()

	''' <summary>選択されたアイテムのID</summary>
	Private selectedId As Integer

	''' <summary>描画オフセット</summary>
	Private detailArea As New Drawing.Rectangle(0, 0, 410, 530)

	'''<summary>モニタPictureBox</summary>
	Private WithEvents Disp As System.Windows.Forms.PictureBox
	''' <summary>閉じるボタン</summary>
	Private WithEvents cPort As ActionButton
	''' <summary>アイテムリスト</summary>
	Private WithEvents cList As ItemListBox
	''' <summary>購入ボタン</summary>
	Private WithEvents cBuy As ActionButton

	''' <summary>クローズイベント宣言</summary>
	Public Event Dismissed As DismissHandler
End Class
