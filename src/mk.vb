Public Class IntroScene

    Public Delegate Sub StoryFinishedHandler()
    Public Delegate Sub ChapterFinishedHandler()

    Public Event StoryFinished As StoryFinishedHandler
    Public Event ChapterFinished As ChapterFinishedHandler
    Dim WithEvents cMovie As TypewriterPanel
    Dim WithEvents Disp As PictureBox

    Sub New(f As Form)
        Dim Img As New Bitmap(1120, 630)
        Img.SetResolution(96.012, 96.012)
        Dim g As Graphics = Graphics.FromImage(Img)

        ' The source rectangle, bitmap and PictureBox all use 1120x630, so the backdrop is drawn
        ' at one-to-one size.
        g.DrawImage(GameData.Images.GetImage("海背景"), 0, 0, New Rectangle(0, 0, 1120, 630), GraphicsUnit.Pixel)
        Call Calc.FillShade(g, New Point(0, 0), Img.Size, Color.Black, 50)
        ' Only the Graphics is disposed; the bitmap stays alive as the PictureBox image.
        g.Dispose()

        Disp = New PictureBox
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(1120, 630)
            .Image = Img
            .Visible = False
            .Enabled = False
        End With
        ' Added hidden and disabled; PlayStage shows it only while a scene runs.
        f.Controls.Add(Disp)
        Me.cMovie = New TypewriterPanel(New Point(150, 20), New Size(1000, 600))
        With Me.cMovie
            .Font_Size = 12
            .Bold = True
            .Direction = TypewriterPanel.TextDirection.Normal
            .Col_shadow = 0
            .AddObj(Disp.Image)
            .Visible = True
        End With
        ' As a child of Disp, the panel is placed relative to the backdrop and is hidden whenever
        ' the backdrop is hidden.
        Disp.Controls.Add(Me.cMovie)
    End Sub

    Private Sub Disp_Click(sender As Object, e As EventArgs) Handles Disp.Click
        Application.DoEvents()
    End Sub

    Private Sub StoryLine1()
        Dim NS As String = ""
        ' Each use of the player name is wrapped in the same gold color tag.
        NS &= "ロンデール王国第二王子<color=#ffd700>" & GameData.Text.PlayerName & "</color>は苛立っていた" & vbCrLf
        NS &= "建国200年を迎え、王国の経済発展は他国が羨むほどの勢いであったが、" & vbCrLf
        NS &= "この国の政治は商人が握っているといっても過言ではないほどの影響力があった" & vbCrLf & vbCrLf

        NS &= "国王、王族、貴族らは援助という名の賄賂を受け、彼らに都合の良い法律が制定されていった結果、" & vbCrLf
        NS &= "生産者は商品を買い叩かれ、消費者は他国と比べ、高価な値段で購入しなくてはならなくなった" & vbCrLf
        NS &= "この国の生産、流通、販売、そして輸出と輸入を押さえると、彼らが決めた値段がそのまま商品の価格になったのだ" & vbCrLf
        NS &= "特に王国御用達商人と呼ばれる１０人の商人の影響力は傑出しており、" & vbCrLf
        NS &= "もう誰にも彼らを止める手立てはなくなってしまった" & vbCrLf & vbCrLf

        NS &= "なによりも<color=#ffd700>" & GameData.Text.PlayerName & "</color>を苛立たせたのは、そのような状況になりながら何もしない父親である国王に対してである" & vbCrLf
        NS &= "商人の力を削ぐため、規制緩和などの法律を作るように何度も提案したのだが、" & vbCrLf
        NS &= "商売を知らない人間が余計なことをして、王国の経済が破綻したらどうするのだ、と諌められ、" & vbCrLf
        NS &= "ならばと商売を始めてみると、金儲けのような卑しい真似を王族がするな、と怒られた" & vbCrLf
        NS &= "商人の過度な支配を是正しようとする<color=#ffd700>" & GameData.Text.PlayerName & "</color>は、生産者を始め多くの国民から支持されていた" & vbCrLf
        NS &= "一方その人気を危険と判断した王国御用達商人は、王族は中立性を保つため政治活動禁止の法律を作り、彼の動きを縛った" & vbCrLf & vbCrLf

        NS &= "ある日、身動きができずただ海を眺めていた<color=#ffd700>" & GameData.Text.PlayerName & "</color>は、漁から戻ってきた漁師から信じられない話を聞いた" & vbCrLf
        NS &= "伝説のローフェ諸島へ行く方法を発見したというのだ" & vbCrLf & vbCrLf

        NS &= "ローフェ諸島は古代の歴史書にも書かれている、ロンデール王国の東南に存在する伝説の島々である" & vbCrLf
        NS &= "伝説とはいえ、遠くに島々を見たものは、古代から現代まで数限りなくいる" & vbCrLf
        NS &= "だが島に近づこうとすると、不思議な海流に船は飲まれ、はるか彼方に流されるのである" & vbCrLf & vbCrLf

        NS &= "むかしむかし人間が人間でなかった頃、この海域に巨大彗星が衝突し、" & vbCrLf
        NS &= "海底にできた隆起の影響でこの不思議な海流が生まれた" & vbCrLf & vbCrLf

        NS &= "古代の賢者は、このように記している" & vbCrLf
        NS &= "海で漂流した漁師や、島流しの刑に処された罪人が、運よくたどり着ける場所、であるという" & vbCrLf & vbCrLf

        NS &= "近年、伝説のローフェ諸島の島と島を行き来している巨大帆船が、漁師たちにたびたび目撃されていた" & vbCrLf
        NS &= "巨大帆船は３０年前にロンデール王国で初めて建造されたのを皮切りに、各国で建造が行われるようになった船である" & vbCrLf
        NS &= "過去にも人力で進むガレー船をみたという報告が記録されていたが、" & vbCrLf
        NS &= "巨大帆船が航行しているとすれば、それなりの規模の人口と技術があると想像できる" & vbCrLf
        NS &= "もしかしたら、王国とは違う独自の文化や発達した技術を持っている可能性がある" & vbCrLf & vbCrLf

        NS &= "<color=#ffd700>" & GameData.Text.PlayerName & "</color>はローフェ諸島に行く方法を聞くと、漁師に船の調達を依頼し、" & vbCrLf
        NS &= "準備完了の報告を受けると、誰にも言わず、ロンデール王国を飛び出した" & vbCrLf

        Me.cMovie.Visible = True
        Me.cMovie.AddStr(NS, 125, 5000)

    End Sub

    Private Sub StoryLine2()
        Dim NS As String = ""
    End Sub

    ''' <summary>
    ''' Value 0 plays the prologue and raises StoryFinished; 1 raises ChapterFinished; any other
    ''' value only shows and hides the backdrop, with no event.
    ''' </summary>
    Public Sub PlayStage(ByVal stDisp As Integer)

        Me.Disp.Enabled = True
        Me.Disp.Visible = True
        ' Brings the backdrop in front of the other controls on the form while the scene plays.
        Me.Disp.BringToFront()
        If stDisp = 0 Then
            Application.DoEvents()
            Call Me.StoryLine1()
        ElseIf stDisp = 1 Then
            Call Me.StoryLine2()
        End If
        Me.Disp.Enabled = False
        If stDisp = 0 Then
            ' Events are raised before the backdrop is hidden, so handlers run while it is still
            ' on screen.
            RaiseEvent StoryFinished()
        ElseIf stDisp = 1 Then
            RaiseEvent ChapterFinished()
        End If
        Me.Disp.Visible = False
        Me.cMovie.Visible = False
    End Sub


End Class

Public Class TitleScreen

End Class
