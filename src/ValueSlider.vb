''' <summary>
''' 数値を選ぶスライダー。
''' </summary>
Public Class ValueSlider
    Inherits PictureBox

    Public Event ValueChanged(ByRef value As Integer, ByRef cancel As Boolean)
    Public Event NumberChanged(ByVal index As Integer, ByVal value As Integer)
End Class
