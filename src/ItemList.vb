''' <summary>
''' 行をドラッグできる ItemListBox (洞窟探検の人物リスト)。
''' </summary>
Public Class ItemList
    Inherits ItemListBox

    Public Event DragStarted(ByVal index As Integer, ByVal source As PictureBox)
    Public Event DragFeedback(ByVal sender As Object, ByVal e As GiveFeedbackEventArgs)
End Class
