''' <summary>
''' セーブとロードの画面。
''' </summary>
Public Class SaveLoadPanel
    Public Event eventClose()
    Public Event eventEndSave()
    Public Event eventEndLoad()
    Public Event eventStartLoad()
    Public Event eventEndNoLoad()
End Class
