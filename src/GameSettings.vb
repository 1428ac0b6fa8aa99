Public Class GameSettings
End Class
