Public Class Section12Record
End Class
