Public Class CrewEntry
End Class
