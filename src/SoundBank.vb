Public Class SoundBank
End Class
