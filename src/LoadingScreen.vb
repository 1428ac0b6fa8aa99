''' <summary>
''' 読み込み画面とタイトルメニュー。MainForm.frm_load が最初に作り、読み込みの段階を readMessage、
''' 画面構築の途中経過を showMessage で表示する。exitReadForm でタイトル (はじめから/つづきから) を出す。
''' 画像の読み込み前から使うので、GameData.Images には頼らず文字だけで描く。
''' </summary>
Public Class LoadingScreen
    ''' <summary>「つづきから」: セーブデータを読み込む</summary>
    Public Event eventTitle()
    ''' <summary>「はじめから」: 新しいゲームを始める</summary>
    Public Event eventGameInit()

    ''' <summary>
    ''' Draws the startup screen onto one 1120×630 bitmap owned by a PictureBox, repainting the
    ''' whole image whenever the loading stage or progress text changes, and later turns the same
    ''' PictureBox into a title screen with two buttons. start must run first, because every other
    ''' method draws into Disp.Image. readMessage and showMessage feed stageText and subText into
    ''' DrawLoading. exitReadForm replaces that picture and, unlike the loading view, fetches an
    ''' image from GameData.Images, so it works only once images can be fetched. Each button hides
    ''' the picture and hands control back to the caller through an event.
    ''' </summary>
    Private Disp As PictureBox
    Private WithEvents cNewGame As ActionButton
    Private WithEvents cLoad As ActionButton

    ' 読み込みの段階と、その下に出す途中経過
    Private stageText As String = ""
    Private subText As String = ""

    ''' <summary>
    ''' フォームを画面の大きさ(1120×630)にして読み込み画面を出す。自分の部品はすべて描くので
    ''' 失敗しない(True)。
    ''' </summary>
    Public Function start(ByVal f As Form) As Boolean
        f.ClientSize = New Size(1120, 630)

        Disp = New PictureBox
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(1120, 630)
            ' The control owns a blank bitmap of the screen size, and every drawing call writes
            ' into this image rather than painting on the form.
            .Image = New Bitmap(1120, 630)
            .Visible = True
            .Enabled = True
        End With
        f.Controls.Add(Disp)

        Call DrawLoading()
        ' Load の途中ではフォームはまだ出ていない (Show は何もしない処理系がある) ので、
        ' いったん隠してから出し直し、読み込み画面を描かせる
        f.Visible = False
        f.Visible = True
        ' Refresh and DoEvents make the first frame appear before the caller goes on with its
        ' blocking load on the UI thread.
        f.Refresh()
        Application.DoEvents()
        Return True
    End Function

    ''' <summary>読み込みの段階を表示する</summary>
    Public Sub readMessage(ByVal s As String)
        stageText = s
        ' Clearing subText keeps progress from an earlier stage from showing under a new one.
        subText = ""
        Call DrawLoading()
    End Sub

    ''' <summary>段階の下に途中経過(作った画面の名前など)を表示する</summary>
    Public Sub showMessage(ByVal s As String)
        subText = s
        Call DrawLoading()
    End Sub

    ''' <summary>
    ''' 読み込み画面を閉じてタイトルを出す。新しいゲームの取りやめ、ロード画面の「戻る」、
    ''' 体験版の終わりからもここに戻る。
    ''' </summary>
    Public Sub exitReadForm()
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            g.Clear(Color.Black)
            g.DrawImage(GameData.Images.GetImage("海背景"), 0, 0, New Rectangle(0, 0, 1120, 630), GraphicsUnit.Pixel)
            Using fnt As New Font("MS UI Gothic", 40, FontStyle.Bold)
                Calc.DrawText(g, GameData.TitleText, fnt, New RectangleF(0, 150, 1120, 80), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            End Using
            Using fnt As New Font("MS UI Gothic", 16)
                Calc.DrawText(g, "体験版", fnt, New RectangleF(0, 230, 1120, 30), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            End Using
        End Using

        ' The buttons are created only on the first call, and later returns to the title reuse
        ' them, so they are never added to Disp twice.
        If Me.cNewGame Is Nothing Then
            Me.cNewGame = New ActionButton(New Point(485, 400), New Size(150, 25))
            Me.cLoad = New ActionButton(New Point(485, 440), New Size(150, 25))
            Disp.Controls.Add(Me.cNewGame)
            Disp.Controls.Add(Me.cLoad)
        End If
        With Me.cNewGame
            .FontSize = 14
            ' SetBackground is repeated on every call, after the title image has been redrawn
            ' above.
            .SetBackground(Disp.Image)
            .Caption = "はじめから"
            .Visible = True
        End With
        With Me.cLoad
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "つづきから"
            .Visible = True
        End With

        Disp.Visible = True
        Disp.Enabled = True
        Disp.BringToFront()
        Disp.Refresh()
    End Sub

    ' 「はじめから」
    Private Sub cNewGame_Clicked(ByVal value As Integer) Handles cNewGame.Clicked
        ' タイトルは隠し、次の画面を出すのは MainForm に任せる
        Disp.Visible = False
        RaiseEvent eventGameInit()
    End Sub

    ' 「つづきから」
    Private Sub cLoad_Clicked(ByVal value As Integer) Handles cLoad.Clicked
        ' This is the same hand-off as the new-game button. The buttons stay on Disp, so
        ' exitReadForm can show them again.
        Disp.Visible = False
        RaiseEvent eventTitle()
    End Sub

    ' 読み込み画面: 黒地にタイトル、段階、途中経過
    Private Sub DrawLoading()
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            g.Clear(Color.Black)
            Using fnt As New Font("MS UI Gothic", 24, FontStyle.Bold)
                Calc.DrawText(g, "体験版 " & GameData.TitleText, fnt, New RectangleF(0, 200, 1120, 50), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            End Using
            Using fnt As New Font("MS UI Gothic", 14)
                Calc.DrawText(g, "Now Loading...", fnt, New RectangleF(0, 300, 1120, 30), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                Calc.DrawText(g, stageText, fnt, New RectangleF(0, 340, 1120, 30), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                Calc.DrawText(g, subText, fnt, New RectangleF(0, 370, 1120, 30), Color.Gray, StringAlignment.Center, StringAlignment.Center, False)
            End Using
        End Using
        ' Refresh plus DoEvents repaints at once, so each message appears while the caller is
        ' still busy loading.
        Disp.Refresh()
        Application.DoEvents()
    End Sub

End Class
