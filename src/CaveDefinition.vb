Public Class CaveDefinition
End Class
