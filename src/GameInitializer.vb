''' <summary>
''' 新しいゲームを始める画面 (名前と方針の入力、世界の生成)。タイトルの「はじめから」で start が呼ばれる。
''' 決定で eventMakeDataStart/End の間に世界を作り、プロローグを見るなら eventOpening、見ないなら
''' eventNewGame を起こす。戻るは eventBack。
''' </summary>
Public Class GameInitializer
    ''' <summary>
    ''' A single OK click raises these in order: eventMakeDataStart, eventMakeDataEnd, then exactly
    ''' one of eventOpening or eventNewGame. eventBack is raised only by the back button.
    ''' </summary>
    Public Event eventMakeDataStart()
    Public Event eventMakeDataEnd()
    Public Event eventOpening()
    Public Event eventNewGame()
    Public Event eventBack()

    ' 名前に使えない文字 (セーブデータの区切り文字)
    Private Const NG_CHARS As String = ".:;,/\"

    Private Disp As PictureBox
    ''' <summary>
    ''' Clean copy of the composed screen: the darkened sea, the title and the three labels.
    ''' ShowMessage copies its strip back from here to erase the previous message, and nothing draws
    ''' on Back after the constructor.
    ''' </summary>
    Private Back As Bitmap
    Private txtName As TextBox
    Private txtShip As TextBox
    Private WithEvents cOK As ActionButton
    Private WithEvents cBack As ActionButton
    Private cPolicy(4) As CellControl
    Private chkOpening As CellControl
    ' プレイ方針 (GameState.PlayType 0～4、0 がいちばん易しい)
    Private playPolicy As Integer = 2

    Sub New(ByVal f As Form)
        Back = New Bitmap(1120, 630)
        Using g As Graphics = Graphics.FromImage(Back)
            g.DrawImage(GameData.Images.GetImage("海背景"), 0, 0, New Rectangle(0, 0, 1120, 630), GraphicsUnit.Pixel)
            Call Calc.FillShade(g, New Point(0, 0), Back.Size, Color.Black, 50)
            Using fnt As New Font("MS UI Gothic", 20, FontStyle.Bold)
                Calc.DrawText(g, "新しいゲーム", fnt, New RectangleF(0, 40, 1120, 40), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            End Using
            Using fnt As New Font("MS UI Gothic", 14)
                Calc.DrawText(g, "名前", fnt, New RectangleF(260, 150, 130, 24), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                Calc.DrawText(g, "船の名前", fnt, New RectangleF(260, 200, 130, 24), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                Calc.DrawText(g, "プレイ方針", fnt, New RectangleF(260, 250, 130, 24), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            End Using
        End Using

        Disp = New PictureBox
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(1120, 630)
            ' Disp shows a separate copy of Back, so text that ShowMessage later draws onto
            ' Disp.Image leaves Back untouched.
            .Image = New Bitmap(Back)
            .Visible = False
            .Enabled = False
        End With
        f.Controls.Add(Disp)

        txtName = New TextBox
        With txtName
            .Location = New Point(400, 150)
            .Size = New Size(200, 24)
            ' Each name is limited to eight characters. CheckName then rejects names that are
            ' blank or that contain a separator character.
            .MaxLength = 8
        End With
        Disp.Controls.Add(txtName)
        txtShip = New TextBox
        With txtShip
            .Location = New Point(400, 200)
            .Size = New Size(200, 24)
            .MaxLength = 8
        End With
        Disp.Controls.Add(txtShip)

        For i As Integer = 0 To cPolicy.Length - 1
            ' Five radio cells are stacked 30 pixels apart from y=250 (250, 280, 310, 340, 370),
            ' and index i matches PolicyName(i) and GameState's PlayType i.
            cPolicy(i) = New CellControl(New Point(400, 250 + i * 30), New Size(200, 20), CellControl.CheckBoxStyle.Radio, i)
            With cPolicy(i)
                .FontSize = 14
                .SetCheck(Disp.Image, GameData.Images.GetImage("check"), PolicyName(i), False, True)
            End With
            ' All five cells share one handler. Policy_Clicked reads the policy index back from
            ' the sender's Tag, and SelectPolicy leaves exactly one cell checked.
            AddHandler cPolicy(i).Clicked, AddressOf Policy_Clicked
            Disp.Controls.Add(cPolicy(i))
        Next

        ' Placed at y=420, just below the last policy cell at y=370.
        chkOpening = New CellControl(New Point(400, 420), New Size(200, 20), CellControl.CheckBoxStyle.Check, 0)
        With chkOpening
            .FontSize = 14
            .SetCheck(Disp.Image, GameData.Images.GetImage("check"), "プロローグを見る", True, True)
        End With
        Disp.Controls.Add(chkOpening)

        ' Both buttons start at x=965. ShowMessage's red strip runs from x=400 to 960, ending just
        ' left of them.
        cOK = New ActionButton(New Point(965, 562), New Size(150, 25))
        With cOK
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "決定"
        End With
        Disp.Controls.Add(cOK)
        cBack = New ActionButton(New Point(965, 602), New Size(150, 25))
        With cBack
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "戻る"
        End With
        Disp.Controls.Add(cBack)
    End Sub

    ''' <summary>プレイ方針の名前 (セーブ一覧の「プレイ方針」)</summary>
    Public Shared Function PolicyName(ByVal policy As Integer) As String
        ' Indexes a fresh five-element array directly, so 0 to 4 gives a label and any other value
        ' throws IndexOutOfRangeException.
        Return New String() {"とてもやさしい", "やさしい", "ふつう", "むずかしい", "とてもむずかしい"}(policy)
    End Function

    ''' <summary>新しいゲームの画面を出す</summary>
    Public Sub start()
        ' Every field is reset on each visit: an empty player name, the default ship name, policy
        ' 2 and the prologue box checked. An earlier cancelled attempt therefore leaves nothing
        ' behind.
        txtName.Text = ""
        txtShip.Text = "ロンデール号"
        Call SelectPolicy(2)
        chkOpening.Checked = True
        ' An empty message only restores the strip, which clears a red error left from a previous
        ' visit.
        Call ShowMessage("")
        Disp.Visible = True
        Disp.Enabled = True
        Disp.BringToFront()
        txtName.Focus()
    End Sub

    Private Sub Policy_Clicked(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' The Tag is converted with CInt, so it must hold a whole number from 0 to 4.
        Call SelectPolicy(CInt(CType(sender, PictureBox).Tag))
    End Sub

    Private Sub SelectPolicy(ByVal policy As Integer)
        ' The value is stored for cOK_Clicked. Only the cell whose index equals it is checked, so
        ' a value outside 0 to 4 unchecks all five cells but is still stored.
        playPolicy = policy
        For i As Integer = 0 To cPolicy.Length - 1
            cPolicy(i).Checked = (i = policy)
        Next
    End Sub

    ' 入力の誤りを決定ボタンの左に赤で出す
    Private Sub ShowMessage(ByVal msg As String)
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            ' The 560×30 strip at (400,470) is restored from Back before drawing, so a shorter
            ' message never shows leftovers of a longer one.
            g.DrawImage(Back, 400, 470, New Rectangle(400, 470, 560, 30), GraphicsUnit.Pixel)
            Using fnt As New Font("MS UI Gothic", 14)
                Calc.DrawText(g, msg, fnt, New RectangleF(400, 470, 560, 30), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
            End Using
        End Using
        ' The text was drawn straight into the image, so Refresh is needed for it to appear right
        ' away.
        Disp.Refresh()
    End Sub

    ' 名前が空、または区切り文字を含むときは理由を返す
    Private Function CheckName(ByVal s As String, ByVal label As String) As String
        ' A blank or whitespace-only name fails first. Trim is used only for this test, and label
        ' names the field in the returned text, e.g. "名前を入力してください".
        If s.Trim = "" Then Return label & "を入力してください"
        ' Returns at the first forbidden character found. The message lists the whole NG_CHARS set
        ' rather than the offending character.
        For Each c As Char In NG_CHARS
            If s.Contains(c) Then Return label & "に " & NG_CHARS & " は使えません"
        Next
        Return ""
    End Function

    ' 決定: 世界を作って冒険を始める
    Private Sub cOK_Clicked(ByVal value As Integer) Handles cOK.Clicked
        ' The ship name is checked only after the player name passes, so at most one message is
        ' shown, and player-name errors come first.
        Dim msg As String = CheckName(txtName.Text, "名前")
        If msg = "" Then msg = CheckName(txtShip.Text, "船の名前")
        If msg <> "" Then
            Call ShowMessage(msg)
            ' The button is reset on every way out: here after rejected input, after a successful
            ' build, and in cBack_Clicked.
            cOK.ResetState()
            Exit Sub
        End If

        RaiseEvent eventMakeDataStart()
        ' Disabled before any world data is built. Only start enables Disp again, on the next
        ' visit.
        Disp.Enabled = False
        ' GameState を先に: PartyRoster はプレイヤー名をカウンターのキーに使う
        GameData.Text.StartNewGame(txtName.Text.Trim, playPolicy, 0, 0)
        GameData.Progress.BuildRoster(0, 0)
        GameData.Player.Reset()
        ' 島と洞窟の生成。船 (Squad) もここで船の名前で作られる
        GameData.Master.GenerateWorld(0, 0, txtShip.Text.Trim)
        RaiseEvent eventMakeDataEnd()

        Disp.Visible = False
        cOK.ResetState()
        ' The checkbox state is read only after the world has been generated.
        If chkOpening.Checked Then
            RaiseEvent eventOpening()
        Else
            RaiseEvent eventNewGame()
        End If
    End Sub

    ' 戻る: タイトルへ
    Private Sub cBack_Clicked(ByVal value As Integer) Handles cBack.Clicked
        ' The fields are left as they are, because start resets all of them on the next visit.
        Disp.Visible = False
        Disp.Enabled = False
        cBack.ResetState()
        RaiseEvent eventBack()
    End Sub

End Class
