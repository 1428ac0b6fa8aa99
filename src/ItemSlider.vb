''' <summary>
''' 洞窟探検の持ち物の数を選ぶスライダー。
''' </summary>
Public Class ItemSlider
    Inherits ValueSlider
End Class
