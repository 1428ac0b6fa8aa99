''' <summary>
''' Builds a settings screen on its own full-window PictureBox, with sliders for music and
''' sound-effect volume, two autosave check cells, a test-sound button and a back button. Settings
''' live in GameData.Sound under the keys bgm, se, autosave1 and autosave2. LoadSettings copies them
''' into the controls, and each control's handler writes its key straight back, so there is no
''' separate save step. Volume changes also go to GameData.Books at once. LoadSettings serves as the
''' show call because it brings the canvas forward and enables it, while the back button disables it
''' and raises BackPressed for the owner.
''' </summary>
Public Class OptionsScreen

    ''' <summary>
    ''' Disabled in New and enabled only by LoadSettings.
    ''' </summary>
    Private WithEvents Disp As PictureBox

    Private WithEvents cPort As ActionButton  '戻る
    Private WithEvents cBGM As ValueSlider
    Private WithEvents cSE As ValueSlider

    Private WithEvents cPlay As ActionButton

    Private WithEvents cAutoSave1 As CellControl
    Private WithEvents cAutoSave2 As CellControl

    ''' <summary>
    ''' Live value readouts beside each slider, placed over the same 50x20 boxes that Draw writes
    ''' into.
    ''' </summary>
    Private lblBGM As Label
    Private lblSE As Label

    Public Event BackPressed As BackHandler

    ''' <summary>
    ''' Inside With GameData.Sound the ! operator is keyed default-property access, so !bgm reads
    ''' GameData.Sound("bgm"), the same key the BGM handler writes.
    ''' </summary>
    Public Sub LoadSettings()

        With GameData.Sound

            cBGM.Value = CInt(!bgm)
            cSE.Value = CInt(!se)

            ' Stored flags pass through CBool, and each cell is set explicitly in both branches,
            ' so a previous Checked state never survives a reload.
            If CBool(!autosave1) Then
                cAutoSave1.Checked = True
            Else
                cAutoSave1.Checked = False
            End If

            If CBool(!autosave2) Then
                cAutoSave2.Checked = True
            Else
                cAutoSave2.Checked = False
            End If

        End With

        ' Required before the screen accepts input, because New leaves Disp disabled.
        With Disp
            .BringToFront()
            .Enabled = True
        End With

    End Sub

    ''' <summary>
    ''' Writes both slider values into the canvas bitmap, right-aligned in the 50x20 boxes at
    ''' (300,80) and (300,150), the same rectangles the readout labels cover.
    ''' </summary>
    Private Sub Draw()


        Dim fnt As New Font("MS UI Gothic", 14.0!)
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            Call Calc.drawText(g, cBGM.Value, fnt, New RectangleF(300, 80, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Call Calc.drawText(g, cSE.Value, fnt, New RectangleF(300, 150, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
        End Using

        fnt.Dispose()

        Disp.Refresh()

    End Sub


    ''' <summary>
    ''' Layout in canvas pixels: BGM row at y 80, SE row at y 150, autosave cells at y 220 and 250,
    ''' each group with a caption drawn 30 pixels above it at y 50, 120 and 190.
    ''' </summary>
    Public Sub New(ByRef owner As Form)

        Disp = New PictureBox

        Dim canvas As New Bitmap(owner.Width, owner.Height)


        Using g As Graphics = Graphics.FromImage(canvas)

            g.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, canvas.Width, canvas.Height), GraphicsUnit.Pixel)
        End Using


        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = canvas
            ' Left disabled until LoadSettings runs.
            .Enabled = False
            .Visible = True
        End With

        owner.Controls.Add((Disp))


        '港に戻る
        cPort = New ActionButton(New Point(965, 602), New Size(150, 25))

        With cPort
            .FontSize = 14

            With Disp

                Dim img As Image = .Image
                cPort.SetBackground(img)
                .Image = img

            End With

            .Caption = "港に戻る"

        End With

        Disp.Controls.Add(cPort)

        ' Each slider runs 250 pixels from x 50 and ends at x 300, where its readout label begins.
        cBGM = New ValueSlider(New Point(50, 80), New Size(250, 20))

        With cBGM

            .PercentMode = True

            With Disp

                Dim bmp As Bitmap = GameData.Images.GetImage("スクロール")
                cBGM.SetScrollImage(bmp)
                Dim img As Image = .Image
                cBGM.SetBackground(img)
                .Image = img
            End With

        End With

        Disp.Controls.Add(cBGM)


        cSE = New ValueSlider(New Point(50, 150), New Size(250, 20))

        With cSE
            .PercentMode = True

            With Disp

                Dim bmp As Bitmap = GameData.Images.GetImage("スクロール")
                cSE.SetScrollImage(bmp)
                Dim img As Image = .Image
                cSE.SetBackground(img)
                .Image = img
            End With

        End With

        Disp.Controls.Add(cSE)

        ' Sits at x 350, just right of the SE readout that spans x 300 to 350, on the SE row at y
        ' 150.
        cPlay = New ActionButton(New Point(350, 150), New Size(25, 25))
        With cPlay
            .FontSize = 14
            .Caption = "♪"

            With Disp

                Dim img As Image = .Image
                cPlay.SetBackground(img)
                .Image = img
            End With

        End With

        Disp.Controls.Add(cPlay)


        cAutoSave1 = New CellControl(New Point(50, 220), New Size(200, 25), CellControl.CheckBoxStyle.Check, 0)
        With cAutoSave1
            .FontSize = 14

            With Disp
                Dim img As Image = .Image
                cAutoSave1.SetCheck(img, GameData.Images.GetImage("check"), "島に到着したとき(討伐含む)", False, True)

                .Image = img


            End With

        End With
        Disp.Controls.Add(cAutoSave1)

        cAutoSave2 = New CellControl(New Point(50, 250), New Size(200, 25), CellControl.CheckBoxStyle.Check, 0)
        With cAutoSave2
            .FontSize = 14

            With Disp
                Dim img As Image = .Image
                cAutoSave2.SetCheck(img, GameData.Images.GetImage("check"), "洞窟から脱出したとき", False, True)

                .Image = img
            End With

        End With

        Disp.Controls.Add(cAutoSave2)

        'BGMSE

        lblBGM = New Label
        With lblBGM
            .Location = New Point(300, 80)
            .Size = New Size(50, 20)
            .Font = New Font("MS UI Gothic", 14)
            .TextAlign = ContentAlignment.TopCenter
            .BackColor = Color.Transparent
            .ForeColor = Color.White
            ' Shows 0 until the slider raises ValueChanged.
            .Text = "0"
            .Visible = True
        End With
        Disp.Controls.Add(lblBGM)

        lblSE = New Label
        With lblSE
            .Location = New Point(300, 150)
            .Size = New Size(50, 20)
            .Font = New Font("MS UI Gothic", 14)
            .TextAlign = ContentAlignment.TopCenter
            .BackColor = Color.Transparent
            .ForeColor = Color.White
            .Text = "0"
            .Visible = True
        End With
        Disp.Controls.Add(lblSE)


        ' The captions are drawn into the bitmap once, after the controls are added, and nothing
        ' here redraws them.
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            Dim fnt As New Font("MS UI Gothic", 14.0!)
            Call Calc.drawText(g, "BGM", fnt, New RectangleF(50, 50, 100, 25), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Call Calc.drawText(g, "SE", fnt, New RectangleF(50, 120, 100, 25), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Call Calc.drawText(g, "オートセーブ", fnt, New RectangleF(50, 190, 200, 25), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            fnt.Dispose()
        End Using

        Disp.Refresh()

    End Sub

    Private Sub コマンド_Clicked() Handles cPort.Clicked
        ' Only disables input and notifies the owner; each handler has already written its
        ' setting.
        Disp.Enabled = False

        RaiseEvent BackPressed()

    End Sub


    '音量調節

    Private Sub スクロール_Changing_BGM(ByRef volume As Integer, ByRef cancel As Boolean) Handles cBGM.ValueChanged
        ' Updates the readout, stores the value under bgm for LoadSettings and applies it to
        ' GameData.Books immediately; cancel is never set, so every change is accepted.
        lblBGM.Text = volume

        GameData.Sound("bgm") = volume
        GameData.Books.BgmVolume = volume


    End Sub
    Private Sub スクロール_Changing_SE(ByRef volume As Integer, ByRef cancel As Boolean) Handles cSE.ValueChanged
        ' Same three steps for sound effects, under the key se.
        lblSE.Text = volume

        GameData.Sound("se") = volume
        GameData.Books.SeVolume = volume


    End Sub


    Private Sub ラジオボタン_Clicked_AutoSave1(ByVal sender As Object, ByVal e As EventArgs) Handles cAutoSave1.Clicked
        ' Stores the cell's current Checked value under autosave1, the key LoadSettings reads back
        ' through CBool.
        GameData.Sound("autosave1") = cAutoSave1.Checked

    End Sub
    Private Sub ラジオボタン_Clicked_AutoSave2(ByVal sender As Object, ByVal e As EventArgs) Handles cAutoSave2.Clicked
        ' Same as above for the second cell, under autosave2.
        GameData.Sound("autosave2") = cAutoSave2.Checked

    End Sub


    Private Sub 閲覧() Handles cPlay.Clicked
        ' Plays the fixed sound key お金 through GameData.Books, the object that also receives both
        ' volume settings.
        GameData.Books.Play("お金")

    End Sub

    ''' <summary>
    ''' Parameterless, so the owner learns only that the user asked to go back.
    ''' </summary>
    Public Delegate Sub BackHandler()

End Class
