Public Class TimeSlot
    Public Enum SlotCategory
        A
    End Enum
    Public Enum SlotMode
        A
    End Enum
End Class
