' Decrypts the trial data file with the caller's key and accepts it only when it exists and its
' Unicode text splits into exactly 24 semicolon-separated fields.
Option Explicit On
Option Strict On

Public Class GameDataLoader2
    Public Function ValidateGameData(ByVal key As String) As Boolean
        Dim loaded As Boolean
        Dim path As String = Application.StartupPath & "\Data\krpegamedatatrial.yrt"
        loaded = GameData.Resources.FileExists(path)
        If loaded Then
            Dim raw() As Byte = GameData.Resources.ReadAllBytes(path)
            Dim decoded() As Byte = Calc.Decrypt(raw, key)
            Dim text As String = System.Text.Encoding.Unicode.GetString(decoded, 0, decoded.Length)
            Dim fields() As String = text.Split(CChar(";"))
            ' Any other field count shows a message box and the method returns False.
            If fields.Length <> 24 Then
                MsgBox("ゲームデータを正常に復号できませんでした")
                loaded = False
            End If
        End If
        Return loaded
    End Function
End Class
