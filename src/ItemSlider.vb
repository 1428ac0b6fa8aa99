''' <summary>
''' 洞窟探検の持ち物の数を選ぶスライダー (ValueSlider と同じもの)。
''' </summary>
Public Class ItemSlider
    Inherits ValueSlider

    Public Sub New(ByVal location As Point, ByVal size As Size)
        MyBase.New(location, size)
    End Sub
End Class
