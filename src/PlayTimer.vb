Public Class PlayTimer
End Class
