''' <summary>
''' 新しいゲームを始める画面 (名前と方針の入力、世界の生成)。
''' </summary>
Public Class GameInitializer
    Public Event eventMakeDataStart()
    Public Event eventMakeDataEnd()
    Public Event eventOpening()
    Public Event eventNewGame()
    Public Event eventBack()
End Class
