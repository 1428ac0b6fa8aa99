''' <summary>
''' 物語の文章を一文字ずつ表示するパネル。
''' </summary>
Public Class TypewriterPanel
    Inherits PictureBox
End Class
