Public Class TableBuilder
End Class
