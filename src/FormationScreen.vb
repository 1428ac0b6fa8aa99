' Runs the party formation screen: one full-window PictureBox holds a static background plus owned
' buttons, list boxes and four equipment slot boxes, and the user switches between equipment,
' skill-learning and ship-role modes. Picking a mode calls OpenMode, which fills the main list;
' selecting a row in it fills the detail list or the equipment slots, and the confirm button
' applies the chosen change through GameData and then redraws. Hovering previews a member, and
' leaving the list restores the selected one. The dialogs block in a polling loop until the
' ConfirmDialog's Closed event clears a shared flag. Events tell the owner when the screen closes
' and when a dialog opens or closes.
Partial Public Class FormationScreen

    Public Event Closed As ConfirmHandler
    Public Event DialogOpening As OpeningHandler
    Public Event DialogClosed As ClosingHandler

    Public Delegate Sub ConfirmHandler()
    Public Delegate Sub OpeningHandler()
    Public Delegate Sub ClosingHandler()

    ''' <summary>
    ''' Values start at 1 so they match each mode button's Value (index + 1); modeButtons(2), the
    ''' third button, is the Roles mode.
    ''' </summary>
    Private Enum ScreenMode
        Equipment = 1
        Skills = 2
        Roles = 3
    End Enum

    ''' <summary>
    ''' Full-window surface. Its Image is redrawn in place by the Draw methods, and child controls
    ''' are added to it rather than to the owner form.
    ''' </summary>
    Private WithEvents Disp As PictureBox

    Private WithEvents cPort As ActionButton
    Private WithEvents cList As ItemListBox
    Private WithEvents cDetailList As ItemListBox
    ''' <summary>
    ''' Three mode buttons, created in the constructor; index 2 is the role button whose Active
    ''' state UpdateRoleButton controls.
    ''' </summary>
    Private modeButtons(2) As ActionButton
    Private WithEvents cCMD As ActionButton
    Private WithEvents cCancel As ActionButton

    Private currentMode As ScreenMode
    ''' <summary>
    ''' Role chosen in the main list in Roles mode, kept until cCMD applies it to the member picked
    ''' in the detail list.
    ''' </summary>
    Private selectedRole As PartyRoster.ShipRole

    ''' <summary>
    ''' Member ID used by the slot handlers and the confirm button; 0 means none. In Equipment and
    ''' Skills mode it comes from cList, but in Roles mode from cDetailList.
    ''' </summary>
    Private selectedMemberId As Integer
    Private cEquipment(3) As PictureBox
    ''' <summary>
    ''' Equipable category per slot for the selected member, cached on selection; a value of 0 makes
    ''' that slot ignore hover and clicks.
    ''' </summary>
    Private equipTypes(3) As Integer
    ''' <summary>
    ''' Slot last opened by a left click; set to -1 when that slot had no choices.
    ''' </summary>
    Private selectedSlot As Integer
    Private SelectAbility As Integer
    Private selectedSkillId As Integer
    Private cDetailImage As PictureBox
    ''' <summary>
    ''' Assigning a new dialog to this WithEvents field hooks cMSG_Closed, which ends the wait loop
    ''' in AskChoice and ShowDialogMessage.
    ''' </summary>
    Private WithEvents cMSG As Overlays.ConfirmDialog

    ''' <summary>
    ''' Set True just before a dialog is built and cleared only by cMSG_Closed; the wait loops spin
    ''' while it is True.
    ''' </summary>
    Private waitingForDialog As Boolean = False

    ''' <summary>
    ''' Shows a full-panel list dialog and blocks until it closes. Returns True if accepted, and
    ''' only then writes the row's "ID" into chosenId; on refusal chosenId keeps the caller's value.
    ''' Disp is disabled while the dialog is up.
    ''' </summary>
    Private Function AskChoice(ByVal message As String, ByVal rows As ArrayList, ByVal tableName As String, ByRef chosenId As Integer) As Boolean
        Dim accepted As Boolean = False

        Disp.Enabled = False
        RaiseEvent DialogOpening()
        Dim dialogSize As Size = New Size(800, 600)
        ' Centres the dialog in the 800x600 panel that starts at x = 320; with an 800x600 dialog
        ' this gives (320, 0).
        Dim dialogPos As Point = New Point(320 + (800 - dialogSize.Width) \ 2, 0 + (600 - dialogSize.Height) \ 2)
        ' The dialog gets a snapshot of the current screen, darkened and framed at the dialog's
        ' rectangle, as its backdrop.
        Dim bmp As Bitmap = Overlays.CaptureImage(Me.Disp)
        Calc.FillShade(bmp, dialogPos, dialogSize, Color.Black, 50)
        Calc.DrawFrame(bmp, dialogPos, dialogSize, Color.Gold, 1)
        ' Raised before the dialog exists so a Closed event fired at any point after construction
        ' still ends the loop below.
        waitingForDialog = True
        cMSG = New Overlays.ConfirmDialog(GameData.MainForm, dialogPos, dialogSize, bmp, "はい", "いいえ")
        cMSG.ShowMessage(message, rows, tableName, "ID", False, True, 20)

        Application.DoEvents()

        ' Modal wait: sleeps 100 ms between message pumps so the dialog stays responsive. Other
        ' event handlers on the form can run during these DoEvents calls.
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While waitingForDialog = True

        Application.DoEvents()

        ' The result and chosen value are read before CloseDialog, while the dialog object is
        ' still intact.
        accepted = cMSG.IsAccepted()
        If accepted = True Then
            chosenId = CInt(cMSG.selectvalue())
        End If
        bmp.Dispose()
        Disp.BringToFront()

        cMSG.CloseDialog()
        cMSG = Nothing
        RaiseEvent DialogClosed()
        Disp.Enabled = True

        Return accepted
    End Function

    ''' <summary>
    ''' Same blocking pattern as AskChoice but for a plain message, optionally with yes/no buttons;
    ''' returns the dialog's accepted state. The 480x360 box centres at (320 + 160, 120) = (480,
    ''' 120).
    ''' </summary>
    Private Function ShowDialogMessage(ByVal message As String, ByVal askYesNo As Boolean) As Boolean
        Disp.Enabled = False
        RaiseEvent DialogOpening()
        Dim dialogSize As Size = New Size(480, 360)
        Dim dialogPos As Point = New Point(320 + (800 - dialogSize.Width) \ 2, 0 + (600 - dialogSize.Height) \ 2)
        Dim bmp As Bitmap = Overlays.CaptureImage(Me.Disp)
        Calc.FillShade(bmp, dialogPos, dialogSize, Color.Black, 50)
        Calc.DrawFrame(bmp, dialogPos, dialogSize, Color.Gold, 1)
        waitingForDialog = True
        cMSG = New Overlays.ConfirmDialog(GameData.MainForm, dialogPos, dialogSize, bmp, "はい", "いいえ")
        cMSG.ShowMessage(message, askYesNo, False, 10)

        Application.DoEvents()

        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While waitingForDialog = True

        Application.DoEvents()

        Dim accepted As Boolean = cMSG.IsAccepted()
        bmp.Dispose()
        Disp.BringToFront()

        cMSG.CloseDialog()
        cMSG = Nothing
        RaiseEvent DialogClosed()
        Disp.Enabled = True

        Return accepted
    End Function

    ''' <summary>
    ''' Enables the role button only when at least one member has joined and the ship type ID is
    ''' non-zero; otherwise it is shown inactive.
    ''' </summary>
    Private Sub UpdateRoleButton()
        Dim stats As PlayerStats = GameData.CurrentVoyage.GetShipStats()
        If GameData.Progress.CountJoined() = 0 OrElse stats.ShipTypeId = 0 Then
            Me.modeButtons(2).Active = False
        Else
            Me.modeButtons(2).Active = True
        End If
    End Sub

    ''' <summary>
    ''' Returns to the mode menu: refreshes the role button, hides all mode controls, redraws the
    ''' voyage report, clears the member info panel and the selection, then enables Disp. It also
    ''' handles the cancel button's Clicked event.
    ''' </summary>
    Public Sub ReturnToMenu()
        Me.UpdateRoleButton()
        Me.ShowModeButtons(True)
        GameData.DrawVoyageReport(Me.Disp)
        Me.DrawMemberInfo(0)
        Me.selectedMemberId = 0
        With Me.Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub

    ''' <summary>
    ''' Builds the whole screen once. Disp starts disabled and only becomes usable after
    ''' ReturnToMenu is called. All child controls live on Disp, so moving or hiding Disp moves or
    ''' hides them all.
    ''' </summary>
    Public Sub New(ByRef owner As Form)
        Me.Disp = New PictureBox

        ' The canvas matches the owner's size. The first DrawImage copies the top-left owner-sized
        ' region of the background unscaled, and the second places the 800x600 panel image at x =
        ' 320, which is the offset every later redraw adds to panel coordinates.
        Dim canvas As Bitmap = New Bitmap(owner.Width, owner.Height)
        Using gr As Graphics = Graphics.FromImage(canvas)
            gr.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, canvas.Width, canvas.Height), GraphicsUnit.Pixel)
            gr.DrawImage(GameData.Images.GetImage("編成"), 320, 0, New Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using

        With Me.Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = canvas
            .Enabled = False
            .Visible = True
        End With
        owner.Controls.Add(Disp)

        Me.cPort = New ActionButton(New Point(965, 602), New Size(150, 25))
        With Me.cPort
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "港に戻る"
        End With
        Disp.Controls.Add(Me.cPort)

        ' The detail popup's bitmap is drawn into by DrawMemberDetail and cDetailList_ItemPointed;
        ' it starts hidden.
        Dim detailCanvas As Bitmap = New Bitmap(260, 200)

        Me.cDetailImage = New PictureBox
        With Me.cDetailImage
            .Location = New Point(30, 250)
            .Size = New Size(detailCanvas.Width, detailCanvas.Height)
            .Image = detailCanvas
            .Enabled = False
            .Visible = False
        End With
        Disp.Controls.Add(Me.cDetailImage)

        Me.cList = New ItemListBox(New Point(345, 25), Disp.Image, False)
        With Me.cList
            .FlickEnabled = False
            .VisibleRows = 11
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
            .Visible = False
        End With
        Disp.Controls.Add(Me.cList)

        Me.cDetailList = New ItemListBox(New Point(345, 250), Disp.Image, False)
        With Me.cDetailList
            .FlickEnabled = False
            .VisibleRows = 15
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
            .Visible = False
        End With
        Disp.Controls.Add(Me.cDetailList)

        ' Each mode button's Value is i + 1, so the three buttons line up with ScreenMode 1 to 3,
        ' and OpenMode casts its argument to that enum.
        Dim captions() As String = New String() {"装備", "秘技書", "船役職"}
        For i As Integer = 0 To Me.modeButtons.Length - 1
            Me.modeButtons(i) = New ActionButton(New Point(345, 25 + i * 40), New Size(150, 25))
            With Me.modeButtons(i)
                .FontSize = 14
                .SetBackground(Disp.Image)
                .Caption = captions(i)
                .Value = i + 1
                AddHandler .Clicked, AddressOf OpenMode
            End With
            Disp.Controls.Add(Me.modeButtons(i))
        Next

        Me.cCMD = New ActionButton(New Point(965, 562), New Size(150, 25))
        With Me.cCMD
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "決定"
            .Visible = False
        End With
        Disp.Controls.Add(Me.cCMD)

        Me.cCancel = New ActionButton(New Point(795, 562), New Size(150, 25))
        With Me.cCancel
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "戻る"
            .Visible = False
        End With
        Disp.Controls.Add(Me.cCancel)

        ' Each slot owns its own bitmap, so DrawEquipmentSlot can redraw one slot without touching
        ' Disp.Image.
        Dim slotImages() As Bitmap = New Bitmap(3) {}

        For i As Integer = 0 To Me.cEquipment.Length - 1
            Me.cEquipment(i) = New PictureBox
            With Me.cEquipment(i)
                ' Two columns 320 apart and two rows 70 apart: slot 0 at (420,400), 1 at
                ' (740,400), 2 at (420,470), 3 at (740,470). Tag holds the slot index the mouse
                ' handlers read back.
                .Location = New Point(420 + (i Mod 2) * 320, 400 + (i \ 2) * 70)
                .Size = New Size(300, 60)
                slotImages(i) = New Bitmap(.Size.Width, .Size.Height)
                .Image = slotImages(i)
                .Tag = i
                AddHandler .MouseEnter, AddressOf EquipmentSlot_MouseEnter
                AddHandler .MouseLeave, AddressOf EquipmentSlot_MouseLeave
                AddHandler .MouseUp, AddressOf EquipmentSlot_MouseUp
                .Visible = False
            End With
            Disp.Controls.Add(Me.cEquipment(i))
        Next

        AddHandler Me.cCancel.Clicked, AddressOf ReturnToMenu
    End Sub

    ''' <summary>
    ''' Disables Disp before raising Closed so no further clicks reach the screen while the owner
    ''' handles the close.
    ''' </summary>
    Private Sub cPort_Clicked() Handles cPort.Clicked
        Disp.Enabled = False
        RaiseEvent Closed()
    End Sub

    '送られたパラメータの種類によって、リストの内容を見せる
    Private Sub ShowModeButtons(ByVal showButtons As Boolean)
        ' showButtons = True is the menu state (mode buttons shown, confirm and cancel hidden);
        ' False is the in-mode state with the reverse. Either way the lists, slots and detail
        ' popup are hidden, the weight area is cleared and confirm is made inactive.
        Dim index As Integer = 0
        For i As Integer = index To Me.modeButtons.Length - 1
            Me.modeButtons(i).Visible = showButtons
        Next
        Me.cList.Visible = False
        Me.cDetailList.Visible = False

        Me.cCMD.Visible = Not showButtons
        Me.cCMD.Active = False
        Me.cCancel.Visible = Not showButtons

        For index = 0 To Me.cEquipment.Length - 1
            Me.cEquipment(index).Visible = False
        Next
        Me.DrawWeight(0)
        Me.cDetailImage.Visible = False
    End Sub

    ''' <summary>
    ''' Switches into a mode: hides the menu, then loads cList with that mode's columns and rows.
    ''' Equipment shows 16 rows and draws the four slots with memberId 0 so they show only their
    ''' slot names; Roles and Skills show 11 rows.
    ''' </summary>
    Private Sub OpenMode(ByVal mode As Integer)
        Me.currentMode = CType(mode, ScreenMode)
        Me.ShowModeButtons(False)

        Select Case Me.currentMode
            Case ScreenMode.Equipment
                Dim rows As ArrayList = GameData.Progress.BuildMemberRows(False)
                Me.cList.VisibleRows = 16
                Me.cList.SetItems(GameData.Table.GetColumns("メンバー"), rows)
                Me.cList.Visible = True
                For i As Integer = 0 To Me.cEquipment.Length - 1
                    Me.DrawEquipmentSlot(0, i, False)
                    Me.cEquipment(i).Visible = True
                Next
            Case ScreenMode.Roles
                Me.cList.VisibleRows = 11
                Dim rows As ArrayList = GameData.CurrentVoyage.BuildCrewRoleRows()
                Me.cList.SetItems(GameData.Table.GetColumns("船員"), rows)
                Me.cList.Visible = True
            Case ScreenMode.Skills
                Me.cList.VisibleRows = 11
                Dim rows As ArrayList = GameData.Progress.BuildCrewRows(True)
                Me.cList.SetItems(GameData.Table.GetColumns("編成"), rows)
                Me.cList.Visible = True
        End Select

    End Sub

    ''' <summary>
    ''' Redraws the weight area at panel (250,562), first restoring the background there. When
    ''' memberId is 0 the area is left blank; otherwise it shows the equipped weight right-aligned
    ''' in the first 100 px, a slash, then the member's Strength, read as weight / strength.
    ''' </summary>
    Private Sub DrawWeight(ByVal memberId As Integer)
        Dim rec As Rectangle = New Rectangle(250, 562, 200, 25)
        Dim fmt As Font = New Font("MS UI Gothic", 14)
        Using gr As Graphics = Graphics.FromImage(Disp.Image)
            ' The source rectangle is in panel coordinates and the destination adds 320, because
            ' the panel image sits at x = 320 on Disp.
            gr.DrawImage(GameData.Images.GetImage("編成"), 320 + rec.Left, 0 + rec.Top, rec, GraphicsUnit.Pixel)

            If memberId > 0 Then
                Calc.FillShade(gr, New Point(320 + rec.Left, 0 + rec.Top), rec.Size, Color.Black, 50)

                Dim sailor As StatBlock = GameData.Progress.GetSailor(memberId)
                Dim weight As Integer = GameData.Player.SumEquippedWeight(memberId)
                Calc.DrawText(gr, "重量", fmt, New RectangleF(320 + rec.Left + 0, 0 + rec.Top + 0, 60, 25), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Calc.DrawText(gr, weight, fmt, New RectangleF(320 + rec.Left + 0, 0 + rec.Top + 0, 100, 25), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                Calc.DrawText(gr, "/", fmt, New RectangleF(320 + rec.Left + 100, 0 + rec.Top + 0, 20, 25), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                With sailor
                    Calc.DrawText(gr, .Strength, fmt, New RectangleF(320 + rec.Left + 120, 0 + rec.Top + 0, 60, 25), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                End With
            End If
        End Using

        Disp.Refresh()
        fmt.Dispose()
    End Sub

    ''' <summary>
    ''' Repaints one slot's bitmap from the matching part of the panel image, shaded black or gray
    ''' with a gold or aqua frame when highlighted. With memberId 0 only the slot name is drawn.
    ''' Otherwise the title shows the equipable category or a not-equipable mark, and if an item is
    ''' equipped it adds name, free slots, price and a stat line that differs by slot.
    ''' </summary>
    Private Sub DrawEquipmentSlot(ByVal memberId As Integer, ByVal slot As Integer, ByVal highlighted As Boolean)
        Dim equipType As Integer
        Dim name As String
        Dim entryId As Integer

        Dim slotNames() As String = New String() {"武器", "防具", "兜", "盾"}
        Dim titleFont As Font = New Font("MS UI Gothic", 14)
        Dim fmt As Font = New Font("MS UI Gothic", 12)

        Using gr As Graphics = Graphics.FromImage(Me.cEquipment(slot).Image)
            ' The source rectangle maps the slot's Disp position back into panel coordinates by
            ' subtracting 320; slot 0 reads panel (100,400).
            gr.DrawImage(GameData.Images.GetImage("編成"), 0, 0, _
                New Rectangle(Me.cEquipment(slot).Left - 320, Me.cEquipment(slot).Top - 0, Me.cEquipment(slot).Width, Me.cEquipment(slot).Height), GraphicsUnit.Pixel)
            If highlighted = False Then
                Calc.FillShade(gr, New Point(0, 0), Me.cEquipment(slot).Size, Color.Black, 50)
            Else
                Calc.FillShade(gr, New Point(0, 0), Me.cEquipment(slot).Size, Color.Gray, 50)
            End If

            If highlighted = False Then
                Calc.DrawFrame(gr, Me.cEquipment(slot).Width - 1, Me.cEquipment(slot).Height - 1, 1, Color.Gold)
            Else
                Calc.DrawFrame(gr, Me.cEquipment(slot).Width - 1, Me.cEquipment(slot).Height - 1, 1, Color.Aqua)
            End If

            If memberId = 0 Then
                Calc.DrawText(gr, slotNames(slot), titleFont, New RectangleF(0, 0, Me.cEquipment(slot).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
            Else
                ' Slot indexes 0 to 3 are cast directly to ResourceKind, so the slot order must
                ' match that enum's order.
                equipType = GameData.Progress.GetEquipableCategory(memberId, CType(slot, PartyRoster.ResourceKind))

                If equipType > 0 Then
                    Dim equipTypeRecord As IdLabelPair = GameData.Index.GetEquipmentCategory(equipType)
                    Calc.DrawText(gr, slotNames(slot) & "(" & equipTypeRecord.Label & ")", titleFont, New RectangleF(0, 0, Me.cEquipment(slot).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)

                    name = ""
                    entryId = GameData.Player.FindEquippedEntryId(memberId, CType(slot, PartyRoster.ResourceKind))
                    If entryId > 0 Then
                        Dim price As Integer = GameData.Player.GetStatValueOfEntry(entryId, EquipmentManager.StatKind.Price)
                        Dim slots As Integer = GameData.Player.GetStatValueOfEntry(entryId, EquipmentManager.StatKind.FreeSlots)
                        Dim power As Integer
                        Dim hit As Integer
                        Dim weight As Integer
                        ' ReadEntryStats fills name, power, weight and hit by reference; name was
                        ' reset to "" before the call.
                        GameData.Player.ReadEntryStats(entryId, name, power, weight, hit)
                        Calc.DrawText(gr, name & "(スロット=" & CStr(slots) & " 価格=" & CStr(price) & ")", fmt, New RectangleF(0, 20, Me.cEquipment(slot).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)

                        Select Case slot
                            Case 0 '武器
                                Dim itemRecord As ShipRecord = GameData.Index.GetItem(GameData.Player.GetItemIdOfEntry(entryId))
                                Dim critical As Integer = GameData.Player.ComputeStatValue(itemRecord, entryId, EquipmentManager.StatKind.Critical)

                                ' The displayed critical value is 2 when the computed stat is 0,
                                ' and 2 + 3 × stat otherwise, e.g. 1 → 5 and 3 → 11.
                                If critical = 0 Then critical = 2 Else critical = 2 + critical * 3
                                Calc.DrawText(gr, "攻撃=" & CStr(power) & " 重量=" & CStr(weight) & " 命中=" & CStr(hit) & " 会心=" & CStr(critical), fmt, New RectangleF(0, 40, Me.cEquipment(slot).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                            Case 1 '防具
                                Calc.DrawText(gr, "防御=" & CStr(power) & " 重量=" & CStr(weight) & GameData.Player.DescribeResistances(entryId), fmt, New RectangleF(0, 40, Me.cEquipment(slot).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                            Case 2 '兜
                                Calc.DrawText(gr, "防御=" & CStr(power) & " 重量=" & CStr(weight), fmt, New RectangleF(0, 40, Me.cEquipment(slot).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                            Case 3 '盾
                                Calc.DrawText(gr, "回避=" & CStr(power) & " 重量=" & CStr(weight), fmt, New RectangleF(0, 40, Me.cEquipment(slot).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                        End Select
                    End If

                Else
                    Calc.DrawText(gr, slotNames(slot) & "(装備不可)", titleFont, New RectangleF(0, 0, Me.cEquipment(slot).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                End If
            End If
        End Using
        Me.cEquipment(slot).Refresh()

        titleFont.Dispose()
    End Sub

    Private Sub DrawMemberInfo(ByVal memberId As Integer)
        Const fname As String = "MS UI Gothic"
        Dim fmt As Font
        fmt = New Font(fname, 12)
        Dim rec As Rectangle
        rec = New Rectangle(550, 25, 240, 400)

        Using gr As Graphics = Graphics.FromImage(Disp.Image)
            gr.DrawImage(GameData.Images.GetImage("編成"), 320 + rec.Left, 0 + rec.Top, rec, GraphicsUnit.Pixel)

            If memberId > 0 Then
                Calc.FillShade(gr, New Point(320 + rec.Left, 0 + rec.Top), New Size(rec.Width, rec.Height), Color.Black, 50)

                Dim sailor As StatBlock = GameData.Progress.GetSailor(memberId)

                Dim job As StatBlock3 = GameData.Index.GetJob(sailor.RaceId)

                Dim portraitName As String = ""
                ' Member ID 100 uses the player's portrait key; any other member uses the job's
                ' ImageKey, both prefixed with the shrunk-image key.
                If memberId = 100 Then
                    portraitName = "プレイヤー"
                Else
                    portraitName = job.ImageKey
                End If

                Dim bmpsize As Size = GameData.Images.GetImageSize("縮小" & portraitName)
                ' The portrait is bottom-aligned to a 49 px band: y = top + (49 − height), so a 40
                ' px image starts 9 px down. The text lines start at 50.
                gr.DrawImage(GameData.Images.GetImage("縮小" & portraitName), 320 + rec.Left, 0 + rec.Top + (49 - bmpsize.Height), New Rectangle(0, 0, bmpsize.Width, bmpsize.Height), GraphicsUnit.Pixel)

                Dim lines(13) As String
                Dim member As StatBlock = GameData.Progress.GetSailor(memberId)
                lines(0) = GameData.Progress.GetTraitName(CType(member.DietTrait, PartyRoster.Trait))
                lines(1) = GameData.Progress.GetTraitName(CType(member.CombatTrait, PartyRoster.Trait))
                lines(2) = GameData.Progress.GetTraitName(CType(member.RoleTrait, PartyRoster.Trait))
                lines(3) = "職種 : " & job.Name

                ' GetSkillNames writes the two skill lines by reference.
                GameData.Progress.GetSkillNames(memberId, lines(4), lines(5))

                Dim perkRows As ArrayList = GameData.Progress.GetPerkRows(memberId)
                Dim perkIndex As Integer = 0
                If perkRows.Count > 0 Then
                    For Each perkRow As Row In perkRows
                        lines(6 + perkIndex) = perkRow.Cell(0)
                        perkIndex += 1
                    Next
                End If

                For index As Integer = 0 To lines.Length - 1
                    If lines(index) <> "" Then
                        Calc.DrawText(gr, lines(index), fmt, New RectangleF(320 + rec.Left, 0 + rec.Top + 50 + index * 20, rec.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                    End If
                Next
            End If

        End Using
        Disp.Refresh()

        fmt.Dispose()
    End Sub

    ''' <summary>
    ''' Fills the hover popup with a member's SP and the same traits, skills and perks as
    ''' DrawMemberInfo, minus the job line. It copies the part of Disp.Image under the popup as its
    ''' backdrop; the popup's Left/Top are Disp coordinates, so no 320 offset is needed. Lines start
    ''' at y = 21 below the SP row.
    ''' </summary>
    Private Sub DrawMemberDetail(ByVal memberId As Integer)
        Const fname As String = "MS UI Gothic"
        Const fsize As Integer = 12

        Using gr As Graphics = Graphics.FromImage(Me.cDetailImage.Image)
            gr.DrawImage(Disp.Image, 0, 0, New Rectangle(Me.cDetailImage.Left, Me.cDetailImage.Top, Me.cDetailImage.Width, Me.cDetailImage.Height), GraphicsUnit.Pixel)

            Calc.FillShade(gr, New Point(0, 0), Me.cDetailImage.Size, Color.Black, 50)
            Calc.DrawFrame(gr, Me.cDetailImage.Width - 1, Me.cDetailImage.Height - 1, 1, Color.Gold)

            Dim sailor As StatBlock = GameData.Progress.GetSailor(memberId)

            Dim lines(12) As String
            lines(0) = GameData.Progress.GetTraitName(CType(sailor.DietTrait, PartyRoster.Trait))
            lines(1) = GameData.Progress.GetTraitName(CType(sailor.CombatTrait, PartyRoster.Trait))
            lines(2) = GameData.Progress.GetTraitName(CType(sailor.RoleTrait, PartyRoster.Trait))

            GameData.Progress.GetSkillNames(memberId, lines(3), lines(4))
            Dim perkRows As ArrayList = GameData.Progress.GetPerkRows(memberId)
            Dim perkIndex As Integer = 0

            For Each perkRow As Row In perkRows
                lines(5 + perkIndex) = perkRow.Cell(0)
                perkIndex += 1
            Next

            Dim fmt2 As Font
            fmt2 = New Font(fname, fsize)

            Calc.DrawText(gr, "SP " & CStr(sailor.MaxSp), fmt2, New RectangleF(1, 1, 145, 19), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            For index As Integer = 0 To lines.Length - 1
                If lines(index) <> "" Then
                    Calc.DrawText(gr, lines(index), fmt2, New RectangleF(1, 1 + 20 + index * 20, 145, 19), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                End If
            Next

            fmt2.Dispose()
        End Using
        Me.cDetailImage.Refresh()
    End Sub

    ''' <summary>
    ''' When the pointer leaves the list, the hover preview is undone by redrawing for the selected
    ''' member. In Equipment mode, a selection of 0 also hides the popup.
    ''' </summary>
    Private Sub cList_PointerLeft() Handles cList.PointerLeft
        Select Case Me.currentMode
            Case ScreenMode.Equipment
                For i As Integer = 0 To Me.cEquipment.Length - 1
                    Me.DrawEquipmentSlot(Me.selectedMemberId, i, False)
                Next
                Me.DrawWeight(Me.selectedMemberId)
                If Me.selectedMemberId = 0 Then
                    Me.cDetailImage.Visible = False
                Else
                    Me.DrawMemberDetail(Me.selectedMemberId)
                    Me.cDetailImage.Refresh()
                End If
            Case ScreenMode.Skills
                Me.DrawMemberInfo(Me.selectedMemberId)
        End Select
    End Sub

    ''' <summary>
    ''' Hovering a row previews that member: in Equipment mode the slots, weight and popup; in
    ''' Skills mode the info panel. The selection itself is left unchanged.
    ''' </summary>
    Private Sub cList_ItemPointed(ByVal index As Integer, ByVal column As Integer) Handles cList.ItemPointed
        Select Case Me.currentMode
            Case ScreenMode.Equipment
                Dim memberId As Integer = CInt(Me.cList.GetValue(index, "ID"))
                For i As Integer = 0 To Me.cEquipment.Length - 1
                    Me.DrawEquipmentSlot(memberId, i, False)
                Next
                Me.DrawWeight(memberId)
                Me.DrawMemberDetail(memberId)
                Me.cDetailImage.Visible = True
            Case ScreenMode.Skills
                Dim memberId As Integer = CInt(Me.cList.GetValue(index, "ID"))
                Me.DrawMemberInfo(memberId)
        End Select
    End Sub

    ''' <summary>
    ''' Checking a row acts by mode: Roles keeps the role and lists candidates in the detail list;
    ''' Equipment selects the member and caches each slot's equipable category; Skills selects the
    ''' member and lists learnable items, hiding the detail list if there are none. Unchecking
    ''' reverses the mode's selection. Confirm is made inactive each time, since any detail choice
    ''' is no longer valid.
    ''' </summary>
    Private Sub cList_SelectionChanged(ByVal index As Integer, ByVal column As Integer) Handles cList.SelectionChanged
        If Me.cList.IsChecked(index) = True Then
            Select Case Me.currentMode
                Case ScreenMode.Roles
                    Me.selectedRole = CType(Me.cList.GetValue(index, "ID"), PartyRoster.ShipRole)
                    Dim rows As ArrayList = GameData.Progress.BuildRoleRows(Me.selectedRole)
                    Me.cDetailList.SetItems(GameData.Table.GetColumns("船役職"), rows)
                    Me.cDetailList.Visible = True
                Case ScreenMode.Equipment
                    Me.selectedMemberId = CInt(Me.cList.GetValue(index, "ID"))
                    For i As Integer = 0 To Me.cEquipment.Length - 1
                        Me.equipTypes(i) = GameData.Progress.GetEquipableCategory(Me.selectedMemberId, CType(i, PartyRoster.ResourceKind))
                    Next
                Case ScreenMode.Skills
                    Me.selectedMemberId = CInt(Me.cList.GetValue(index, "ID"))
                    Dim rows As ArrayList = GameData.Progress.BuildSkillRows(Me.selectedMemberId)
                    If rows.Count > 0 Then
                        Me.cDetailList.SetItems(GameData.Table.GetColumns("技リスト"), rows)
                        Me.cDetailList.Visible = True
                    Else
                        Me.cDetailList.Visible = False
                    End If
            End Select
        Else
            Select Case Me.currentMode
                Case ScreenMode.Roles
                    Me.cDetailList.Visible = False
                Case ScreenMode.Equipment
                    ' Zeroing equipTypes disables every slot's hover and click handling until
                    ' another member is checked.
                    Me.selectedMemberId = 0
                    For i As Integer = 0 To Me.cEquipment.Length - 1
                        Me.equipTypes(i) = 0
                    Next
                Case ScreenMode.Skills
                    Me.selectedMemberId = 0
                    Me.cDetailList.Visible = False
            End Select
        End If
        Me.cCMD.Active = False
    End Sub

    ''' <summary>
    ''' Left click on an equipable slot offers the member's candidate items in a list dialog, using
    ''' a table name per slot. On accept, the slot's category is cleared before the new entry is
    ''' assigned, then the slot and weight are redrawn. Right click just unequips that category.
    ''' </summary>
    Private Sub EquipmentSlot_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim index As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        If e.Button = MouseButtons.Left Then
            If Me.equipTypes(index) > 0 Then
                Me.selectedSlot = index
                Dim name As String = ""
                Select Case index
                    Case 0 : name = "装備武器"
                    Case 1 : name = "装備鎧"
                    Case 2 : name = "装備兜"
                    Case 3 : name = "装備盾"
                End Select

                Dim choices As ArrayList = GameData.Player.BuildUpgradeRows(Me.selectedMemberId, CType(index, PartyRoster.ResourceKind))
                If choices.Count > 0 Then
                    Dim entryId As Integer
                    If AskChoice("どれを装備しますか？", choices, name, entryId) = True Then
                        GameData.Player.UnequipCategory(Me.selectedMemberId, CType(Me.selectedSlot, PartyRoster.ResourceKind))
                        GameData.Player.AssignEquipOwner(Me.selectedMemberId, entryId)
                        Me.DrawEquipmentSlot(Me.selectedMemberId, Me.selectedSlot, False)
                        Me.DrawWeight(Me.selectedMemberId)
                    End If
                Else
                    Me.selectedSlot = -1
                    ' With no candidates the slot selection is dropped and a message dialog is
                    ' shown without yes/no buttons.
                    ShowDialogMessage("　", False)
                End If
            End If
        ElseIf e.Button = MouseButtons.Right Then
            If Me.equipTypes(index) > 0 Then
                GameData.Player.UnequipCategory(Me.selectedMemberId, CType(index, PartyRoster.ResourceKind))
                ' Redrawn highlighted because the pointer is still over the slot after the right
                ' click.
                Me.DrawEquipmentSlot(Me.selectedMemberId, index, True)
                Me.DrawWeight(Me.selectedMemberId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hover highlight only applies to slots the selected member can equip; MouseLeave below undoes
    ''' it under the same condition.
    ''' </summary>
    Private Sub EquipmentSlot_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim index As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        If Me.equipTypes(index) > 0 Then
            Me.DrawEquipmentSlot(Me.selectedMemberId, index, True)
        End If
    End Sub

    Private Sub EquipmentSlot_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim index As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        If Me.equipTypes(index) > 0 Then
            Me.DrawEquipmentSlot(Me.selectedMemberId, index, False)
        End If
    End Sub

    ''' <summary>
    ''' In Skills mode the effect popup follows the pointer, so leaving the detail list hides it.
    ''' </summary>
    Private Sub cDetailList_PointerLeft() Handles cDetailList.PointerLeft
        If Me.currentMode = ScreenMode.Skills Then Me.cDetailImage.Visible = False
    End Sub

    ''' <summary>
    ''' In Skills mode, hovering an ID below 1000 shows that skill's effect lines in the popup, or a
    ''' single no-effect line when it has none. IDs of 1000 and above (perks and the SP item) hide
    ''' the popup.
    ''' </summary>
    Private Sub cDetailList_ItemPointed(ByVal index As Integer, ByVal column As Integer) Handles cDetailList.ItemPointed
        If Me.currentMode = ScreenMode.Skills Then
            Dim skillId As Integer = CInt(Me.cDetailList.GetValue(index, "ID"))
            If skillId < 1000 Then
                Dim effects As Collection = GameData.Progress.GetSkillEffects(skillId)
                If effects.Count > 0 Then
                    Dim fmt As Font = New Font("MS UI Gothic", 12)
                    Using gr As Graphics = Graphics.FromImage(Me.cDetailImage.Image)
                        gr.DrawImage(Disp.Image, 0, 0, New Rectangle(Me.cDetailImage.Left, Me.cDetailImage.Top, Me.cDetailImage.Width, Me.cDetailImage.Height), GraphicsUnit.Pixel)
                        Calc.FillShade(gr, New Point(0, 0), Me.cDetailImage.Size, Color.Black, 50)
                        Calc.DrawFrame(gr, Me.cDetailImage.Width - 1, Me.cDetailImage.Height - 1, 1, Color.Gold)

                        Dim cnt As Integer = 0
                        For Each effect As StatsRecord In effects
                            Dim msg As String = GameData.Progress.GetEffectName(effect.EffectKind)
                            ' Kind 17 keeps the looked-up name except for skill IDs 44 and 81,
                            ' which get fixed text. Kind 16 appends a success rate. Kinds 1 to 9
                            ' get a target prefix from TargetSide (0 = allies) and TargetRange (0
                            ' single, 1 all, else same row), then the amount in percent and the
                            ' number of turns. Other kinds show just the name.
                            Select Case effect.EffectKind
                                Case 17
                                    If effect.SkillId = 44 Then
                                        msg = "全体に65％で命中"
                                    ElseIf effect.SkillId = 81 Then
                                        msg = "何かが起こる"
                                    End If
                                Case 16
                                    msg = msg & "(成功率" & effect.Amount & "％)"
                                Case 1 To 9
                                    If effect.TargetSide = 0 Then
                                        If effect.TargetRange = 0 Then
                                            msg = "単体" & msg & effect.Amount & "％"
                                        ElseIf effect.TargetRange = 1 Then
                                            msg = "味方全体" & msg & effect.Amount & "％"
                                        Else
                                            msg = "味方同列" & msg & effect.Amount & "％"
                                        End If
                                    Else
                                        If effect.TargetRange = 0 Then
                                            msg = "単体" & msg & effect.Amount & "％"
                                        ElseIf effect.TargetRange = 1 Then
                                            msg = "敵全体" & msg & effect.Amount & "％"
                                        Else
                                            msg = "敵同列" & msg & effect.Amount & "％"
                                        End If
                                    End If
                                    msg = msg & "(" & effect.Turns & "ターン継続)"
                            End Select
                            ' One 20 px row per effect, with no wrapping or clipping to the
                            ' popup's 200 px height.
                            Calc.DrawText(gr, msg, fmt, New RectangleF(1, 1 + cnt * 20, Me.cDetailImage.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            cnt += 1
                        Next
                    End Using
                    fmt.Dispose()
                    Me.cDetailImage.Refresh()
                    Me.cDetailImage.Visible = True
                Else
                    Dim fmt As Font = New Font("MS UI Gothic", 12)
                    Using gis As Graphics = Graphics.FromImage(Me.cDetailImage.Image)
                        gis.DrawImage(Disp.Image, 0, 0, New Rectangle(Me.cDetailImage.Left, Me.cDetailImage.Top, Me.cDetailImage.Width, Me.cDetailImage.Height), GraphicsUnit.Pixel)
                        Calc.FillShade(gis, New Point(0, 0), Me.cDetailImage.Size, Color.Black, 50)
                        Calc.DrawFrame(gis, Me.cDetailImage.Width - 1, Me.cDetailImage.Height - 1, 1, Color.Gold)

                        Calc.DrawText(gis, "特殊効果なし", fmt, New RectangleF(1, 1, Me.cDetailImage.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    End Using
                    fmt.Dispose()
                    Me.cDetailImage.Refresh()
                    Me.cDetailImage.Visible = True
                End If
            Else
                Me.cDetailImage.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checking a detail row enables confirm: in Roles mode always, storing the candidate as
    ''' selectedMemberId; in Skills mode only when the secret book count covers the learn cost.
    ''' Unchecking clears that choice and disables confirm.
    ''' </summary>
    Private Sub cDetailList_SelectionChanged(ByVal index As Integer, ByVal column As Integer) Handles cDetailList.SelectionChanged
        If Me.cDetailList.IsChecked(index) = True Then
            Select Case Me.currentMode
                Case ScreenMode.Roles
                    Me.cCMD.Active = True
                    Me.selectedMemberId = CInt(Me.cDetailList.GetValue(index, "ID"))
                Case ScreenMode.Skills
                    Me.selectedSkillId = CInt(Me.cDetailList.GetValue(index, "ID"))
                    If GameData.Player.GetSecretBooks() >= GameData.Progress.GetLearnCost(Me.selectedSkillId) Then
                        Me.cCMD.Active = True
                    Else
                        Me.cCMD.Active = False
                    End If
                Case ScreenMode.Equipment
            End Select
        Else
            Select Case Me.currentMode
                Case ScreenMode.Roles
                    Me.selectedMemberId = 0
                Case ScreenMode.Skills
                    Me.selectedSkillId = 0
                Case ScreenMode.Equipment
            End Select
            Me.cCMD.Active = False
        End If
    End Sub

    ''' <summary>
    ''' Applies the current mode's pending change. In Roles mode the member's old role is cleared
    ''' before the new one is assigned, then the crew list is rebuilt. In Skills mode the cost is
    ''' spent and the ID chooses the action: 10000 raises max SP, above 1000 learns perk (ID − 1000,
    ''' e.g. 1005 → 5), otherwise learns that skill. The lists, info panel and voyage report are
    ''' then refreshed.
    ''' </summary>
    Private Sub cCMD_Clicked() Handles cCMD.Clicked
        Select Case Me.currentMode
            Case ScreenMode.Equipment
                GameData.Player.UnequipCategory(Me.selectedMemberId, CType(Me.selectedSlot, PartyRoster.ResourceKind))
                GameData.Player.AssignEquipOwner(Me.selectedMemberId, Me.SelectAbility)
                Me.DrawEquipmentSlot(Me.selectedMemberId, Me.selectedSlot, False)
                Me.DrawWeight(Me.selectedMemberId)
            Case ScreenMode.Roles
                GameData.Progress.ClearCrewRole(Me.selectedMemberId)
                GameData.Progress.AssignRole(Me.selectedMemberId, Me.selectedRole)

                Dim rows As ArrayList = GameData.CurrentVoyage.BuildCrewRoleRows()
                Me.cList.SetItems(GameData.Table.GetColumns("船員"), rows)
                Me.cDetailList.Visible = False
            Case ScreenMode.Skills
                Dim price As Integer = GameData.Progress.GetLearnCost(Me.selectedSkillId)
                GameData.Player.SpendSecretBooks(price)
                If Me.selectedSkillId = 10000 Then
                    GameData.Progress.IncreaseMaxSp(Me.selectedMemberId)
                ElseIf Me.selectedSkillId > 1000 Then
                    GameData.Progress.LearnPerk(Me.selectedMemberId, CType(Me.selectedSkillId - 1000, PartyRoster.CombatPerk))
                Else
                    GameData.Progress.LearnSkill(Me.selectedMemberId, Me.selectedSkillId)
                End If

                Dim rows As ArrayList = GameData.Progress.BuildCrewRows(True)
                Me.cList.SetItems(GameData.Table.GetColumns("編成"), rows)
                Me.cDetailList.Visible = False
                Me.selectedMemberId = 0
                Me.DrawMemberInfo(0)
                GameData.DrawVoyageReport(Me.Disp)
        End Select
        ' Confirm is reset after every use, so a second click needs a fresh detail selection.
        Me.cCMD.Active = False
        Me.cCMD.ResetState()
    End Sub

    ''' <summary>
    ''' Ends the polling loop in AskChoice and ShowDialogMessage.
    ''' </summary>
    Private Sub cMSG_Closed() Handles cMSG.Closed
        Me.waitingForDialog = False
    End Sub

End Class
