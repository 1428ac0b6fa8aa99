Public Class TrialEndForm

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub frm2_load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Chr(13) + Chr(10) splits the message over two label lines.
        Me.Label1.Text = "お疲れ様でした。体験版はここまでです" + Chr(13) + Chr(10) + "タイトルに戻ります"
    End Sub
End Class
