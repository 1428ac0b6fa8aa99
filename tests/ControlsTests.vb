Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' The controls the screens draw with, driven as the screens drive them: a button click, a list's
''' check and its ID column, a slider's value change and a ConfirmDialog a caller waits for.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class ControlsTests
    Private host As Form
    Private Disp As PictureBox

    <SetUp>
    Public Sub MakeScreen()
        ' A screen as the screens make it: a form with a 1120x630 PictureBox whose Image is the backdrop.
        host = New Form With {.ClientSize = New Size(1120, 630)}
        Disp = New PictureBox With {.Location = New Point(0, 0), .Size = host.ClientSize, .Image = New Bitmap(1120, 630)}
        host.Controls.Add(Disp)
        host.Show()
        ' A MainForm closed by an earlier fixture leaves GameData.Images as Nothing (frm_closed does so).
        GameData.Images = New ImageStore
        GameData.Table = New TableBuilder
        GameData.InitTables()
    End Sub

    <TearDown>
    Public Sub CloseScreen()
        host.Dispose()
    End Sub

    ''' <summary>Presses and releases the left button at (x, y) inside the control.</summary>
    Private Shared Sub Press(c As Control, x As Integer, y As Integer)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
        Dim t As Type = GetType(Control)
        t.GetMethod("OnMouseDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, New Object() {e})
        t.GetMethod("OnMouseUp", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, New Object() {e})
        Application.DoEvents()
    End Sub

    <DllImport("libX11.so.6")>
    Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XCloseDisplay(ByVal display As IntPtr) As Integer
    End Function
    <DllImport("libXtst.so.6")>
    Private Shared Function XTestFakeMotionEvent(ByVal display As IntPtr, ByVal screen As Integer, ByVal x As Integer, ByVal y As Integer, ByVal delay As ULong) As Integer
    End Function
    <DllImport("libXtst.so.6")>
    Private Shared Function XTestFakeButtonEvent(ByVal display As IntPtr, ByVal button As UInteger, ByVal press As Boolean, ByVal delay As ULong) As Integer
    End Function

    ''' <summary>A real click of the X pointer at (x, y) inside the control: X and Mono route it as a player's.</summary>
    Private Shared Sub RealClick(c As Control, x As Integer, y As Integer)
        Dim p As Point = c.PointToScreen(New Point(x, y))
        Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
        XTestFakeMotionEvent(display, -1, p.X, p.Y, 0)
        XTestFakeButtonEvent(display, 1, True, 0)
        XTestFakeButtonEvent(display, 1, False, 0)
        XCloseDisplay(display)
    End Sub

    <Test>
    Public Sub ButtonClickRaisesClickedOnceWithItsValueAndNotWhenInactive()
        Dim clicks As New List(Of Integer)
        Dim cmd As New ActionButton(New Point(965, 602), New Size(150, 25))
        With cmd
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "決定"
            .Value = 3
            AddHandler .Clicked, Sub(v As Integer) clicks.Add(v)
        End With
        Disp.Controls.Add(cmd)

        Press(cmd, 75, 12)
        Assert.That(clicks, [Is].EqualTo(New Integer() {3}))
        Assert.That(cmd.Caption, [Is].EqualTo("決定"))

        cmd.Active = False
        Press(cmd, 75, 12)
        Assert.That(clicks.Count, [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub ListClickTogglesTheCheckAndGetValueReadsTheIdColumn()
        Dim rows As New ArrayList
        For id As Integer = 41 To 43
            Dim r As New Row(13)          ' メンバー: check + 12 columns + ID in cell 13
            r.SetCell(0, 0)
            r.SetCell(1, "船員" & id)
            r.SetCell(13, id)
            rows.Add(r)
        Next
        Dim changes As New List(Of Integer)
        Dim list As New ItemListBox(New Point(345, 25), Disp.Image, False)
        AddHandler list.SelectionChanged, Sub(i As Integer, c As Integer) changes.Add(i)
        list.SetItems(GameData.Table.GetColumns("メンバー"), rows)
        Disp.Controls.Add(list)

        Press(list, 60, 20 + 20 + 5)      ' header is 20 px, so this is the second row
        Assert.That(changes, [Is].EqualTo(New Integer() {1}))
        Assert.That(list.IsChecked(1), [Is].True)
        Assert.That(list.SelectedRow, [Is].EqualTo(1))
        Assert.That(list.GetValue(1, "ID"), [Is].EqualTo("42"))
        Assert.That(list.GetValue(1, "名前"), [Is].EqualTo("船員42"))

        Press(list, 60, 20 + 5)           ' single select: checking row 0 clears row 1
        Assert.That(list.IsChecked(0) AndAlso Not list.IsChecked(1), [Is].True)
        Press(list, 60, 20 + 5)           ' clicking the checked row unchecks it
        Assert.That(list.IsChecked(0), [Is].False)
        Assert.That(changes.Count, [Is].EqualTo(3))
    End Sub

    <Test>
    Public Sub SliderValueChangeRaisesBothEvents()
        Dim seen As New List(Of String)
        Dim slider As New ValueSlider(New Point(390, 80), New Size(300, 20))
        With slider
            .Maximum = 20
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
            .SetBackground(Disp.Image)
            .SlotIndex = 7
        End With
        AddHandler slider.ValueChanged, Sub(ByRef v As Integer, ByRef cancel As Boolean) seen.Add("value " & v)
        AddHandler slider.NumberChanged, Sub(i As Integer, v As Integer) seen.Add("slot " & i & "=" & v)
        Disp.Controls.Add(slider)

        slider.Value = 25                 ' clamped to Maximum
        Assert.That(seen, [Is].EqualTo(New String() {"value 20", "slot 7=20"}))

        seen.Clear()
        Press(slider, 6, 10)              ' a click at the left end of the track
        Assert.That(slider.Value, [Is].EqualTo(0))
        Assert.That(seen, [Is].EqualTo(New String() {"value 0", "slot 7=0"}))
    End Sub

    Private waiting As Boolean
    Private WithEvents dialog As Overlays.ConfirmDialog

    Private Sub dialog_Closed() Handles dialog.Closed
        waiting = False
    End Sub

    ''' <summary>Asks as GuildMenu.コマンド問合せ does; the player answers with the button captioned answer.</summary>
    Private Function Ask(answer As String, ByRef closedCount As Integer, Optional real As Boolean = False) As Boolean
        Dim sz As New Size(480, 360)
        Dim pos As New Point(320 + (800 - sz.Width) \ 2, (600 - sz.Height) \ 2)
        Dim bg As Bitmap = Overlays.CaptureImage(Disp)
        Calc.FillShade(bg, pos, sz, Color.Black, 50)
        Calc.DrawFrame(bg, pos, sz, Color.Gold, 1)
        Disp.Enabled = False
        waiting = True
        dialog = New Overlays.ConfirmDialog(host, pos, sz, bg, "はい", "いいえ")
        Dim count As Integer = 0
        AddHandler dialog.Closed, Sub() count += 1
        dialog.ShowMessage("実行しますか？", True, False, 10)

        ' The player clicks once the caller is already waiting.
        Dim player As New Timer With {.Interval = 200}
        AddHandler player.Tick,
            Sub()
                player.Stop()
                For Each view As Control In host.Controls
                    For Each c As Control In view.Controls
                        Dim b As ActionButton = TryCast(c, ActionButton)
                        If b IsNot Nothing AndAlso b.Caption = answer Then
                            If real Then
                                RealClick(b, 10, 10)  ' one click only: the first must be taken
                            Else
                                Press(b, 10, 10)
                                Press(b, 10, 10)      ' a second click on the hidden dialog changes nothing
                            End If
                        End If
                    Next
                Next
            End Sub
        player.Start()
        Dim started As DateTime = DateTime.Now
        Do
            Threading.Thread.Sleep(50)
            Application.DoEvents()
        Loop While waiting AndAlso (DateTime.Now - started).TotalSeconds < 10
        player.Dispose()

        Dim result As Boolean = dialog.IsAccepted()
        bg.Dispose()
        Disp.BringToFront()
        dialog.CloseDialog()
        dialog = Nothing
        Disp.Enabled = True
        closedCount = count
        Return result
    End Function

    <Test>
    Public Sub ConfirmDialogReturnsTheChosenAnswerToTheWaitingCaller()
        Dim closedCount As Integer
        Assert.That(Ask("いいえ", closedCount), [Is].False)
        Assert.That(closedCount, [Is].EqualTo(1))
        Assert.That(waiting, [Is].False)
        Assert.That(Ask("はい", closedCount), [Is].True)
        Assert.That(closedCount, [Is].EqualTo(1))
        Assert.That(host.Controls.Count, [Is].EqualTo(1))     ' CloseDialog took the dialog off the form
    End Sub

    <Test>
    Public Sub ConfirmDialogTakesTheFirstRealClickWhileTheClickedControlHoldsTheMouse()
        ' The control whose click opened the dialog still holds the mouse, as Mono leaves it while
        ' that click's handler waits for the answer.
        Dim clicked As New PictureBox With {.Location = New Point(10, 10), .Size = New Size(50, 50)}
        Disp.Controls.Add(clicked)
        clicked.Capture = True
        Dim closedCount As Integer
        Assert.That(Ask("はい", closedCount, True), [Is].True)
        Assert.That(closedCount, [Is].EqualTo(1))
    End Sub
End Class
