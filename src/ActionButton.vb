''' <summary>
''' 画面の上に置くボタン。Active が False のときは表示だけのラベルになる。
''' </summary>
Public Class ActionButton
    Inherits PictureBox

    Public Event Clicked(ByVal value As Integer)
End Class
