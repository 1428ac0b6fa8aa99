''' <summary>
''' Shows full-window story scenes over a darkened sea backdrop. The constructor composes a 1120×630
''' backdrop from "海背景", adds it hidden to the owner form and puts a TypewriterPanel on it;
''' PlayStage then shows the backdrop, runs the scene for the requested stage, raises the matching
''' event and hides everything again. The prologue text is built at call time from
''' GameData.Text.PlayerName, so it uses whatever name the new game stored. The same file holds
''' TitleScreen, whose readStart registers plain filled or transparent bitmaps under every image
''' name the screens request, including names taken from GameData.Index records, and paints the sea
''' chart with one colored disc per island. If an IntroScene is built before "海背景" is registered,
''' ImageStore returns a transparent 48×48 bitmap and the backdrop is only the black shade.
''' </summary>
Public Class IntroScene

    Public Delegate Sub StoryFinishedHandler()
    Public Delegate Sub ChapterFinishedHandler()

    Public Event StoryFinished As StoryFinishedHandler
    Public Event ChapterFinished As ChapterFinishedHandler
    Dim WithEvents cMovie As TypewriterPanel
    Dim WithEvents Disp As PictureBox

    Sub New(owner As Form)
        Dim backdrop As New Bitmap(1120, 630)
        backdrop.SetResolution(96.012, 96.012)
        Dim g As Graphics = Graphics.FromImage(backdrop)

        ' The source rectangle, bitmap and PictureBox all use 1120x630, so the backdrop is drawn
        ' at one-to-one size.
        g.DrawImage(GameData.Images.GetImage("海背景"), 0, 0, New Rectangle(0, 0, 1120, 630), GraphicsUnit.Pixel)
        ' Darkens the whole backdrop with black at strength 50, the same call and amount
        ' GameInitializer uses for its background.
        Call Calc.FillShade(g, New Point(0, 0), backdrop.Size, Color.Black, 50)
        ' Only the Graphics is disposed; the bitmap stays alive as the PictureBox image.
        g.Dispose()

        Disp = New PictureBox
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(1120, 630)
            .Image = backdrop
            .Visible = False
            .Enabled = False
        End With
        ' Added hidden and disabled; PlayStage shows it only while a scene runs.
        owner.Controls.Add(Disp)
        Me.cMovie = New TypewriterPanel(New Point(150, 20), New Size(1000, 600))
        With Me.cMovie
            .Font_Size = 12
            .Bold = True
            .Direction = TypewriterPanel.TextDirection.Normal
            .Col_shadow = 0
            ' Passes the same bitmap that Disp displays.
            .AddObj(Disp.Image)
            .Visible = True
        End With
        ' As a child of Disp, the panel is placed relative to the backdrop and is hidden whenever
        ' the backdrop is hidden.
        Disp.Controls.Add(Me.cMovie)
    End Sub

    Private Sub Disp_Click(sender As Object, e As EventArgs) Handles Disp.Click
        ' A click on the backdrop only pumps pending window messages. It neither skips nor ends
        ' the scene.
        Application.DoEvents()
    End Sub

    Private Sub ShowPrologue()
        ' Rebuilt on every call, so each play uses the current PlayerName. A single vbCrLf ends a
        ' line, and a doubled vbCrLf separates paragraphs.
        Dim story As String = ""
        ' Each use of the player name is wrapped in the same gold color tag.
        story &= "ロンデール王国第二王子<color=#ffd700>" & GameData.Text.PlayerName & "</color>は苛立っていた" & vbCrLf
        story &= "建国200年を迎え、王国の経済発展は他国が羨むほどの勢いであったが、" & vbCrLf
        story &= "この国の政治は商人が握っているといっても過言ではないほどの影響力があった" & vbCrLf & vbCrLf

        story &= "国王、王族、貴族らは援助という名の賄賂を受け、彼らに都合の良い法律が制定されていった結果、" & vbCrLf
        story &= "生産者は商品を買い叩かれ、消費者は他国と比べ、高価な値段で購入しなくてはならなくなった" & vbCrLf
        story &= "この国の生産、流通、販売、そして輸出と輸入を押さえると、彼らが決めた値段がそのまま商品の価格になったのだ" & vbCrLf
        story &= "特に王国御用達商人と呼ばれる１０人の商人の影響力は傑出しており、" & vbCrLf
        story &= "もう誰にも彼らを止める手立てはなくなってしまった" & vbCrLf & vbCrLf

        story &= "なによりも<color=#ffd700>" & GameData.Text.PlayerName & "</color>を苛立たせたのは、そのような状況になりながら何もしない父親である国王に対してである" & vbCrLf
        story &= "商人の力を削ぐため、規制緩和などの法律を作るように何度も提案したのだが、" & vbCrLf
        story &= "商売を知らない人間が余計なことをして、王国の経済が破綻したらどうするのだ、と諌められ、" & vbCrLf
        story &= "ならばと商売を始めてみると、金儲けのような卑しい真似を王族がするな、と怒られた" & vbCrLf
        story &= "商人の過度な支配を是正しようとする<color=#ffd700>" & GameData.Text.PlayerName & "</color>は、生産者を始め多くの国民から支持されていた" & vbCrLf
        story &= "一方その人気を危険と判断した王国御用達商人は、王族は中立性を保つため政治活動禁止の法律を作り、彼の動きを縛った" & vbCrLf & vbCrLf

        story &= "ある日、身動きができずただ海を眺めていた<color=#ffd700>" & GameData.Text.PlayerName & "</color>は、漁から戻ってきた漁師から信じられない話を聞いた" & vbCrLf
        story &= "伝説のローフェ諸島へ行く方法を発見したというのだ" & vbCrLf & vbCrLf

        story &= "ローフェ諸島は古代の歴史書にも書かれている、ロンデール王国の東南に存在する伝説の島々である" & vbCrLf
        story &= "伝説とはいえ、遠くに島々を見たものは、古代から現代まで数限りなくいる" & vbCrLf
        story &= "だが島に近づこうとすると、不思議な海流に船は飲まれ、はるか彼方に流されるのである" & vbCrLf & vbCrLf

        story &= "むかしむかし人間が人間でなかった頃、この海域に巨大彗星が衝突し、" & vbCrLf
        story &= "海底にできた隆起の影響でこの不思議な海流が生まれた" & vbCrLf & vbCrLf

        story &= "古代の賢者は、このように記している" & vbCrLf
        story &= "海で漂流した漁師や、島流しの刑に処された罪人が、運よくたどり着ける場所、であるという" & vbCrLf & vbCrLf

        story &= "近年、伝説のローフェ諸島の島と島を行き来している巨大帆船が、漁師たちにたびたび目撃されていた" & vbCrLf
        story &= "巨大帆船は３０年前にロンデール王国で初めて建造されたのを皮切りに、各国で建造が行われるようになった船である" & vbCrLf
        story &= "過去にも人力で進むガレー船をみたという報告が記録されていたが、" & vbCrLf
        story &= "巨大帆船が航行しているとすれば、それなりの規模の人口と技術があると想像できる" & vbCrLf
        story &= "もしかしたら、王国とは違う独自の文化や発達した技術を持っている可能性がある" & vbCrLf & vbCrLf

        story &= "<color=#ffd700>" & GameData.Text.PlayerName & "</color>はローフェ諸島に行く方法を聞くと、漁師に船の調達を依頼し、" & vbCrLf
        story &= "準備完了の報告を受けると、誰にも言わず、ロンデール王国を飛び出した" & vbCrLf

        ' Needed because PlayStage hides the panel at the end of every scene.
        Me.cMovie.Visible = True
        ' PlayStage disables and then hides the backdrop as soon as this call returns, so the
        ' story stays on screen only while AddStr keeps control.
        Me.cMovie.AddStr(story, 125, 5000)

    End Sub

    Private Sub ShowEnding()
        Dim story As String = ""
    End Sub

    ''' <summary>
    ''' Value 0 plays the prologue and raises StoryFinished; 1 raises ChapterFinished; any other
    ''' value only shows and hides the backdrop, with no event.
    ''' </summary>
    Public Sub PlayStage(ByVal stage As Integer)

        ' Enabled and Visible are set before the scene and cleared after it, so every call,
        ' whatever the stage, leaves Disp hidden and disabled.
        Me.Disp.Enabled = True
        Me.Disp.Visible = True
        ' Brings the backdrop in front of the other controls on the form while the scene plays.
        Me.Disp.BringToFront()
        If stage = 0 Then
            ' Pumps pending messages so the backdrop just brought to the front can paint before
            ' the prologue starts.
            Application.DoEvents()
            Call Me.ShowPrologue()
        ElseIf stage = 1 Then
            Call Me.ShowEnding()
        End If
        ' Disabled before the events are raised, so the backdrop takes no input while the handlers
        ' run.
        Me.Disp.Enabled = False
        If stage = 0 Then
            ' Events are raised before the backdrop is hidden, so handlers run while it is still
            ' on screen.
            RaiseEvent StoryFinished()
        ElseIf stage = 1 Then
            RaiseEvent ChapterFinished()
        End If
        Me.Disp.Visible = False
        ' The panel is hidden as well, and ShowPrologue makes it visible again on the next play.
        Me.cMovie.Visible = False
    End Sub


End Class

''' <summary>
''' 体験版の画像カタログ (SoundLoader の画像版)。画像データはないので、呼び出し側が切り取る大きさの
''' 白紙の代用品を名前で GameData.Images に登録する。海図だけは SeaMapPanel が画素の色で島を探すので、
''' 各島を MapColor の色 ("RRGGBB") で塗る。ゲームデータ (GameData.Index) を読んだあとで呼ぶ。
''' </summary>
Public Class TitleScreen

    ''' <summary>
    ''' Fixed names are registered first and data-driven names last. Because AddImage replaces by
    ''' name, a record whose name equals a fixed name overwrites that bitmap. Returns True whenever
    ''' it completes; an exception from GameData.Index or AddSeaChart propagates instead.
    ''' </summary>
    Public Function readStart() As Boolean
        '背景 (1120×630)
        AddBlank("出航", 1120, 630, Color.FromArgb(255, 20, 36, 56))
        ' IntroScene and GameInitializer both copy a 1120×630 source rectangle from (0,0) of this
        ' image, so the sizes match exactly.
        AddBlank("海背景", 1120, 630, Color.FromArgb(255, 16, 48, 88))
        AddBlank("洞窟全景", 1120, 630, Color.FromArgb(255, 40, 32, 28))
        AddBlank("洞窟戦闘", 1120, 630, Color.FromArgb(255, 48, 28, 28))
        '各画面の背景 (800×600、x=320 に描く)
        For Each name As String In New String() {"錬金", "交易所", "編成", "造船所", "酒場", "ギルド", "洞窟探検", "買い取り屋", "武器屋", "ドック"}
            ' All ten screens share one size and one fill color.
            AddBlank(name, 800, 600, Color.FromArgb(255, 30, 44, 60))
        Next
        '海 (5000×3000 の海を等倍で切り取る) と海図 (1/10)
        AddBlank("海", 5000, 3000, Color.FromArgb(255, 24, 64, 120))
        Call AddSeaChart()
        AddBlank("ミニマップ", 250, 150, Color.FromArgb(255, 24, 64, 120))
        'パネル
        AddBlank("プレイヤー情報", 300, 100, Color.FromArgb(80, 0, 0, 0))
        AddBlank("島情報", 300, 150, Color.FromArgb(80, 0, 0, 0))
        AddBlank("船情報", 300, 130, Color.FromArgb(80, 0, 0, 0))
        AddBlank("海戦情報", 250, 140, Color.FromArgb(80, 0, 0, 0))
        AddBlank("島技術", 240, 40, Color.FromArgb(80, 0, 0, 0))
        AddBlank("洞窟詳細", 240, 66, Color.FromArgb(80, 0, 0, 0))
        AddBlank("mask", 768, 576, Color.Empty)
        '部品
        AddBlank("スクロール", 21, 100, Color.FromArgb(160, 128, 128, 128))
        AddBlank("check", 20, 20, Color.FromArgb(255, 255, 215, 0))
        AddBlank("メニュbase", 200, 200, Color.FromArgb(120, 40, 40, 40))
        AddBlank("メニュover", 200, 200, Color.FromArgb(160, 120, 100, 40))
        For Each name As String In New String() {"人物", "モンスター", "point", "拡大円盤石"}
            AddBlank(name, 32, 32, Color.Empty)
        Next
        AddBlank("時計", 20, 20, Color.Empty)
        AddBlank("階段上", 16, 32, Color.Empty)
        AddBlank("拡大宝箱1", 24, 24, Color.Empty)
        AddBlank("拡大宝箱2", 24, 32, Color.Empty)
        AddBlank("荷物", 24, 24, Color.Empty)
        For Each name As String In New String() {"船員", "船員不満", "船員怪我"}
            AddBlank(name, 30, 25, Color.Empty)
        Next
        AddBlank("肉", 20, 20, Color.Empty)
        AddBlank("砲弾", 20, 20, Color.Empty)
        AddBlank("船耐久", 25, 25, Color.Empty)
        AddBlank("砲弾1", 10, 10, Color.Empty)
        For Each name As String In New String() {"左上", "右上", "左下", "右下"}
            AddBlank("矢印" & name, 25, 25, Color.Empty)
        Next

        'データで決まる名前
        For Each rec As ProfileRecord In GameData.Index.GetShipTypes()
            ' 船: 4 方向とも同じ大きさ
            For Each dir As String In New String() {"東", "西", "南", "北"}
                ' Each ship type gives four names, its Name followed by 東, 西, 南 or 北, all 64×48.
                AddBlank(rec.Name & dir, 64, 48, Color.Empty)
            Next
        Next
        For Each rec As RecordLine In GameData.Index.GetSeaMonsters()
            ' 海の魔物 (5 段に分けて描かれる)
            AddBlank(rec.Name, 100, 100, Color.Empty)
        Next
        For Each rec As WideRecord In GameData.Index.GetCaveMonsters()
            ' Cave monsters are keyed by Title, not Name.
            AddBlank(rec.Title, 64, 64, Color.Empty)
        Next
        For Each rec As HeaderRecord In GameData.Index.GetAnimations()
            ' エフェクトは FrameRows 行 × FrameColumns 列のコマ割り
            AddBlank(rec.ImageKey, Math.Max(1, rec.FrameColumns) * 96, Math.Max(1, rec.FrameRows) * 96, Color.Empty)
        Next

        Return True
    End Function

    ' 白紙の代用品を登録する (Color.Empty は透明のまま)
    Private Sub AddBlank(ByVal name As String, ByVal w As Integer, ByVal h As Integer, ByVal fill As Color)
        ' A new 32bpp ARGB bitmap starts transparent, so only the Clear below paints it.
        Dim bm As New Bitmap(w, h, Imaging.PixelFormat.Format32bppArgb)
        If fill <> Color.Empty Then
            Using g As Graphics = Graphics.FromImage(bm)
                g.Clear(fill)
            End Using
        End If
        GameData.Images.AddImage(name, bm)
    End Sub

    ''' <summary>
    ''' 海図 (500×300): 海は (0,0,0,0) のまま (SeaMapPanel は "000000" を海とみなす)、
    ''' 島は (MapX\10, MapY\10) を中心に半径 8 の円を MapColor の色で塗る。
    ''' </summary>
    Private Sub AddSeaChart()
        ' The chart is 500×300, one tenth of the 5000×3000 sea on each axis. Pixels outside the
        ' island discs stay transparent.
        Dim bm As New Bitmap(500, 300, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bm)
            g.SmoothingMode = Drawing2D.SmoothingMode.None
            For Each island As ExtendedRecord In GameData.Index.GetIslands()
                Dim note As String = island.MapColor
                ' Islands with no MapColor, or one that is not exactly six characters long, are
                ' skipped and leave no mark. Six characters that are not hex digits make
                ' Convert.ToInt32 throw.
                If note Is Nothing OrElse note.Length <> 6 Then Continue For
                ' Each pair of hex digits gives red, green and blue in that order, fully opaque;
                ' for example "FF8000" becomes (255,128,0).
                Dim col As Color = Color.FromArgb(255, Convert.ToInt32(note.Substring(0, 2), 16), Convert.ToInt32(note.Substring(2, 2), 16), Convert.ToInt32(note.Substring(4, 2), 16))
                Using b As New SolidBrush(col)
                    ' Integer division places the disc. An island at MapX 1234, MapY 567 gets
                    ' center (123,56) and a 16×16 bounding box from (115,48). With
                    ' SmoothingMode.None the edge pixels keep the exact color that SeaMapPanel
                    ' matches.
                    g.FillEllipse(b, island.MapX \ 10 - 8, island.MapY \ 10 - 8, 16, 16)
                End Using
            Next
        End Using
        ' Registered last under 海図, replacing any earlier entry with that name.
        GameData.Images.AddImage("海図", bm)
    End Sub

End Class
