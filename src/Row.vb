Public Class Row
End Class
