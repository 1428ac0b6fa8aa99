Public Class Statistics
    Public Enum StatisticKind
        A
    End Enum
End Class
