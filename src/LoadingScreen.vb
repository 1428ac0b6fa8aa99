''' <summary>
''' 読み込み画面とタイトルメニュー。
''' </summary>
Public Class LoadingScreen
    Public Event eventTitle()
    Public Event eventGameInit()
End Class
