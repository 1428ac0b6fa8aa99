''' <summary>
''' Builds the town command menu over the owner form as one picture box with a grid of fifteen icon
''' cells and a caption label, then turns cell clicks into ShopSelected or CommandInvoked events.
''' The constructor lays the menu out but leaves the picture box disabled, so no click is handled
''' until Open either enables it or shows TrialEndForm and raises Closed. Each handled click
''' disables the picture box again, so the menu takes one command per call to Open.
''' </summary>
Public Class TownMenu
    Public Delegate Sub ShopSelectedHandler(ShopName As String)
    Public Delegate Sub CommandHandler(cmdName As String)
    Public Delegate Sub MenuClosedHandler()

    Public Event ShopSelected As ShopSelectedHandler
    Public Event CommandInvoked As CommandHandler
    Public Event Closed As MenuClosedHandler

    Private WithEvents Disp As PictureBox
    Private menuCells() As CellControl = New CellControl(14) {}
    Private ToolTipLabel As Label
    Private Sub TownMenu_CmdClick(ByVal CmdName As String)
        If Me.Disp.Visible = False Then Exit Sub
        If Me.Disp.Enabled = False Then Exit Sub
        ' Disabling before dispatch makes the two guards above drop any further clicks until Open
        ' re-enables the box; a name that matches no case also leaves it disabled.
        Me.Disp.Enabled = False

        Select Case CmdName
            Case "錬金", "武器屋", "造船所", "ドック", "交易所", "買い取り屋", "編成", "酒場", "ギルド", "洞窟探検", "システム", "情報", "出航"
                RaiseEvent ShopSelected(CmdName)
            Case "セーブ"
                RaiseEvent CommandInvoked("save")
            Case "ロード"
                RaiseEvent CommandInvoked("load")
        End Select
    End Sub


    Private Sub cmd_MouseEnter(ByVal CmdName As String)
        ' The cell passes its command name, so the label shows that name while the pointer is over
        ' the cell.
        Me.ToolTipLabel.Text = CmdName
    End Sub
    Private Sub cmd_MouseLeave()
        Me.ToolTipLabel.Text = ""
    End Sub

    ''' <summary>
    ''' 町メニューを開かせる
    ''' </summary>
    Public Sub Open()
        Call GameData.DrawVoyageReport(Me.Disp)
        ' The menu is enabled only when Save's value equals Index's stored count and Turn is no
        ' greater than either; any other case goes to the dialog branch.
        If GameData.Save.GetValue() = GameData.Index.GetStoredCount() AndAlso GameData.Text.Turn <= GameData.Save.GetValue() AndAlso GameData.Text.Turn <= GameData.Index.GetStoredCount() Then
            With Me.Disp
                .BringToFront()
                .Enabled = True
            End With
        Else
            Me.Disp.BringToFront()

            Dim フォーム As New TrialEndForm
            フォーム.ShowDialog()
            ' ShowDialog blocks until the dialog closes, so Closed is raised only after it has
            ' been dismissed and disposed.
            Call フォーム.Dispose()

            RaiseEvent Closed()
        End If
    End Sub

    ''' <summary>
    ''' 町メニューを作る
    ''' </summary>
    Public Sub New(ByRef owner As Form)
        MyBase.New()

        Me.Disp = New PictureBox
        Dim canvas As New Bitmap(owner.Width, owner.Height)
        Using g As Graphics = Graphics.FromImage(canvas)
            ' The rectangle is a source rectangle the size of the canvas, so the image is cropped
            ' at the top-left rather than scaled to fit.
            g.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, canvas.Width, canvas.Height), GraphicsUnit.Pixel)
        End Using

        With Me.Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = canvas
            .Enabled = False
            .Visible = True
        End With
        owner.Controls.Add(Me.Disp)

        ' iconColumns, iconRows and commandNames are read by the same index and must each hold 15 entries to match
        ' menuCells(14).
        Dim iconColumns As Integer() = {0, 1, 1, 1, 0, 0, 2, 0, 2, 1, 2, 3, 2, 3, 3}
        Dim iconRows As Integer() = {3, 3, 2, 1, 0, 2, 2, 1, 1, 0, 0, 2, 3, 0, 1}
        Dim button As CellControl
        Dim commandNames As String() = {"出航", "造船所", "ドック", "交易所", "武器屋", "買い取り屋", "錬金", "編成", "酒場", "ギルド", "洞窟探検", "情報", "システム", "セーブ", "ロード"}

        For i% = 0 To 14
            ' Cells fill a four-column grid with a 55-pixel pitch, for example i = 5 gives column
            ' 1, row 1 at (630, 239); fifteen cells leave three in the fourth row.
            Me.menuCells(i) = New CellControl(New Point(575 + (i Mod 4) * 55, 184 + (i \ 4) * 55), New Size(50, 50), CellControl.CheckBoxStyle.Button, 0)
            button = Me.menuCells(i)
            With button
                .画像設置(Me.Disp.Image, GameData.Images.GetImage("メニュbase"), GameData.Images.GetImage("メニュover"), 50, 50, iconColumns(i), iconRows(i), commandNames(i))
                .Visible = True
                .Enabled = True
            End With
            Me.menuCells(i).Tag = commandNames(i)
            AddHandler button.クリックされた, AddressOf TownMenu_CmdClick
            AddHandler button.マウスが来た, AddressOf cmd_MouseEnter
            AddHandler button.マウスが去った, AddressOf cmd_MouseLeave
            Me.Disp.Controls.Add(Me.menuCells(i))
        Next

        Me.ToolTipLabel = New Label
        With Me.ToolTipLabel
            ' The label sits below the grid, whose last row ends at y = 399.
            .Location = New Point(575, 422)
            .Size = New Size(120, 25)
            .Font = New Font("MS UI Gothic", 14)
            .ForeColor = Color.White
            .TextAlign = ContentAlignment.MiddleLeft
            .BackColor = Color.Transparent
        End With
        Me.Disp.Controls.Add(Me.ToolTipLabel)
    End Sub


End Class
