Public Class Section20Record
End Class
