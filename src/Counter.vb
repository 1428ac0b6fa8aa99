''' <summary>
''' メモリ上で値をそのまま持たないための数値の入れ物。値はキーから作った値と、インスタンスごとの
''' 乱数で隠して持つ。Maximum を決めると、それを超える値は Maximum に揃える。
''' </summary>
Public Class Counter
    Private ReadOnly mask As Long
    Private hidden As Long
    Private limit As Long = Long.MaxValue
    Private Shared ReadOnly seedSource As New Random()

    Public Sub New(ByVal key As String, ByVal value As Long, Optional ByVal label As String = "")
        Dim salt As Long
        SyncLock seedSource
            ' Two Next values, each below 2^31, are combined by shifting one up 31 bits and XORing
            ' the other. Each instance gets its own salt even when keys match.
            salt = (CLng(seedSource.Next()) << 31) Xor seedSource.Next()
        End SyncLock
        ' The stored form is value XOR mask, and GetValue applies the same XOR to recover it.
        mask = salt Xor (CLng(If(key, "").GetHashCode()) << 16)
        SetValue(value)
    End Sub

    Public Function GetValue() As Long
        Return hidden Xor mask
    End Function

    Public Sub SetValue(ByVal value As Long)
        ' The Maximum cap applies on every write, including AddValue and Subtract.
        hidden = Math.Min(value, limit) Xor mask
    End Sub

    Public Sub AddValue(ByVal value As Long)
        SetValue(GetValue() + value)
    End Sub

    Public Sub Subtract(ByVal value As Long)
        SetValue(GetValue() - value)
    End Sub

    ''' <summary>これ以上にならない値。</summary>
    Public Property Maximum As Long
        Get
            Return limit
        End Get
        Set(ByVal value As Long)
            limit = value
            ' Storing the current value again cuts it down at once. For example, a value of 80
            ' becomes 50 when Maximum is set to 50.
            SetValue(GetValue())
        End Set
    End Property
End Class
