Imports System.IO

''' <summary>
''' セーブとロードの画面。show("title") はタイトルの「つづきから」、show("save")/show("load") は港の
''' 「セーブ」「ロード」。save() は画面を出さない自動セーブ (枠 0)。
''' セーブデータは exe と同じ場所に、ファイル接頭語 (GameData.FilePrefix) + "save" + 枠番号 + ".dat" で置く。
''' 1 行目が一覧の見出し (GameState.BuildStatusLine)、続いて GameState, PartyRoster, EquipmentManager,
''' CaveState, Squad の順に 1 行ずつ。
''' </summary>
Public Class SaveLoadPanel
    ''' <summary>港で開いた画面を閉じた (港に戻る)</summary>
    Public Event eventClose()
    ''' <summary>ロードが終わり、ゲームを始められる</summary>
    Public Event eventEndSave()
    ''' <summary>タイトルで開いた画面を閉じた (タイトルに戻る)</summary>
    Public Event eventEndLoad()
    ''' <summary>ロードを始めた (閉じられないようにする)</summary>
    Public Event eventStartLoad()
    ''' <summary>ロードの処理が終わった (閉じられるようにする)</summary>
    Public Event eventEndNoLoad()

    ' 枠の数。枠 0 は自動セーブ
    Private Const SLOT_COUNT As Integer = 10

    ''' <summary>
    ''' The one PictureBox that holds every control. Its Image is a copy of Back, and show and
    ''' ShowMessage draw on that copy.
    ''' </summary>
    Private Disp As PictureBox
    ''' <summary>
    ''' The shaded sea background, kept unchanged so the title and message areas can be repainted
    ''' from it.
    ''' </summary>
    Private Back As Bitmap
    Private WithEvents cList As ItemListBox
    Private WithEvents cOK As ActionButton
    Private WithEvents cBack As ActionButton

    ' "title", "save", "load"
    Private mode As String = ""
    ' 選んだ枠 (-1 は未選択)
    Private selectedSlot As Integer = -1

    Sub New(ByVal f As Form)
        Back = New Bitmap(1120, 630)
        Using g As Graphics = Graphics.FromImage(Back)
            g.DrawImage(GameData.Images.GetImage("海背景"), 0, 0, New Rectangle(0, 0, 1120, 630), GraphicsUnit.Pixel)
            Call Calc.FillShade(g, New Point(0, 0), Back.Size, Color.Black, 50)
        End Using

        Disp = New PictureBox
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(1120, 630)
            ' A copy is used so that drawing the title onto Disp.Image never alters Back.
            .Image = New Bitmap(Back)
            .Visible = False
            .Enabled = False
        End With
        f.Controls.Add(Disp)

        cList = New ItemListBox(New Point(25, 60), Disp.Image, False)
        With cList
            .VisibleRows = SLOT_COUNT + 1
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
        End With
        Disp.Controls.Add(cList)

        cOK = New ActionButton(New Point(965, 562), New Size(150, 25))
        With cOK
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "ロード"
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

    ''' <summary>
    ''' 画面を出す。"title" と "load" は読み込み、"save" は書き込み。
    ''' </summary>
    Public Sub show(ByVal showMode As String)
        ' mode is set first because the captions below and the button handlers read it. Any value
        ' other than "save" loads when OK is pressed, and any value other than "title" returns to
        ' port.
        mode = showMode
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            ' Drawing all of Back first erases the previous title, such as "セーブ" left by an
            ' earlier show("save").
            g.DrawImage(Back, 0, 0)
            Using fnt As New Font("MS UI Gothic", 20, FontStyle.Bold)
                Calc.DrawText(g, If(mode = "save", "セーブ", "ロード"), fnt, New RectangleF(25, 15, 400, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End Using
        End Using
        ' The buttons take the background again after the title is drawn over it.
        cOK.SetBackground(Disp.Image)
        cOK.Caption = If(mode = "save", "セーブ", "ロード")
        cBack.SetBackground(Disp.Image)
        cBack.Caption = If(mode = "title", "タイトルに戻る", "港に戻る")
        ' ShowList also clears the selection and turns OK off, so each show starts with nothing
        ' chosen.
        Call ShowList()
        Call ShowMessage("")
        Disp.Visible = True
        Disp.Enabled = True
        Disp.BringToFront()
    End Sub

    ''' <summary>自動セーブ (枠 0)。画面は出さない。</summary>
    Public Sub save()
        ' Always writes slot 0, the one slot the save screen refuses, and does not refresh the
        ' list.
        Call WriteSlot(0)
    End Sub

    ' セーブデータのファイル名
    Private Function SlotPath(ByVal slot As Integer) As String
        ' With prefix P, slot 3 maps to "Psave3.dat" in the executable's folder, and slot 0 to
        ' "Psave0.dat".
        Return Path.Combine(Application.StartupPath, GameData.FilePrefix & "save" & slot & ".dat")
    End Function

    Private Sub WriteSlot(ByVal slot As Integer)
        Dim p As String = SlotPath(slot)
        ' 見出しはプレイ時間を進めるので、本体 (GameState.Serialize) より先に作る
        GameData.Resources.WriteText(p, GameData.Text.BuildStatusLine())
        ' The five appends must keep this order, because LoadSlot reads lines(1) to lines(5) by
        ' position.
        GameData.Resources.AppendText(p, GameData.Text.Serialize())
        GameData.Resources.AppendText(p, GameData.Progress.ToSaveString())
        GameData.Resources.AppendText(p, GameData.Player.SerializeState())
        GameData.Resources.AppendText(p, GameData.Master.SerializeState())
        GameData.Resources.AppendText(p, GameData.CurrentVoyage.Serialize())
    End Sub

    Private Function ReadSlot(ByVal slot As Integer) As String()
        ' Reads the whole file on every call; ShowList and LoadSlot each read it afresh.
        Return File.ReadAllLines(SlotPath(slot), System.Text.Encoding.GetEncoding("shift_jis"))
    End Function

    ' 一覧 (表 "ゲームデータ"): チェック, 枠番号, 見出しの 9 項目
    Private Sub ShowList()
        Dim rows As New ArrayList
        For slot As Integer = 0 To SLOT_COUNT - 1
            ' Row(10) gives cells 0 to 10: the check, the slot label, and the nine heading fields
            ' in cells 2 to 10.
            Dim r As New Row(10)
            r.SetCell(0, 0)
            r.SetCell(1, If(slot = 0, "自", CStr(slot)))
            If GameData.Resources.FileExists(SlotPath(slot)) Then
                Try
                    ' The heading is split on backslashes and needs nine fields. A short heading,
                    ' a failing CInt, or an exception from either lookup goes to the catch.
                    Dim head() As String = ReadSlot(slot)(0).Split("\"c)
                    r.SetCell(2, head(0))
                    r.SetCell(3, GameInitializer.PolicyName(CInt(head(1))))
                    r.SetCell(4, head(2) & "日")
                    r.SetCell(5, head(3))
                    r.SetCell(6, GameData.Index.GetIsland(CInt(head(4))).Name)
                    r.SetCell(7, head(5))
                    r.SetCell(8, head(6))
                    r.SetCell(9, head(7))
                    r.SetCell(10, head(8))
                Catch ex As Exception
                    ' Only cell 2 is replaced, so cells filled before the exception keep their
                    ' values.
                    r.SetCell(2, "読み込めないデータ")
                End Try
            Else
                r.SetCell(2, "-")
            End If
            rows.Add(r)
        Next
        cList.SetItems(GameData.Table.GetColumns("ゲームデータ"), rows)
        ' The rows were rebuilt, so any earlier selection no longer applies.
        selectedSlot = -1
        cOK.Active = False
    End Sub

    ' 選んだ枠と画面の種類でボタンを使えるようにする
    Private Sub cList_SelectionChanged(ByVal index As Integer, ByVal column As Integer) Handles cList.SelectionChanged
        ' The list index is used as the slot number, which holds because ShowList adds the rows in
        ' slot order, 0 to 9.
        If cList.IsChecked(index) Then
            selectedSlot = index
        Else
            selectedSlot = -1
        End If
        If selectedSlot < 0 Then
            cOK.Active = False
        ElseIf mode = "save" Then
            ' 枠 0 は自動セーブ専用
            cOK.Active = (selectedSlot > 0)
        Else
            ' Only the file's existence is checked, so an unreadable file still turns OK on, and
            ' LoadSlot then reports the failure.
            cOK.Active = GameData.Resources.FileExists(SlotPath(selectedSlot))
        End If
        Call ShowMessage("")
    End Sub

    Private Sub cOK_Clicked(ByVal value As Integer) Handles cOK.Clicked
        If selectedSlot < 0 Then Exit Sub
        If mode = "save" Then
            Call WriteSlot(selectedSlot)
            ' Rebuilding the list shows the new heading but clears the selection, so OK stays off
            ' until a slot is checked again.
            Call ShowList()
            Call ShowMessage("セーブしました")
        Else
            Call LoadSlot(selectedSlot)
        End If
        cOK.ResetState()
    End Sub

    Private Sub LoadSlot(ByVal slot As Integer)
        Dim loaded As Boolean = False
        ' eventStartLoad is raised before reading and eventEndNoLoad after it, whether or not
        ' loading worked, so the two always come as a pair.
        RaiseEvent eventStartLoad()
        Try
            Dim lines() As String = ReadSlot(slot)
            ' GameState を先に: PartyRoster はプレイヤー名をカウンターのキーに使う
            GameData.Text.LoadState(lines(1))
            GameData.Progress.ParseRoster(lines(2))
            GameData.Player.LoadState(lines(3))
            GameData.Master.DeserializeState(lines(4))
            GameData.CurrentVoyage.Load(lines(5))
            ' Reached only when all five loaders return. If one throws, the loaders before it have
            ' already changed game state, and nothing undoes that.
            loaded = True
        Catch ex As Exception
            loaded = False
        End Try
        RaiseEvent eventEndNoLoad()
        If loaded Then
            Disp.Visible = False
            Disp.Enabled = False
            ' Raised only on success, after the panel is hidden.
            RaiseEvent eventEndSave()
        Else
            Call ShowMessage("データを読み込めませんでした")
        End If
    End Sub

    Private Sub cBack_Clicked(ByVal value As Integer) Handles cBack.Clicked
        ' The panel hides in every mode; only the event raised depends on mode.
        Disp.Visible = False
        Disp.Enabled = False
        cBack.ResetState()
        If mode = "title" Then
            RaiseEvent eventEndLoad()
        Else
            RaiseEvent eventClose()
        End If
    End Sub

    Private Sub ShowMessage(ByVal msg As String)
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            ' Only the 900×30 strip at (25, 562) is restored from Back, so each message replaces
            ' the last, and ShowMessage("") clears it.
            g.DrawImage(Back, 25, 562, New Rectangle(25, 562, 900, 30), GraphicsUnit.Pixel)
            Using fnt As New Font("MS UI Gothic", 14)
                Calc.DrawText(g, msg, fnt, New RectangleF(25, 562, 900, 30), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End Using
        End Using
        ' Refresh makes the drawing on Disp.Image visible at once.
        Disp.Refresh()
    End Sub

End Class
