''' <summary>
''' TableBuilder の表で行を並べるリスト。チェック列とスクロールバーを持つ。
''' </summary>
Public Class ItemListBox
    Inherits PictureBox

    Public Event ItemPointed(ByVal index As Integer, ByVal column As Integer)
    Public Event PointerLeft()
    Public Event SelectionChanged(ByVal index As Integer, ByVal column As Integer)
End Class
