''' <summary>
''' Runs the tavern screen, where the player recruits party members, parts with them or hires ship
''' crew, all drawn on one owner-sized picture box whose bitmap is the background for every child
''' control. ResetMenu returns to the four-button menu and enables each action from current game
''' data. MenuButtonClicked switches into one action's mode and records it in currentAction.
''' CommandClicked then applies that action using selectedId, taken from the list selection, or the
''' slider value. Hovering list rows paints member details straight into the shared bitmap. Input
''' stays disabled until Show is called, and finding a member opens a confirm dialog that
''' CommandClicked waits on by pumping messages until MessageClosed clears waitingForDialog.
''' </summary>
Public Class TavernScreen

    Public Delegate Sub ActionStartedHandler()
    Public Delegate Sub ActionConfirmedHandler()
    Public Delegate Sub ActionFinishedHandler()

    ''' <summary>
    ''' Raised from PortClicked after Disp has been disabled.
    ''' </summary>
    Public Event Closed As ActionStartedHandler
    ''' <summary>
    ''' Raised in the FindMember branch just before the confirm dialog is built, after Disp is
    ''' disabled.
    ''' </summary>
    Public Event DialogOpening As ActionConfirmedHandler
    ''' <summary>
    ''' Raised after the dialog is closed and the list or menu has been rebuilt, just before Disp is
    ''' enabled again.
    ''' </summary>
    Public Event DialogClosed As ActionFinishedHandler

    ''' <summary>
    ''' The value order matches the menuButtons index order: index 0 is FindMember and index 3 is
    ''' HireCrew. ResetMenu activates buttons by those same indexes.
    ''' </summary>
    Private Enum PartyAction
        FindMember = 1
        InviteMember = 2
        PartMember = 3
        HireCrew = 4
    End Enum

    ''' <summary>
    ''' Disp spans the whole owner. Its Image is the canvas that every child control copies as
    ''' background and that DrawMemberInfo paints over.
    ''' </summary>
    Private WithEvents Disp As Windows.Forms.PictureBox
    Private WithEvents cPort As ActionButton
    Private WithEvents cList As ItemListBox
    Private WithEvents csNum As ValueSlider

    ''' <summary>
    ''' Holds four buttons, indexes 0 to 3, one per PartyAction.
    ''' </summary>
    Private menuButtons(3) As ActionButton
    Private WithEvents cCMD As ActionButton
    Private WithEvents cCancel As ActionButton
    ''' <summary>
    ''' Set by MenuButtonClicked and read by CancelClicked and CommandClicked to decide what to undo
    ''' or apply.
    ''' </summary>
    Private currentAction As PartyAction
    ''' <summary>
    ''' Zero means no row is selected. ResetMenu and unchecking a list row both set it back to zero.
    ''' </summary>
    Private selectedId As Integer

    Private costLabel As ActionButton
    Private countLabel As ActionButton

    Private WithEvents cMSG As Overlays.ConfirmDialog
    ''' <summary>
    ''' Set to True just before the dialog is shown and cleared by MessageClosed. CommandClicked
    ''' keeps looping while it is True.
    ''' </summary>
    Private waitingForDialog As Boolean = False

    ''' <summary>
    ''' Hides every action-mode control, clears the selection and shows the menu again. Each
    ''' button's Active state is recomputed from the same queries its mode will later list.
    ''' </summary>
    Private Sub ResetMenu()
        cCMD.Visible = False
        cCancel.Visible = False
        cList.Visible = False
        csNum.Visible = False
        costLabel.Visible = False
        countLabel.Visible = False
        selectedId = 0

        For i As Integer = 0 To menuButtons.Length - 1
            menuButtons(i).Visible = True
        Next

        ' Find is available only when the current island has at least one available row.
        Dim rows As ArrayList = GameData.Progress.BuildAvailableRows(GameData.Text.CurrentIsland)
        If rows.Count > 0 Then
            menuButtons(0).Active = True
        Else
            menuButtons(0).Active = False
        End If

        rows = GameData.Progress.BuildWaitingRows(GameData.Text.CurrentIsland)
        ' Invite also needs fewer than 12 joined members, so a party of 12 disables it even when
        ' members are waiting.
        If rows.Count > 0 AndAlso GameData.Progress.CountJoined() < 12 Then
            menuButtons(1).Active = True
        Else
            menuButtons(1).Active = False
        End If

        ' Uses the same BuildMemberRows(True) call that the PartMember list loads, so the button
        ' is active only when that list would have rows.
        rows = GameData.Progress.BuildMemberRows(True)
        If rows.Count > 0 Then
            menuButtons(2).Active = True
        Else
            menuButtons(2).Active = False
        End If

        Dim stats As PlayerStats = GameData.CurrentVoyage.GetShipStats
        ' A ShipTypeId of zero or less is treated as having no ship, and hiring is disabled.
        If stats.ShipTypeId > 0 Then
            Dim shipType As ProfileRecord = GameData.Index.GetShipType(stats.ShipTypeId)
            ' The remaining room is CrewPerRoom * CrewRooms - Crew. Hiring adds to Crew, so the slider
            ' can never go past that room. Example: 10 * 3 - 25 gives a maximum of 5.
            If shipType.CrewPerRoom * stats.CrewRooms > stats.Crew Then
                menuButtons(3).Active = True
                csNum.Maximum = shipType.CrewPerRoom * stats.CrewRooms - stats.Crew
            Else
                menuButtons(3).Active = False
            End If
        Else
            menuButtons(3).Active = False
        End If
    End Sub

    ''' <summary>
    ''' Call order matters: ResetMenu first, then the voyage report and a blank info panel. Only
    ''' then is Disp brought to front and enabled, since the constructor leaves it disabled.
    ''' </summary>
    Sub Show()
        ResetMenu()
        GameData.DrawVoyageReport(Me.Disp)

        DrawMemberInfo(0)
        selectedId = 0

        With Me.Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub

    ''' <summary>
    ''' Builds the canvas and every control once. Controls are added to Disp, so they are shown,
    ''' hidden and drawn over the shared bitmap.
    ''' </summary>
    Public Sub New(ByRef owner As Form)
        Me.Disp = New Windows.Forms.PictureBox()
        Dim canvas As New System.Drawing.Bitmap(owner.Width, owner.Height)
        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(canvas)
            ' This DrawImage overload copies the source rectangle unscaled. The background fills
            ' the canvas from its top-left, and the 800x600 tavern image sits at x 320. Later
            ' drawing adds that same 320 offset.
            g.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Drawing.Rectangle(0, 0, canvas.Width, canvas.Height), GraphicsUnit.Pixel)
            g.DrawImage(GameData.Images.GetImage("酒場"), 320, 0, New Drawing.Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using
        With Me.Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = canvas
            ' Input stays off until Show enables it.
            .Enabled = False
            .Visible = True
        End With
        owner.Controls.Add(Me.Disp)

        Me.cPort = New ActionButton(New System.Drawing.Point(965, 602), New System.Drawing.Size(150, 25))
        With Me.cPort
            .FontSize = 14
            .SetBackground(Me.Disp.Image)
            .Caption = "港に戻る"
        End With
        Me.Disp.Controls.Add(Me.cPort)

        ' Placed at the same point as the first menu button. The list replaces the menu while a
        ' list mode is open.
        Me.cList = New ItemListBox(New System.Drawing.Point(345, 25), Me.Disp.Image, False)
        With Me.cList
            .FlickEnabled = False
            .VisibleRows = 11
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.cList)

        ' The starting Maximum of 20 is overwritten by ResetMenu with the remaining crew room
        ' whenever the ship has space.
        Me.csNum = New ValueSlider(New System.Drawing.Point(640, 250), New System.Drawing.Size(250, 20))
        With Me.csNum
            .Visible = False
            .Maximum = 20
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
            .SetBackground(Me.Disp.Image)
        End With
        Me.Disp.Controls.Add(Me.csNum)

        ' A display-only label: with Active False it acts as a caption, not a button.
        Me.costLabel = New ActionButton(New System.Drawing.Point(640, 225), New System.Drawing.Size(300, 25))
        With Me.costLabel
            .FontSize = 14
            .BorderWidth = 0
            .BackAlpha = 20
            .FillColor = Color.Black
            .TextColor = Color.White
            .Active = False
            .TextAlign = Drawing.StringAlignment.Center
            .SetBackground(Me.Disp.Image)
            .Caption = "船員一人につき10エニス必要です"
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.costLabel)

        ' Shows the slider's current count and is updated by CountChanged.
        Me.countLabel = New ActionButton(New System.Drawing.Point(890, 250), New System.Drawing.Size(50, 25))
        With Me.countLabel
            .FontSize = 14
            .BorderWidth = 0
            .BackAlpha = 20
            .FillColor = Color.Black
            .TextColor = Color.White
            .Active = False
            .TextAlign = Drawing.StringAlignment.Near
            .SetBackground(Me.Disp.Image)
            .Caption = "0"
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.countLabel)

        Dim captions() As String = {"仲間を探す", "仲間に誘う", "仲間と別れる", "船員募集", "予備"}
        ' The buttons stack 40 pixels apart, so their tops sit at y 25, 65, 105 and 145.
        For i As Integer = 0 To Me.menuButtons.Length - 1
            ' Value i + 1 lines up with the PartyAction values that MenuButtonClicked casts to.
            Me.menuButtons(i) = New ActionButton(New System.Drawing.Point(345, 25 + i * 40), New System.Drawing.Size(150, 25))
            With Me.menuButtons(i)
                .FontSize = 14
                .SetBackground(Me.Disp.Image)
                .Caption = captions(i)
                .Value = i + 1
                AddHandler .Clicked, AddressOf Me.MenuButtonClicked
            End With
            Me.Disp.Controls.Add(Me.menuButtons(i))
        Next

        ' The commit button appears in every mode but starts inactive. It is enabled by
        ' cList_SelectionChanged or CountChanged once the input is valid.
        Me.cCMD = New ActionButton(New System.Drawing.Point(965, 562), New System.Drawing.Size(150, 25))
        With Me.cCMD
            .FontSize = 14
            .SetBackground(Me.Disp.Image)
            .Caption = "決定"
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.cCMD)

        Me.cCancel = New ActionButton(New System.Drawing.Point(795, 562), New System.Drawing.Size(150, 25))
        With Me.cCancel
            .FontSize = 14
            .SetBackground(Me.Disp.Image)
            .Caption = "戻る"
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.cCancel)
    End Sub

    Private Sub PortClicked() Handles cPort.Clicked
        ' Disabled before Closed is raised so no further tavern input is handled while the
        ' port screen takes over.
        Disp.Enabled = False
        RaiseEvent Closed()
    End Sub

    ''' <summary>
    ''' The Integer argument converts implicitly to PartyAction. Unlisted values show only the
    ''' commit and back buttons.
    ''' </summary>
    Private Sub MenuButtonClicked(ByVal action As Integer)
        Me.currentAction = action

        For i As Integer = 0 To Me.menuButtons.Length - 1
            Me.menuButtons(i).Visible = False
        Next

        Me.cCMD.Visible = True
        Me.cCancel.Visible = True
        ' Commit stays inactive until a row is checked or an affordable, nonzero count is chosen.
        cCMD.Active = False
        Select Case Me.currentAction
            Case PartyAction.HireCrew
                ' The slider starts at zero each time, so nothing is hired until it is moved.
                Me.csNum.Value = 0
                Me.csNum.Visible = True
                Me.costLabel.Visible = True
                Me.countLabel.Visible = True
            Case PartyAction.PartMember
                ' Each list mode loads the same query ResetMenu used to decide whether this button
                ' was active.
                Dim rows As ArrayList = GameData.Progress.BuildMemberRows(True)
                Me.cList.SetItems(GameData.Table.GetColumns("メンバー"), rows)
                Me.cList.Visible = True
            Case PartyAction.InviteMember
                Dim rows As ArrayList = GameData.Progress.BuildWaitingRows(GameData.Text.CurrentIsland)
                Me.cList.SetItems(GameData.Table.GetColumns("メンバー"), rows)
                Me.cList.Visible = True
            Case PartyAction.FindMember
                Dim rows As ArrayList = GameData.Progress.BuildAvailableRows(GameData.Text.CurrentIsland)
                Me.cList.SetItems(GameData.Table.GetColumns("メンバー"), rows)
                Me.cList.Visible = True
        End Select
    End Sub

    ''' <summary>
    ''' Only the list modes paint the info panel, so it is cleared only for them. Hiring never drew
    ''' there.
    ''' </summary>
    Private Sub CancelClicked() Handles cCancel.Clicked
        If Me.currentAction <> PartyAction.HireCrew Then
            DrawMemberInfo(0)
        End If
        Me.ResetMenu()
    End Sub

    ''' <summary>
    ''' Applies currentAction, then always resets the commit button and redraws the voyage report on
    ''' Disp.
    ''' </summary>
    Private Sub CommandClicked() Handles cCMD.Clicked
        Select Case Me.currentAction
            ' Order of the three calls: mark the member as left, clear the owner entry and then
            ' the crew role, all keyed by the same id.
            Case PartyAction.PartMember
                ' selectedId comes from cList_SelectionChanged. cCMD is active only after an enabled row
                ' was chosen, so the id is nonzero here.
                GameData.Progress.MarkAsLeft(Me.selectedId)
                GameData.Player.ClearOwner(Me.selectedId)
                GameData.Progress.ClearCrewRole(Me.selectedId)

                DrawMemberInfo(0)
                ResetMenu()
            Case PartyAction.HireCrew
                Dim stats As PlayerStats = GameData.CurrentVoyage.GetShipStats()
                ' Adds the slider count to Crew and charges 10 per head, so hiring 5 costs 50.
                ' CountChanged only enables commit when that cost fits in Money.
                stats.Crew += Me.csNum.Value
                GameData.CurrentVoyage.SetShipStats(stats)

                GameData.Text.SubtractMoney(Me.csNum.Value * 10)

                ResetMenu()
            Case PartyAction.InviteMember
                GameData.Progress.MarkAsJoined(Me.selectedId)

                DrawMemberInfo(0)
                ResetMenu()
            Case PartyAction.FindMember
                Dim haveGold As Boolean
                Dim questKind As GameState.QuestKind
                Dim amount As Integer
                Dim message As String = ""
                ' Fills haveGold, message, questKind and amount by reference for the selected
                ' member. The meaning of amount depends on questKind.
                GameData.Progress.GetRecruitDialog(Me.selectedId, haveGold, message, questKind, amount)

                ' Input is disabled and listeners are told before the dialog appears over the
                ' screen.
                Disp.Enabled = False
                RaiseEvent DialogOpening()

                Dim msWindowSize As New Size(480, 360)
                ' Centres the dialog in the tavern area: x = (800 - 480) \ 2 + 320 = 480 and y =
                ' (600 - 360) \ 2 = 120.
                Dim msWindowLocation As New Point((800 - msWindowSize.Width) \ 2 + 320, (600 - msWindowSize.Height) \ 2 + 0)
                ' A snapshot of the current screen, shaded and framed, becomes the dialog's
                ' background.
                Dim msBitmap As Drawing.Bitmap = Overlays.CaptureImage(Me.Disp)
                Calc.FillShade(msBitmap, msWindowLocation, msWindowSize, Color.Black, 50)
                Calc.DrawFrame(msBitmap, msWindowLocation, msWindowSize, Color.Gold, 1)
                Using g As Drawing.Graphics = Drawing.Graphics.FromImage(msBitmap)
                    Using msgFont As New Drawing.Font("MS UI Gothic", 14)
                    End Using
                End Using

                Me.waitingForDialog = True
                Me.cMSG = New Overlays.ConfirmDialog(GameData.MainForm, msWindowLocation, msWindowSize, msBitmap, "はい", "いいえ")
                Me.cMSG.ShowMessage(message, haveGold, False, 10)
                Application.DoEvents()
                ' Blocks this handler without freezing the UI. Each pass sleeps 100 ms and then
                ' pumps messages, so the dialog's buttons and its Closed event, handled by
                ' MessageClosed, can run.
                Do
                    System.Threading.Thread.Sleep(100)
                    Application.DoEvents()
                Loop While Me.waitingForDialog = True
                Application.DoEvents()

                ' Nothing changes unless haveGold is True and the dialog was accepted.
                If haveGold AndAlso Me.cMSG.IsAccepted() Then
                    Select Case questKind
                        ' Payment charges amount in money and makes the member recruitable at
                        ' once.
                        Case GameState.QuestKind.Payment
                            GameData.Text.SubtractMoney(amount)
                            GameData.Progress.MarkRecruitable(Me.selectedId)
                        Case GameState.QuestKind.Exploration
                            ' For Exploration the first acceptance only records an entry. A later
                            ' acceptance, while that entry is pending, adds the member, removes
                            ' the item and completes the entry.
                            If GameData.Text.HasPendingEntry(questKind, Me.selectedId, amount) = True Then
                                GameData.Progress.MarkRecruitable(Me.selectedId)
                                GameData.Player.RemoveEntryByItem(amount)
                                GameData.Text.CompleteEntry(questKind, Me.selectedId, amount)
                            Else
                                GameData.Text.AddEntry(questKind, Me.selectedId, amount)
                            End If
                        Case GameState.QuestKind.MonsterHunt
                            ' MonsterHunt and PirateHunt follow the same two-step rule but take no item.
                            If GameData.Text.HasPendingEntry(questKind, Me.selectedId, amount) = True Then
                                GameData.Progress.MarkRecruitable(Me.selectedId)
                            Else
                                GameData.Text.AddEntry(questKind, Me.selectedId, amount)
                            End If
                        Case GameState.QuestKind.PirateHunt
                            If GameData.Text.HasPendingEntry(questKind, Me.selectedId, amount) = True Then
                                GameData.Progress.MarkRecruitable(Me.selectedId)
                            Else
                                GameData.Text.AddEntry(questKind, Me.selectedId, amount)
                            End If
                    End Select
                End If

                ' The snapshot bitmap is disposed only after the dialog has been read. Disp then
                ' returns to the front before the dialog is closed and released.
                msBitmap.Dispose()
                Me.Disp.BringToFront()
                Me.cMSG.CloseDialog()
                Me.cMSG = Nothing

                DrawMemberInfo(0)

                ' The list is reloaded because a member made recruitable may no longer be
                ' available. With no rows left, the screen falls back to the menu.
                Dim rows As ArrayList = GameData.Progress.BuildAvailableRows(GameData.Text.CurrentIsland)
                If rows.Count > 0 Then
                    Me.cList.SetItems(GameData.Table.GetColumns("メンバー"), rows)
                    ' The reloaded list has no checked row, so commit is switched off until a new
                    ' selection is made.
                    cCMD.Active = False
                Else
                    ResetMenu()
                End If
                RaiseEvent DialogClosed()
                Disp.Enabled = True
        End Select
        ' Runs after every action, including unlisted ones, and is followed by a voyage report
        ' redraw.
        Me.cCMD.ResetState()
        GameData.DrawVoyageReport(Me.Disp)
    End Sub

    ''' <summary>
    ''' First restores the panel by recopying that patch of the tavern image, so the previous
    ''' member's details are erased. A memberId of 0 or less leaves it blank. The infoArea
    ''' coordinates are in tavern-image space, so on screen the panel starts at (770, 250) and is
    ''' 340x200.
    ''' </summary>
    Private Sub DrawMemberInfo(ByVal memberId As Integer)
        Dim infoFont As New System.Drawing.Font("MS UI Gothic", 12)
        Dim infoArea As New Drawing.Rectangle(450, 250, 340, 200)
        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(Me.Disp.Image)
            g.DrawImage(
                   GameData.Images.GetImage("酒場"), 320 + infoArea.Left, 0 + infoArea.Top, infoArea, GraphicsUnit.Pixel)

            If memberId > 0 Then
                Calc.FillShade(g, New System.Drawing.Point(320 + infoArea.Left, 0 + infoArea.Top), New System.Drawing.Size(infoArea.Width, infoArea.Height), Color.Black, 50)
                Dim sailor As StatBlock = GameData.Progress.GetSailor(memberId)
                Dim job As StatBlock3 = GameData.Index.GetJob(sailor.RaceId)

                Dim portraitName As String = ""
                ' Id 100 uses the player portrait key. Every other id uses its job's image key.
                If memberId = 100 Then
                    portraitName = "プレイヤー"
                Else
                    portraitName = job.ImageKey
                End If

                Dim thumbSize As Size = GameData.Images.GetImageSize(String.Concat("縮小", portraitName))
                ' Bottom-aligns the thumbnail in a 49-pixel band: a 40-pixel-high image is drawn 9
                ' pixels below the panel top.
                g.DrawImage(GameData.Images.GetImage(String.Concat("縮小", portraitName)), 320 + infoArea.Left, 0 + infoArea.Top + (49 - thumbSize.Height), New System.Drawing.Rectangle(0, 0, thumbSize.Width, thumbSize.Height), GraphicsUnit.Pixel)

                Dim lines(10) As String
                With GameData.Progress.GetSailor(memberId)
                    lines(0) = GameData.Progress.GetTraitName(.DietTrait)
                    lines(1) = GameData.Progress.GetTraitName(.CombatTrait)
                    lines(2) = GameData.Progress.GetTraitName(.RoleTrait)
                End With
                ' The three trait names form a 95-pixel-wide left column at offsets 60, 80 and
                ' 100.
                Calc.DrawText(g, GameData.Progress.GetTraitName(sailor.DietTrait), infoFont, New RectangleF(320 + infoArea.Left + 1, 0 + infoArea.Top + 60, 95, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Calc.DrawText(g, GameData.Progress.GetTraitName(sailor.CombatTrait), infoFont, New RectangleF(320 + infoArea.Left + 1, 0 + infoArea.Top + 80, 95, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Calc.DrawText(g, GameData.Progress.GetTraitName(sailor.RoleTrait), infoFont, New RectangleF(320 + infoArea.Left + 1, 0 + infoArea.Top + 100, 95, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                ' The right column holds the job in slot 0, the skill names that GetSkillNames
                ' writes by reference into slots 1 and 2, and perks from slot 3 on.
                lines(0) = "職種 : " + job.Name
                GameData.Progress.GetSkillNames(memberId, lines(1), lines(2))

                Dim perkRows As ArrayList = GameData.Progress.GetPerkRows(memberId)
                Dim perkIndex As Integer = 0
                If perkRows.Count > 0 Then
                    For Each perkRow As Row In perkRows
                        ' The array has 11 slots, so at most 8 perks are shown and the rest are
                        ' dropped.
                        If 3 + perkIndex >= lines.Length Then Exit For
                        lines(3 + perkIndex) = perkRow.Cell(0)
                        perkIndex += 1
                    Next
                End If
                ' Slots never assigned hold Nothing, which VB compares as equal to "", so they are
                ' skipped. Each drawn line sits i * 20 pixels below the panel top, 100 pixels in.
                For i As Integer = 0 To lines.Length - 1
                    If lines(i) <> "" Then
                        Calc.DrawText(g, lines(i), infoFont, New RectangleF(320 + infoArea.Left + 100, 0 + infoArea.Top + (i * 20), infoArea.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                    End If
                Next
            End If
        End Using
        ' Drawing into Image does not invalidate the box, so Refresh is needed for the change to
        ' appear.
        Me.Disp.Refresh()
        infoFont.Dispose()
    End Sub

    ''' <summary>
    ''' When the pointer leaves the list, the panel goes back to the checked member, or blank if
    ''' none.
    ''' </summary>
    Private Sub cList_PointerLeft() Handles cList.PointerLeft
        DrawMemberInfo(selectedId)
    End Sub

    ''' <summary>
    ''' Hovering previews a row's member without changing selectedId.
    ''' </summary>
    Private Sub cList_ItemPointed(ByVal index As Integer, ByVal column As Integer) Handles cList.ItemPointed
        Dim memberId As Integer = Me.cList.GetValue(index, "ID")
        DrawMemberInfo(memberId)
    End Sub

    ''' <summary>
    ''' A checked row stores its ID and enables commit. Unchecking clears both, so commit never acts
    ''' on a stale id.
    ''' </summary>
    Private Sub cList_SelectionChanged(ByVal index As Integer, ByVal column As Integer) Handles cList.SelectionChanged
        If Me.cList.IsChecked(index) = True Then
            Me.selectedId = Me.cList.GetValue(index, "ID")
            cCMD.Active = True
        Else
            cCMD.Active = False
            Me.selectedId = 0
        End If
    End Sub

    ''' <summary>
    ''' Commit is enabled only for a nonzero count costing 10 each that Money covers. For example, 7
    ''' crew cost 70, so with 65 money it stays inactive.
    ''' </summary>
    Private Sub CountChanged(ByRef count As Integer, ByRef cancel As Boolean) Handles csNum.ValueChanged
        countLabel.Caption = count
        If count = 0 Then
            cCMD.Active = False
        Else
            If count * 10 <= GameData.Text.Money Then
                cCMD.Active = True
            Else
                cCMD.Active = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clearing the flag ends the polling loop in CommandClicked, which then reads the dialog
    ''' result.
    ''' </summary>
    Private Sub MessageClosed() Handles cMSG.Closed
        waitingForDialog = False
    End Sub

End Class
