''' <summary>
''' チェックボックス、ラジオボタン、またはアイコンのメニューボタン。
''' </summary>
Public Class CellControl
    Inherits PictureBox

    Public Event Clicked(ByVal sender As Object, ByVal e As MouseEventArgs)
End Class
