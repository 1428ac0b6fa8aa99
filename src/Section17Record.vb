Public Class Section17Record
End Class
