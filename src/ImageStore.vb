Public Class ImageStore
End Class
