Public Class TurnEntry
End Class
