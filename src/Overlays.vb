''' <summary>
''' 画面の上に重ねる確認ダイアログと、画面の画像の写し。
''' </summary>
Public Module Overlays

    Public Class ConfirmDialog
        Public Event Closed()
    End Class
End Module
