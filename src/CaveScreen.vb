' Runs one cave expedition on a WinForms form: a full-size PictureBox hosts a DungeonMap for the
' floor, plus side panels for six party slots, four food stocks, carried load, disk stone count
' and a five-level trap-check selector. LoadCave must follow construction; it resets per-run
' collections, reads the cave definition, generates monsters and items with random affixes and
' hands them to the map. The map then drives play through its events, which this class answers by
' changing health, hunger, food and items and redrawing panels. Dialogs and battles block in
' DoEvents loops on the shared FLGWaiting flag.
Imports System.Runtime.InteropServices

Public Class CaveScreen
    ''' <summary>
    ''' Map control created in the constructor over Disp; every gameplay event handled below comes
    ''' from it, and floor drawing, messages and key input are passed back to it.
    ''' </summary>
    Private WithEvents cCave As DungeonMap
    ''' <summary>
    ''' Full 1120×630 surface; all side panels are its child controls. It is disabled while a
    ''' dialog, battle or map action runs and enabled again afterwards, so mouse input is cut off
    ''' during those waits.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    Private WithEvents msgList As ItemListBox
    Private WithEvents msgOK As ActionButton
    Private WithEvents msgCancel As ActionButton
    Private WithEvents cMSG As Overlays.ConfirmDialog

    ''' <summary>
    ''' Five radio boxes for the trap-check level; box IDX stands for level IDX+1, and ChkTrap_Click
    ''' keeps exactly one checked in step with caTrapLevel.
    ''' </summary>
    Private cCHK_Trap(4) As CellControl
    ''' <summary>
    ''' Set before a dialog or battle starts and polled by the DoEvents loops; in this class only
    ''' cMSG_Closed and EnableInput clear it, so a wait ends only when one of those runs.
    ''' </summary>
    Private FLGWaiting As Boolean = False
    ''' <summary>
    ''' Form passed to the constructor; dialogs are created on it rather than on Disp.
    ''' </summary>
    Private cMSGBase As Form
    ''' <summary>
    ''' Hover panel with a member's stats, repainted by ShowMemberDetail over imgMemberDetailBG, a
    ''' shaded copy of the screen area under the panel captured once in the constructor.
    ''' </summary>
    Private pbMemberDetail As PictureBox
    Private imgMemberDetailBG As Bitmap
    ''' <summary>
    ''' True between the map's ActionStarted and ActionFinished events; drag, hover and panel-click
    ''' handlers return at once while it is set.
    ''' </summary>
    Private FLGBusy As Boolean = False

    'キャラクター関連
    Private pbMember(5) As PictureBox
    ''' <summary>
    ''' Four food panels indexed by FoodKind value minus one, the same index used for the ca食料
    ''' counters.
    ''' </summary>
    Private pbItems(3) As PictureBox

    ''' <summary>
    ''' Clicking the load panel opens the discard dialog; clicking the disk panel opens the disk
    ''' stone dialog.
    ''' </summary>
    Private WithEvents pbLoad As PictureBox
    Private WithEvents pbDisk As PictureBox

    ''' <summary>
    ''' Left edge of the side menu in Disp coordinates; both panel positions and the background
    ''' crops used to repaint them are computed from it, so changing it moves both together.
    ''' </summary>
    Private lngMenuLeft As Integer = 780
    ''' <summary>
    ''' Party collection handed in by LoadCave and shared by reference with the caller and with
    ''' BattleRequested handlers; each Colony's Position is its slot 0–5.
    ''' </summary>
    Private clMember As Collection
    ''' <summary>
    ''' Trap-check level 1–5, started at 3 in the constructor. It sets both the trap trigger chance
    ''' (level × 20 − 10 percent) and hunger per turn, so a low level trades more hunger for fewer
    ''' sprung traps.
    ''' </summary>
    Private caTrapLevel As Counter
    ''' <summary>
    ''' Food stock counts indexed by FoodKind value minus one: 0 Medicine, 1 Meat, 2 Fruit, 3 Herb.
    ''' </summary>
    Private ca食料(3) As Counter
    ''' <summary>
    ''' Drag state saved in the MouseDown handlers and read by GiveFeedback and DragDrop, which
    ''' otherwise only see the drag payload string.
    ''' </summary>
    Private lngDragFoodIndex As Integer
    Private lngDragMemberSlot As Integer
    Private lngDragMemberID As Integer
    ''' <summary>
    ''' Copied from the cave's Width and Height in LoadCave; the row count also sets how many chest
    ''' items and floor items are generated.
    ''' </summary>
    Private lngFloorRows As Integer
    Private lngFloorCols As Integer
    ''' <summary>
    ''' Offsets at which the floor image is pasted into dialog backgrounds.
    ''' </summary>
    Private lngOffsetY As Integer
    Private lngOffsetX As Integer

    'ダンジョン変数関連
    Private clHavingItems As New Collection
    ''' <summary>
    ''' Affix rows keyed "ID" &amp; effect id, each pointing to its item through ItemSerial; one
    ''' item can own several rows, including repeats of the same kind.
    ''' </summary>
    Private clItemEffects As New Collection
    Private clDropItem As New Collection
    ''' <summary>
    ''' Definition of the current cave; set in LoadCave before any generation, since monster and
    ''' item rolls read its Rank, Id and Width.
    ''' </summary>
    Private cfgCave As CaveDefinition
    ''' <summary>
    ''' Remaining turns of weakness: set to 4–10 by the weakness trap or stone only when zero,
    ''' lowered by one per exploration turn, and while above zero disk stones cannot be used.
    ''' </summary>
    Private caWeakTurns As Counter
    ''' <summary>
    ''' Monsters of every group on the floor, keyed "ID" &amp; serial; MonsterDefeated picks one
    ''' group out by GroupId.
    ''' </summary>
    Private clFieldMonster As New Collection

    Private Const MaxMember As Integer = 200

    Private pbSeed As PictureBox

    ''' <summary>
    ''' Frees icon handles made by Bitmap.GetHicon; Icon.FromHandle does not take ownership of such
    ''' a handle, so without this call each drag feedback event would leave a GDI handle behind.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="DestroyIcon")>
    Private Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' BusyStarted and BusyEnded bracket every blocking dialog, key press and map action;
    ''' CaveCleared and PartyWiped end the run; BattleRequested hands a monster group to the owner
    ''' and waits for EnableInput.
    ''' </summary>
    Public Event BusyStarted As BusyStartedHandler
    Public Event BusyEnded As BusyEndedHandler
    Public Event CaveCleared As CaveClearedHandler
    Public Event PartyWiped As PartyWipedHandler
    Public Event BattleRequested As ExploreRequestedHandler

    ''' <summary>
    ''' Shows a yes/no dialog centred on Disp and blocks until it closes, returning the dialog's
    ''' IsAccepted value. The 800×450 box on the 1120×630 surface lands at (160, 90). With
    ''' FLGDrawText the message is painted into the background at a 20-pixel inset and the dialog
    ''' gets empty text, which suits long multi-line text such as level-up reports.
    ''' </summary>
    Private Function ShowConfirm(ByVal strMessage As String, Optional ByVal FLGCancel As Boolean = False, Optional ByVal FLGDrawText As Boolean = False) As Boolean
        ' Disabled first so clicks on the map cannot start another action while the wait loop
        ' below pumps messages.
        Disp.Enabled = False
        Dim imgBG As Bitmap
        Dim ptDialog As Point
        Dim szDialog As Size
        Dim FLGResult As Boolean
        RaiseEvent BusyStarted()
        szDialog = New Size(800, 450)
        ptDialog = New Point((Disp.Width - szDialog.Width) \ 2, (Disp.Height - szDialog.Height) \ 2)
        ' The captured surface gets the current floor image drawn over it so the dialog background
        ' matches what the map shows.
        imgBG = Overlays.CaptureImage(Disp)
        Using g As Graphics = Graphics.FromImage(imgBG)
            g.DrawImage(cCave.GetFloorImage(), lngOffsetX, lngOffsetY, New Rectangle(0, 0, 768, 576), GraphicsUnit.Pixel)
        End Using
        Calc.FillShade(imgBG, ptDialog, szDialog, Color.Black, 50)
        Calc.DrawFrame(imgBG, ptDialog, szDialog, Color.Gold, 1)
        If FLGDrawText Then
            Using g As Graphics = Graphics.FromImage(imgBG)
                Dim fn As New Font("MS UI Gothic", 12)
                Calc.DrawText(g, strMessage, fn, New RectangleF(ptDialog.X + 20, ptDialog.Y + 20, 760, 410), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                fn.Dispose()
            End Using
        End If
        ' Must be set before the dialog is created; the dialog's Closed event clears it and ends
        ' the loop below.
        FLGWaiting = True
        cMSG = New Overlays.ConfirmDialog(cMSGBase, ptDialog, szDialog, imgBG, "はい", "いいえ")
        If Not FLGDrawText Then
            cMSG.ShowMessage(strMessage, False, False, 10)
        Else
            cMSG.ShowMessage("", False, False, 10)
        End If
        ' DoEvents lets the dialog paint and take clicks while this method stays on the call
        ' stack; the Sleep keeps the loop from spinning the CPU.
        Application.DoEvents()
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While FLGWaiting
        Application.DoEvents()
        ' The answer is read before CloseDialog, while the dialog still holds it.
        FLGResult = cMSG.IsAccepted()
        imgBG.Dispose()
        Disp.BringToFront()
        cMSG.CloseDialog()
        cMSG = Nothing
        RaiseEvent BusyEnded()
        Disp.Enabled = True
        Return FLGResult
    End Function

    ''' <summary>
    ''' Same blocking pattern as ShowConfirm, but the dialog lists the rows of clList and the return
    ''' is SelectValue when accepted or an empty string when cancelled. Every list built in this
    ''' class puts the item serial in its last cell and callers pass "ID" as strKey. With FLGMulti
    ''' callers split the result on ':' to get several serials; FLGAllowCancel False is used where a
    ''' choice must be made once a stone's use has begun.
    ''' </summary>
    Private Function ShowSelect(ByVal strMessage As String, ByVal clList As ArrayList, ByVal strListType As String, ByVal strKey As String, Optional ByVal FLGMulti As Boolean = False, Optional ByVal FLGAllowCancel As Boolean = True) As String
        Disp.Enabled = False
        Dim imgBG As Bitmap
        Dim ptDialog As Point
        Dim szDialog As Size
        Dim strResult As String
        RaiseEvent BusyStarted()
        szDialog = New Size(800, 450)
        ptDialog = New Point((Disp.Width - szDialog.Width) \ 2, (Disp.Height - szDialog.Height) \ 2)
        imgBG = Overlays.CaptureImage(Disp)
        Using g As Graphics = Graphics.FromImage(imgBG)
            g.DrawImage(cCave.GetFloorImage(), lngOffsetX, lngOffsetY, New Rectangle(0, 0, 768, 576), GraphicsUnit.Pixel)
        End Using
        Calc.FillShade(imgBG, ptDialog, szDialog, Color.Black, 50)
        Calc.DrawFrame(imgBG, ptDialog, szDialog, Color.Gold, 1)
        ' Set before the dialog exists so a Closed event cannot be missed by the loop.
        FLGWaiting = True
        cMSG = New Overlays.ConfirmDialog(cMSGBase, ptDialog, szDialog, imgBG, "はい", "いいえ")
        cMSG.ShowMessage(strMessage, clList, strListType, strKey, FLGMulti, FLGAllowCancel, 16)
        Application.DoEvents()
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While FLGWaiting
        If cMSG.IsAccepted() Then
            strResult = cMSG.SelectValue()
        Else
            strResult = ""
        End If
        Disp.Enabled = True
        imgBG.Dispose()
        Disp.BringToFront()
        cMSG = Nothing
        RaiseEvent BusyEnded()
        Return strResult
    End Function

    ''' <summary>
    ''' Builds a 48×48 cursor icon from an image: mark 1 adds a blue ring, mark 2 a red cross, any
    ''' other value no mark. FLGStretch scales the whole source into 48×48; otherwise the source is
    ''' copied at its own size and cropped at the edge. The returned Icon wraps a GetHicon handle
    ''' that the caller frees with DestroyIcon; the bitmap is disposed here because GetHicon makes a
    ''' separate icon.
    ''' </summary>
    Private Function MakeIcon(ByRef imgSource As Bitmap, ByVal intMark As Integer, Optional ByVal FLGStretch As Boolean = False) As Icon
        Dim imgIcon As New Bitmap(48, 48)
        Dim csIcon As Icon
        Dim pn As Pen
        Using g As Graphics = Graphics.FromImage(imgIcon)
            If Not FLGStretch Then
                g.DrawImage(imgSource, 0, 0, New Rectangle(0, 0, imgSource.Width, imgSource.Height), GraphicsUnit.Pixel)
            Else
                g.DrawImage(imgSource, 0, 0, 48, 48)
            End If
            Select Case intMark
                Case 1
                    pn = New Pen(Color.Blue, 3)
                    g.DrawEllipse(pn, 7, 7, 39, 39)
                    pn.Dispose()
                Case 2
                    pn = New Pen(Color.Red, 3)
                    g.DrawLine(pn, 5, 5, 42, 42)
                    g.DrawLine(pn, 42, 5, 5, 42)
                    pn.Dispose()
            End Select
        End Using
        csIcon = Icon.FromHandle(imgIcon.GetHicon())
        imgIcon.Dispose()
        Return csIcon
    End Function

    ''' <summary>
    ''' Display name for a food kind; the same string is also the image key of the food's icon, so
    ''' changing it changes which image is loaded. A value outside the four kinds gives an empty
    ''' string.
    ''' </summary>
    Private Function GetFoodName(ByVal kind As FoodKind) As String
        Dim strName As String = ""
        Select Case kind
            Case FoodKind.Medicine
                strName = "薬"
            Case FoodKind.Meat
                strName = "肉"
            Case FoodKind.Herb
                strName = "薬草"
            Case FoodKind.Fruit
                strName = "果物"
        End Select
        Return strName
    End Function

    ''' <summary>
    ''' Maps an affix kind to its one-character label by item category: categories 1–8 use nine
    ''' kinds, 9–11 and 13–14 use ten with 7–10 as the element kinds, and 12 uses six. Any kind or
    ''' category outside these tables gives an empty string, which GetAffixText shows as empty
    ''' brackets.
    ''' </summary>
    Private Function GetAffixName(ByVal intType As Integer, ByVal intAffix As Integer) As String
        Dim strName As String = ""
        Select Case intType
            Case 1, 2, 3, 4, 5, 6, 7, 8
                Select Case intAffix
                    Case 1 : strName = "鋭"
                    Case 2 : strName = "重"
                    Case 3 : strName = "美"
                    Case 4 : strName = "軽"
                    Case 5 : strName = "鈍"
                    Case 6 : strName = "汚"
                    Case 7 : strName = "上"
                    Case 8 : strName = "低"
                    Case 9 : strName = "安"
                End Select
            Case 9, 10, 11, 13, 14
                Select Case intAffix
                    Case 1 : strName = "頑"
                    Case 2 : strName = "脆"
                    Case 3 : strName = "重"
                    Case 4 : strName = "軽"
                    Case 5 : strName = "美"
                    Case 6 : strName = "汚"
                    Case 7 : strName = "火"
                    Case 8 : strName = "水"
                    Case 9 : strName = "風"
                    Case 10 : strName = "土"
                End Select
            Case 12
                Select Case intAffix
                    Case 1 : strName = "重"
                    Case 2 : strName = "軽"
                    Case 3 : strName = "美"
                    Case 4 : strName = "汚"
                    Case 5 : strName = "大"
                    Case 6 : strName = "小"
                End Select
        End Select
        Return strName
    End Function

    ''' <summary>
    ''' Repaints the hover panel for one crew id: background, gold frame, then a 12-row table at a
    ''' 20-pixel pitch with titles on the left, values in the middle and trait, skill and perk names
    ''' on the right. An id of zero or below leaves only background and frame. SP comes from the
    ''' in-cave Colony, while the other stats come from the stored sailor record.
    ''' </summary>
    Private Sub ShowMemberDetail(ByVal lngMemberID As Integer)
        Dim fn As New Font("MS UI Gothic", 12)
        Dim strTitle() As String = {"Lv", "体力", "筋力", "敏捷", "知性", "精神", "魅力", "SP", "武器", "鎧", "兜", "盾"}
        Dim strValue(strTitle.Length - 1) As String
        ' Right-column entries: 0–2 the diet, combat and role traits, 3–4 the two skill names
        ' filled ByRef, 5 onward one perk each; empty entries are skipped when drawing.
        Dim strSkill(12) As String
        Dim stat As StatBlock
        Dim member As Colony
        Dim clPerk As ArrayList
        Dim intPerk As Integer
        Dim lngEquipID As Integer
        Dim lngEntryID As Integer
        Dim pair As IdLabelPair
        Dim strName As String
        Dim intAttack, intPrice, intWeight As Integer
        Using g As Graphics = Graphics.FromImage(pbMemberDetail.Image)
            With pbMemberDetail
                g.DrawImage(imgMemberDetailBG, 0, 0, New Rectangle(0, 0, .Width, .Height), GraphicsUnit.Pixel)
                Calc.DrawFrame(g, .Size.Width - 1, .Size.Height - 1, 1, Color.Gold)
                If lngMemberID > 0 Then
                    stat = GameData.Progress.GetSailor(lngMemberID)
                    ' The member is looked up by "ID" & crew id, so the party collection has to be
                    ' keyed that way.
                    member = CType(clMember("ID" & CStr(lngMemberID)), Colony)
                    With stat
                        ' Level is shown with the experience gauge in parentheses, for example
                        ' 7(45).
                        strValue(0) = CStr(.Level) & "(" & CStr(GameData.Progress.GetExperienceGauge(.CrewId)) & ")"
                        strValue(1) = CStr(.Vitality)
                        strValue(2) = CStr(.Strength)
                        strValue(3) = CStr(.Agility)
                        strValue(4) = CStr(.Intelligence)
                        strValue(5) = CStr(.Spirit)
                        strValue(6) = CStr(.Charm)
                        strValue(7) = CStr(member.Sp) & "/" & CStr(.MaxSp)
                    End With
                    strSkill(0) = GameData.Progress.GetTraitName(CType(stat.DietTrait, PartyRoster.Trait))
                    strSkill(1) = GameData.Progress.GetTraitName(CType(stat.CombatTrait, PartyRoster.Trait))
                    strSkill(2) = GameData.Progress.GetTraitName(CType(stat.RoleTrait, PartyRoster.Trait))
                    GameData.Progress.GetSkillNames(lngMemberID, strSkill(3), strSkill(4))
                    clPerk = GameData.Progress.GetPerkRows(lngMemberID)
                    intPerk = 0
                    For Each rw As Row In clPerk
                        strSkill(5 + intPerk) = rw.Cell(0)
                        intPerk += 1
                    Next

                    ' Equipment rows 8–11 are resource slots 0–3. A category id of zero means the
                    ' member cannot use that slot and shows the fixed text; a usable slot with no
                    ' equipped entry stays blank.
                    For intSlot As Integer = 0 To 3
                        lngEquipID = GameData.Progress.GetEquipableCategory(lngMemberID, CType(intSlot, PartyRoster.ResourceKind))
                        If lngEquipID > 0 Then
                            pair = GameData.Index.GetEquipmentCategory(lngEquipID)
                            strName = ""
                            lngEntryID = GameData.Player.FindEquippedEntryId(lngMemberID, CType(intSlot, PartyRoster.ResourceKind))
                            If lngEntryID > 0 Then
                                GameData.Player.ReadEntryStats(lngEntryID, strName, intAttack, intPrice, intWeight)
                                strValue(8 + intSlot) = strName
                            End If
                        Else
                            strValue(8 + intSlot) = "装備不可"
                        End If
                    Next

                    For IDX As Integer = 0 To strTitle.Length - 1
                        Calc.DrawText(g, strTitle(IDX), fn, New RectangleF(1, 1 + IDX * 20, 50, 19), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        ' Rows 0–7 are numbers, right-aligned in a 60-pixel column; rows 8–11 are
                        ' item names and get a wider left-aligned column starting at x 50.
                        If IDX <= 7 Then
                            Calc.DrawText(g, strValue(IDX), fn, New RectangleF(40, 1 + IDX * 20, 60, 19), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                        Else
                            Calc.DrawText(g, strValue(IDX), fn, New RectangleF(50, 1 + IDX * 20, 120, 19), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        End If
                    Next
                    For IDX As Integer = 0 To strSkill.Length - 1
                        If strSkill(IDX) <> "" Then
                            Calc.DrawText(g, strSkill(IDX), fn, New RectangleF(100, 1 + IDX * 20, 145, 19), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                        End If
                    Next
                End If
            End With
        End Using
        ' Needed because drawing went straight into the PictureBox's image, which the control does
        ' not notice on its own.
        pbMemberDetail.Refresh()
        fn.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the bracketed labels of all affixes on a carried weapon, armour, shield or helmet,
    ''' in collection order; affixes 1, 1 and 6 on a category 1–8 item give "[鋭][鋭][汚]". Other kinds
    ''' and unidentified items give an empty string, so affixes stay hidden until identification.
    ''' </summary>
    Private Function GetAffixText(ByVal lngSerial As Integer) As String
        Dim strText As String = ""
        ' GetItemValue gives 0 for a serial not present, which matches no case and yields empty
        ' text.
        Dim kind As TimeSlot.SlotCategory = CType(GetItemValue(lngSerial, Combatant.CombatValue.Kind), TimeSlot.SlotCategory)
        Select Case kind
            Case TimeSlot.SlotCategory.Weapon, TimeSlot.SlotCategory.Armor, TimeSlot.SlotCategory.Shield, TimeSlot.SlotCategory.Helmet
                Dim FLGIdentified As Boolean = False
                Dim cfgItem As ShipRecord
                For Each item As Combatant In clHavingItems
                    With item
                        If .Serial = lngSerial Then
                            FLGIdentified = .IsIdentified
                            Exit For
                        End If
                    End With
                Next
                If FLGIdentified Then
                    ' The master category picks the label table used by GetAffixName.
                    cfgItem = GameData.Index.GetItem(GetItemValue(lngSerial, Combatant.CombatValue.ItemId))
                    For Each effect As CounterTrio In clItemEffects
                        With effect
                            If .ItemSerial = lngSerial Then
                                strText = strText & "[" & GetAffixName(cfgItem.Category, .Kind) & "]"
                            End If
                        End With
                    Next
                End If
        End Select
        Return strText
    End Function

    ''' <summary>
    ''' Returns the lowest id from 1 to 10000 that no affix row uses, so ids freed by RemoveItem are
    ''' reused; each candidate scans the whole collection, and 0 comes back if every id is taken.
    ''' </summary>
    Private Function NewEffectID() As Integer
        Dim lngID As Integer = 0
        Dim FLGFound As Boolean = False
        For IDX As Integer = 1 To 10000
            FLGFound = False
            For Each effect As CounterTrio In clItemEffects
                With effect
                    If .Id = IDX Then
                        FLGFound = True
                        Exit For
                    End If
                End With
            Next
            If Not FLGFound Then
                lngID = IDX
                Exit For
            End If
        Next
        Return lngID
    End Function

    ''' <summary>
    ''' Sums one stat's adjustment over all affixes of an item, each matching kind adding or
    ''' subtracting 1. For categories 1–8: Attack 1+/5−, Weight 2+/4−, Price 3+/6−, Accuracy 7+/8−.
    ''' FreeSlots instead counts every affix row whatever its kind. Example: a category 3 item with
    ''' kinds 1, 1, 5 and 4 gives Attack +1, Weight −1 and FreeSlots 4.
    ''' </summary>
    Private Function GetAffixBonus(ByVal lngSerial As Integer, ByVal intType As Integer, ByVal stat As EquipmentManager.StatKind) As Integer
        Dim intBonus As Integer = 0
        For Each effect As CounterTrio In clItemEffects
            With effect
                If .ItemSerial = lngSerial Then
                    Select Case intType
                        Case 1, 2, 3, 4, 5, 6, 7, 8
                            If stat = EquipmentManager.StatKind.Attack Then
                                If .Kind = 1 Then
                                    intBonus += 1
                                ElseIf .Kind = 5 Then
                                    intBonus -= 1
                                End If
                            ElseIf stat = EquipmentManager.StatKind.Weight Then
                                If .Kind = 2 Then
                                    intBonus += 1
                                ElseIf .Kind = 4 Then
                                    intBonus -= 1
                                End If
                            ElseIf stat = EquipmentManager.StatKind.Price Then
                                If .Kind = 3 Then
                                    intBonus += 1
                                ElseIf .Kind = 6 Then
                                    intBonus -= 1
                                End If
                            ElseIf stat = EquipmentManager.StatKind.Accuracy Then
                                If .Kind = 7 Then
                                    intBonus += 1
                                ElseIf .Kind = 8 Then
                                    intBonus -= 1
                                End If
                            ElseIf stat = EquipmentManager.StatKind.FreeSlots Then
                                intBonus += 1
                            End If
                        ' These categories have no Accuracy kinds; kinds 7–10 affect only
                        ' FreeSlots here.
                        Case 9, 10, 11, 13, 14
                            If stat = EquipmentManager.StatKind.Attack Then
                                If .Kind = 1 Then
                                    intBonus += 1
                                ElseIf .Kind = 2 Then
                                    intBonus -= 1
                                End If
                            ElseIf stat = EquipmentManager.StatKind.Weight Then
                                If .Kind = 3 Then
                                    intBonus += 1
                                ElseIf .Kind = 4 Then
                                    intBonus -= 1
                                End If
                            ElseIf stat = EquipmentManager.StatKind.Price Then
                                If .Kind = 5 Then
                                    intBonus += 1
                                ElseIf .Kind = 6 Then
                                    intBonus -= 1
                                End If
                            ElseIf stat = EquipmentManager.StatKind.FreeSlots Then
                                intBonus += 1
                            End If
                        ' Category 12 uses another pairing: Weight 1+/2−, Price 3+/4−, Attack
                        ' 5+/6−.
                        Case 12
                            If stat = EquipmentManager.StatKind.Attack Then
                                If .Kind = 5 Then
                                    intBonus += 1
                                ElseIf .Kind = 6 Then
                                    intBonus -= 1
                                End If
                            ElseIf stat = EquipmentManager.StatKind.Weight Then
                                If .Kind = 1 Then
                                    intBonus += 1
                                ElseIf .Kind = 2 Then
                                    intBonus -= 1
                                End If
                            ElseIf stat = EquipmentManager.StatKind.Price Then
                                If .Kind = 3 Then
                                    intBonus += 1
                                ElseIf .Kind = 4 Then
                                    intBonus -= 1
                                End If
                            ElseIf stat = EquipmentManager.StatKind.FreeSlots Then
                                intBonus += 1
                            End If
                    End Select
                End If
            End With
        Next
        ' Every stat but FreeSlots is clamped to −4..+4, so a fifth +1 affix of the same kind adds
        ' nothing more.
        If stat <> EquipmentManager.StatKind.FreeSlots Then
            If intBonus < -4 Then
                intBonus = -4
            ElseIf intBonus > 4 Then
                intBonus = 4
            End If
        End If
        Return intBonus
    End Function

    ''' <summary>
    ''' Adds one affix row for an item; the row's key and Id share the new effect id so RemoveItem
    ''' can delete it by key.
    ''' </summary>
    Private Sub AddAffix(ByVal lngSerial As Integer, ByVal intAffix As Integer)
        Dim effect As CounterTrio
        Dim lngID As Integer = NewEffectID()
        effect = New CounterTrio("ID" & CStr(lngID))
        With effect
            .Id = lngID
            .ItemSerial = lngSerial
            .Kind = intAffix
        End With
        clItemEffects.Add(effect, "ID" & CStr(lngID))
    End Sub

    ''' <summary>
    ''' Total carried weight: food counts times 2 for Medicine, 3 for Meat and 1 for Fruit and Herb,
    ''' plus each carried item, plus equipment worn by living members. Books and disk stones use
    ''' their stored Weight; other items take the master weight adjusted by their Weight affixes
    ''' through ComputeStatValue. Example: 4 Medicine, 2 Meat, 5 Fruit and no Herb give 8 + 6 + 5 =
    ''' 19 before items.
    ''' </summary>
    Private Function GetLoad() As Integer
        Dim lngLoad As Integer = 0
        Dim lngEquip As Integer = 0
        For IDX As Integer = 0 To 3
            Select Case IDX
                Case 0
                    lngLoad = CInt(lngLoad + ca食料(IDX).GetValue() * 2)
                Case 1
                    lngLoad = CInt(lngLoad + ca食料(IDX).GetValue() * 3)
                Case Else
                    lngLoad = CInt(lngLoad + ca食料(IDX).GetValue())
            End Select
        Next
        Dim intBonus As Integer
        Dim cfgItem As ShipRecord
        For Each item As Combatant In clHavingItems
            With item
                If .IsTaken Then
                    Select Case .Kind
                        Case TimeSlot.SlotCategory.SecretBook, TimeSlot.SlotCategory.DiskStone
                            lngLoad += .Weight
                        Case Else
                            cfgItem = GameData.Index.GetItem(.ItemId)
                            intBonus = GetAffixBonus(.Serial, cfgItem.Category, EquipmentManager.StatKind.Weight)
                            lngLoad += GameData.Player.ComputeStatValue(cfgItem, EquipmentManager.StatKind.Weight, intBonus)
                    End Select
                End If
            End With
        Next
        ' Dead members' equipment is left out, just as GetCapacity leaves out their strength.
        For Each member As Colony In clMember
            With member
                If Not .IsDead Then
                    lngEquip += GameData.Player.SumEquippedWeight(.CrewId)
                End If
            End With
        Next
        lngLoad += lngEquip
        Return lngLoad
    End Function

    ''' <summary>
    ''' Carrying capacity is the sum of Strength over living members; a wiped party has capacity 0.
    ''' </summary>
    Private Function GetCapacity() As Integer
        Dim lngCapacity As Integer = 0
        For Each member As Colony In clMember
            With member
                If Not .IsDead Then
                    lngCapacity += .Strength
                End If
            End With
        Next
        Return lngCapacity
    End Function

    ''' <summary>
    ''' Number of living members; PassTurn divides by it, and that division is only reached after
    ''' IsPartyWiped has returned False, so it is at least 1 there.
    ''' </summary>
    Private Function GetActiveMemberCount() As Integer
        Dim intCount As Integer = 0
        For Each member As Colony In clMember
            With member
                If Not .IsDead Then
                    intCount += 1
                End If
            End With
        Next
        Return intCount
    End Function

    ''' <summary>
    ''' Repaints one slot: first the background crop of the panorama at the slot's own screen
    ''' position, then, if a member sits there, portrait, name, health and satiety. The crop and the
    ''' panel location in the constructor use the same formula, e.g. slot 4 gives x = 780 + 180 −
    ''' 180 = 780, y = 60. An empty slot is just cleared to background, which is how a member who
    ''' moved away disappears from it.
    ''' </summary>
    Private Sub DrawMember(ByVal intSlot As Integer)
        Dim FLGFound As Boolean = False
        Dim strImage As String
        Dim fn As Font
        Dim sz As Size
        For Each member As Colony In clMember
            With member
                If .Position = intSlot Then
                    FLGFound = True
                    ' Portraits are stored under a prefixed key; only their top 48 pixel rows are
                    ' drawn.
                    strImage = "縮小" & GameData.Progress.GetImageKey(.CrewId)
                    Using g As Graphics = Graphics.FromImage(pbMember(.Position).Image)
                        g.DrawImage(GameData.Images.GetImage("洞窟全景"), 0, 0, New Rectangle(lngMenuLeft + 180 - 180 * (.Position \ 3), 60 * (.Position Mod 3), 180, 60), GraphicsUnit.Pixel)
                        sz = GameData.Images.GetImageSize(strImage)
                        fn = New Font("MS UI Gothic", 14)
                        g.DrawImage(GameData.Images.GetImage(strImage), 3, 3, New Rectangle(0, 0, sz.Width, 48), GraphicsUnit.Pixel)
                        Calc.DrawText(g, GameData.Progress.GetCrewName(.CrewId), fn, New RectangleF(50, 1, 110, 19), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                        ' A dead member shows a fixed text in place of health but keeps the
                        ' satiety line; satiety is shown against a fixed maximum of 100.
                        If Not .IsDead Then
                            Calc.DrawText(g, .Health, fn, New Rectangle(50, 20, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                            Calc.DrawText(g, "/", fn, New Rectangle(105, 20, 10, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                            Calc.DrawText(g, .MaxHealth, fn, New Rectangle(120, 20, 50, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                            Calc.DrawText(g, .Satiety, fn, New Rectangle(50, 40, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                            Calc.DrawText(g, "/", fn, New Rectangle(105, 40, 10, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                            Calc.DrawText(g, "100", fn, New Rectangle(120, 40, 50, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                        Else
                            Calc.DrawText(g, "行動不能", fn, New Rectangle(50, 20, 110, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                            Calc.DrawText(g, .Satiety, fn, New Rectangle(50, 40, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                            Calc.DrawText(g, "/", fn, New Rectangle(105, 40, 10, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                            Calc.DrawText(g, "100", fn, New Rectangle(120, 40, 50, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                        End If
                        fn.Dispose()
                    End Using
                    pbMember(.Position).Refresh()
                    ' Positions are expected to be unique, so the first member found in the slot
                    ' is the one drawn.
                    Exit For
                End If
            End With
        Next

        If Not FLGFound Then
            Using g As Graphics = Graphics.FromImage(pbMember(intSlot).Image)
                g.DrawImage(GameData.Images.GetImage("洞窟全景"), 0, 0, New Rectangle(lngMenuLeft + 180 - 180 * (intSlot \ 3), 60 * (intSlot Mod 3), 180, 60), GraphicsUnit.Pixel)
            End Using
            pbMember(intSlot).Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Repaints one food panel: background crop, frame, icon, stock count and three fixed
    ''' description lines for that kind. The panel index is the FoodKind value minus one, so
    ''' Medicine (1) draws panel 0 at x 780 and Herb (4) panel 3 at x 1035.
    ''' </summary>
    Private Sub DrawFood(ByVal kind As FoodKind)
        Dim intIndex As Integer = CInt(kind) - 1
        Dim strName As String = GetFoodName(kind)
        Using g As Graphics = Graphics.FromImage(pbItems(intIndex).Image)
            Dim fnCount As Font
            Dim fnInfo As Font
            g.DrawImage(GameData.Images.GetImage("洞窟全景"), 0, 0, New Rectangle(lngMenuLeft + intIndex * 85, 200, 80, 80), GraphicsUnit.Pixel)
            Calc.DrawFrame(g, 79, 79, 1, Color.Gold)
            g.DrawImage(GameData.Images.GetImage(strName), 2, 0, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
            fnCount = New Font("MS UI Gothic", 14)
            Calc.DrawText(g, CStr(ca食料(intIndex).GetValue()) & "個", fnCount, New RectangleF(25, 0, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
            Dim strInfo(2) As String
            Select Case kind
                Case FoodKind.Fruit
                    strInfo(0) = "体力100"
                    strInfo(1) = "空腹25"
                    strInfo(2) = "SP0"
                Case FoodKind.Herb
                    strInfo(0) = "体力150"
                    strInfo(1) = "空腹5"
                    strInfo(2) = "SP1"
                Case FoodKind.Medicine
                    strInfo(0) = "体力500"
                    strInfo(1) = "空腹5"
                    strInfo(2) = "SP5"
                Case FoodKind.Meat
                    strInfo(0) = "体力50"
                    strInfo(1) = "空腹50"
                    strInfo(2) = "SP0"
            End Select
            fnInfo = New Font("MS UI Gothic", 12)
            For IDX As Integer = 0 To strInfo.Length - 1
                Calc.DrawText(g, strInfo(IDX), fnInfo, New RectangleF(1, 20 + IDX * 20, 78, 19), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Next
            fnCount.Dispose()
            fnInfo.Dispose()
        End Using
        pbItems(intIndex).Refresh()
    End Sub

    ''' <summary>
    ''' Shows load over capacity; GetLoad and GetCapacity are recomputed on each call, so every
    ''' change to food, items or equipment needs a call here to keep the panel current. The crop
    ''' uses the panel's own Left and Top, which equal panorama coordinates because Disp shows the
    ''' panorama at (0, 0).
    ''' </summary>
    Private Sub DrawLoad()
        Using g As Graphics = Graphics.FromImage(pbLoad.Image)
            Dim fn As New Font("MS UI Gothic", 14)
            g.DrawImage(GameData.Images.GetImage("洞窟全景"), 0, 0, New Rectangle(pbLoad.Left, pbLoad.Top, pbLoad.Width, pbLoad.Height), GraphicsUnit.Pixel)
            Calc.DrawFrame(g, pbLoad.Width, pbLoad.Height, 1, Color.White)
            g.DrawImage(GameData.Images.GetImage("荷物"), 0, 0, New Rectangle(0, 0, 24, 24), GraphicsUnit.Pixel)
            Calc.DrawText(g, CStr(GetLoad()), fn, New Rectangle(30, 0, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
            Calc.DrawText(g, "/", fn, New Rectangle(80, 0, 10, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
            Calc.DrawText(g, CStr(GetCapacity()), fn, New Rectangle(90, 0, 50, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
            fn.Dispose()
        End Using
        pbLoad.Refresh()
    End Sub

    ''' <summary>
    ''' Shows how many disk stones are carried, counting broken and cursed ones too, unlike the
    ''' usable list from GetDiskStoneList.
    ''' </summary>
    Private Sub DrawDiskCount()
        Using g As Graphics = Graphics.FromImage(pbDisk.Image)
            Dim fn As New Font("MS UI Gothic", 14)
            g.DrawImage(GameData.Images.GetImage("洞窟全景"), 0, 0, New Rectangle(pbDisk.Left, pbDisk.Top, pbDisk.Width, pbDisk.Height), GraphicsUnit.Pixel)
            Calc.DrawFrame(g, pbDisk.Width, pbDisk.Height, 1, Color.White)
            g.DrawImage(GameData.Images.GetImage("拡大円盤石"), 0, 0, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
            Calc.DrawText(g, CStr(CountDiskStones()), fn, New Rectangle(34, 0, 46, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            fn.Dispose()
        End Using
        pbDisk.Refresh()
    End Sub

    ''' <summary>
    ''' Hunger per exploration turn from the trap-check level: level 1 costs 5 and each level up
    ''' costs one less, down to 1 at level 5; any other level costs 0.
    ''' </summary>
    Private Function GetHungerRate() As Integer
        Dim intRate As Integer = 0
        Select Case caTrapLevel.GetValue()
            Case 1
                intRate = 5
            Case 2
                intRate = 4
            Case 3
                intRate = 3
            Case 4
                intRate = 2
            Case 5
                intRate = 1
        End Select
        Return intRate
    End Function

    ''' <summary>
    ''' Applies one turn of hunger to each living member and redraws their slot. A rest turn costs 1
    ''' instead of the trap-level rate. When over capacity each member also gets an overload of 1 +
    ''' excess \ living members, e.g. load 130, capacity 100 and 3 living give 1 + 30 \ 3 = 11;
    ''' otherwise it is 0. The hunger sound plays once per turn, for the first member at satiety 10
    ''' or less.
    ''' </summary>
    Private Sub PassTurn(ByVal FLGRest As Boolean)
        Dim FLGHungry As Boolean
        Dim intOver As Integer = 0
        FLGHungry = False
        If GetLoad() > GetCapacity() Then
            ' The divisor is nonzero because the only caller checks for a wiped party first.
            intOver = 1 + (GetLoad() - GetCapacity()) \ GetActiveMemberCount()
        End If
        For Each member As Colony In clMember
            With member
                If Not .IsDead Then
                    If FLGRest Then
                        .Starve(1, intOver)
                    Else
                        .Starve(GetHungerRate(), intOver)
                    End If
                    If .Satiety <= 10 AndAlso Not FLGHungry Then
                        GameData.Books.Play("空腹")
                        FLGHungry = True
                    End If
                    DrawMember(.Position)
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Entry point for key input from the host form; the busy events let the owner hold back other
    ''' input while the map handles the key.
    ''' </summary>
    Public Sub HandleKeyDown(ByVal e As KeyEventArgs)
        RaiseEvent BusyStarted()
        cCave.ProcessKeyDown(e)
        RaiseEvent BusyEnded()
    End Sub

    ''' <summary>
    ''' Counts carried disk stones in any state, broken and cursed included.
    ''' </summary>
    Private Function CountDiskStones() As Integer
        Dim intCount As Integer = 0
        For Each item As Combatant In clHavingItems
            With item
                If .IsTaken AndAlso .Kind = TimeSlot.SlotCategory.DiskStone Then
                    intCount += 1
                End If
            End With
        Next
        Return intCount
    End Function

    ''' <summary>
    ''' Reads one value from the item with this serial by scanning the collection; a serial that is
    ''' not present returns 0.
    ''' </summary>
    Private Function GetItemValue(ByVal lngSerial As Integer, ByVal value As Combatant.CombatValue) As Integer
        Dim intValue As Integer = 0
        For Each item As Combatant In clHavingItems
            With item
                If .Serial = lngSerial Then
                    intValue = .GetValue(value)
                End If
            End With
        Next
        Return intValue
    End Function

    ''' <summary>
    ''' Rows for the stone selection dialog, only for carried stones that are neither broken nor
    ''' cursed. Cells: 0 always "0", 1 the display name, 2 the effect text only when this cave has
    ''' identified that stone id, 3 the serial that ShowSelect hands back.
    ''' </summary>
    Private Function GetDiskStoneList() As ArrayList
        Dim clList As New ArrayList
        Dim rw As Row
        For Each item As Combatant In clHavingItems
            With item
                If .IsTaken AndAlso .Kind = TimeSlot.SlotCategory.DiskStone AndAlso Not .IsBroken AndAlso Not .IsCursed Then
                    rw = New Row(3)
                    rw.SetCell(0, CStr(0))
                    rw.SetCell(1, GetCaveItemName(.Serial))
                    If GameData.Master.IsDiskStoneIdentified(cfgCave.Id, .ItemId) Then
                        rw.SetCell(2, GameData.Master.GetDiskStoneEffectText(.ItemId))
                    Else
                        rw.SetCell(2, "")
                    End If
                    rw.SetCell(3, CStr(.Serial))
                    clList.Add(rw)
                    rw = Nothing
                End If
            End With
        Next
        Return clList
    End Function

    ''' <summary>
    ''' Display name of an item by serial. Disk stones are named per cave: unidentified ones through
    ''' the cave's name id for that stone, identified ones by effect text. A serial not in the
    ''' collection raises inside the Try and yields an empty string, which is why callers that
    ''' remove an item show its name before removing it.
    ''' </summary>
    Private Function GetCaveItemName(ByVal lngSerial As Integer) As String
        Dim strResult As String = ""
        Dim cfgItem As ShipRecord
        Dim item As Combatant
        Dim strName As String
        Dim rec As ShortRecord
        Dim stone As FlagRecord
        Try
            item = CType(clHavingItems("ID" & CStr(lngSerial)), Combatant)
            With item
                strName = ""
                Select Case .Kind
                    Case TimeSlot.SlotCategory.DiskStone
                        If Not GameData.Master.IsDiskStoneIdentified(cfgCave.Id, .ItemId) Then
                            rec = GameData.Index.GetDiskStoneName(GameData.Master.GetDiskStoneNameId(cfgCave.Id, .ItemId))
                            strName = rec.Text & "円盤石"
                        Else
                            stone = GameData.Index.GetDiskStoneEffect(.ItemId)
                            strName = stone.Text & "の円盤石"
                        End If
                    Case TimeSlot.SlotCategory.SecretBook
                        strName = "秘技書"
                    Case Else
                        cfgItem = GameData.Index.GetItem(.ItemId)
                        strName = cfgItem.Name
                End Select
                strResult = strName
            End With
        Catch ex As Exception
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Rows for the item dialogs, one per carried item except serial lngExcept, so a stone in use
    ''' cannot pick itself as target. Cells: 0 "0", 1 name, 2 kind name, 3 affix text (empty until
    ''' identified, always empty for books and stones), 4 weight, 5 status text, 6 serial. Equipment
    ''' weight includes Weight affixes, the same figure GetLoad adds.
    ''' </summary>
    Private Function GetItemList(Optional ByVal lngExcept As Integer = 0) As ArrayList
        Dim clList As New ArrayList
        For Each item As Combatant In clHavingItems
            Dim intBonus As Integer
            Dim rwOther As Row
            Dim rwEquip As Row
            Dim cfgItem As ShipRecord
            With item
                If .IsTaken AndAlso .Serial <> lngExcept Then
                    Select Case .Kind
                        Case TimeSlot.SlotCategory.SecretBook, TimeSlot.SlotCategory.DiskStone
                            rwOther = New Row(6)
                            rwOther.SetCell(0, CStr(0))
                            rwOther.SetCell(1, GetCaveItemName(.Serial))
                            rwOther.SetCell(2, cCave.GetItemName(.Kind))
                            rwOther.SetCell(3, "")
                            rwOther.SetCell(4, CStr(.Weight))
                            rwOther.SetCell(5, .GetStatusText())
                            rwOther.SetCell(6, CStr(.Serial))
                            clList.Add(rwOther)
                            rwOther = Nothing
                        Case Else
                            cfgItem = GameData.Index.GetItem(.ItemId)
                            rwEquip = New Row(6)
                            rwEquip.SetCell(0, CStr(0))
                            rwEquip.SetCell(1, GetCaveItemName(.Serial))
                            rwEquip.SetCell(2, cCave.GetItemName(.Kind, cfgItem.Category))
                            If Not .IsIdentified Then
                                rwEquip.SetCell(3, "")
                            Else
                                rwEquip.SetCell(3, GetAffixText(.Serial))
                            End If
                            intBonus = GetAffixBonus(.Serial, cfgItem.Category, EquipmentManager.StatKind.Weight)
                            rwEquip.SetCell(4, CStr(GameData.Player.ComputeStatValue(cfgItem, EquipmentManager.StatKind.Weight, intBonus)))
                            rwEquip.SetCell(5, .GetStatusText())
                            rwEquip.SetCell(6, CStr(.Serial))
                            clList.Add(rwEquip)
                            rwEquip = Nothing
                    End Select
                End If
            End With
        Next
        Return clList
    End Function

    ''' <summary>
    ''' Picks one carried item uniformly among those not cursed, not broken and not a key item, by
    ''' counting them and then walking to the chosen position in the same order; returns 0 when none
    ''' qualify. Traps use it, so key items are never broken or cursed by them.
    ''' </summary>
    Private Function PickRandomItem() As Integer
        Dim lngSerial As Integer = 0
        Dim intCount As Integer
        Dim intIndex As Integer
        Dim intTarget As Integer
        intCount = 0
        For Each item As Combatant In clHavingItems
            With item
                If .IsTaken AndAlso Not .IsCursed AndAlso Not .IsBroken AndAlso .Kind <> TimeSlot.SlotCategory.KeyItem Then
                    intCount += 1
                End If
            End With
        Next
        If intCount > 0 Then
            intTarget = Calc.RandomBetween(1, intCount)
            intIndex = 1
            For Each item As Combatant In clHavingItems
                With item
                    If .IsTaken AndAlso Not .IsCursed AndAlso Not .IsBroken AndAlso .Kind <> TimeSlot.SlotCategory.KeyItem Then
                        If intTarget = intIndex Then
                            lngSerial = .Serial
                            Exit For
                        End If
                        intIndex += 1
                    End If
                End With
            Next
        End If
        Return lngSerial
    End Function

    ''' <summary>
    ''' Lowest serial from 1 to 200 not yet in clHavingItems, so serials of removed items are
    ''' reused; returns 0 when all 200 are in use.
    ''' </summary>
    Private Function NewItemSerial() As Integer
        Dim lngSerial As Integer = 0
        Dim FLGFound As Boolean
        For IDX As Integer = 1 To 200
            FLGFound = False
            For Each item As Combatant In clHavingItems
                With item
                    If .Serial = IDX Then
                        FLGFound = True
                        Exit For
                    End If
                End With
            Next
            If Not FLGFound Then
                lngSerial = IDX
                Exit For
            End If
        Next
        Return lngSerial
    End Function

    ''' <summary>
    ''' Creates an item with a fresh serial, keyed "ID" &amp; serial; callers that give it straight
    ''' to the party follow with TakeItem.
    ''' </summary>
    Private Function AddItem(ByVal kind As TimeSlot.SlotCategory, ByVal lngItemID As Integer, ByVal intEnergy As Integer) As Integer
        Dim item As Combatant
        Dim lngSerial As Integer = NewItemSerial()
        item = New Combatant(lngSerial, kind, lngItemID, intEnergy)
        clHavingItems.Add(item, "ID" & CStr(lngSerial))
        Return lngSerial
    End Function

    ''' <summary>
    ''' Sets the item id and energy for a generated item. Equipment, treasure and material draw an
    ''' id matching the cave rank; disk stones draw id 1–29, which is also their DiskStoneEffect
    ''' value; a key item keeps the id passed in. Energy is a random range per equipment kind
    ''' (armour 6–18, helmet 4–17, shield 8–14, weapon 6–15), 5 for stones, 1 for books and the
    ''' master weight for key items, treasure and material.
    ''' </summary>
    Private Sub RollItem(ByVal kind As TimeSlot.SlotCategory, ByRef lngItemID As Integer, ByRef intEnergy As Integer)
        Dim cfgItem As ShipRecord
        Select Case kind
            Case TimeSlot.SlotCategory.Armor
                lngItemID = GameData.Player.PickMatchingId(cfgCave.Rank, kind)
                cfgItem = GameData.Index.GetItem(lngItemID)
                intEnergy = Calc.RandomBetween(6, 18)
            Case TimeSlot.SlotCategory.DiskStone
                intEnergy = 5
                lngItemID = Calc.RandomBetween(1, 29)
            Case TimeSlot.SlotCategory.Helmet
                lngItemID = GameData.Player.PickMatchingId(cfgCave.Rank, kind)
                cfgItem = GameData.Index.GetItem(lngItemID)
                intEnergy = Calc.RandomBetween(4, 17)
            Case TimeSlot.SlotCategory.Shield
                lngItemID = GameData.Player.PickMatchingId(cfgCave.Rank, kind)
                cfgItem = GameData.Index.GetItem(lngItemID)
                intEnergy = Calc.RandomBetween(8, 14)
            Case TimeSlot.SlotCategory.SecretBook
                intEnergy = 1
            Case TimeSlot.SlotCategory.Weapon
                lngItemID = GameData.Player.PickMatchingId(cfgCave.Rank, kind)
                cfgItem = GameData.Index.GetItem(lngItemID)
                intEnergy = Calc.RandomBetween(6, 15)
            Case TimeSlot.SlotCategory.KeyItem
                cfgItem = GameData.Index.GetItem(lngItemID)
                intEnergy = cfgItem.Weight
            Case TimeSlot.SlotCategory.Treasure
                lngItemID = GameData.Player.PickMatchingId(cfgCave.Rank, kind)
                cfgItem = GameData.Index.GetItem(lngItemID)
                intEnergy = cfgItem.Weight
            Case TimeSlot.SlotCategory.Material
                lngItemID = GameData.Player.PickMatchingId(cfgCave.Rank, kind)
                cfgItem = GameData.Index.GetItem(lngItemID)
                intEnergy = cfgItem.Weight
        End Select
    End Sub

    ''' <summary>
    ''' Rolls affixes for new weapons, armour, helmets and shields. The count is 0 on a roll of
    ''' 1–10, the full SlotCount on 11–35 and a random 1..SlotCount otherwise. The first affix is
    ''' drawn 70/30 from the good and bad lists; each later one repeats it with 35% chance or else
    ''' takes any kind uniformly, 1–9 for weapons and 1–6 for the rest. The good lists match the
    ''' plus signs in GetAffixBonus, e.g. weapon kinds 1, 3, 4 and 7 raise attack or price, lower
    ''' weight or raise accuracy.
    ''' </summary>
    Private Sub RollAffixes(ByVal kind As TimeSlot.SlotCategory, ByVal lngSerial As Integer, ByVal lngItemID As Integer)
        ' Which of the four element affixes an armour piece already has, so each element appears
        ' at most once.
        Dim FLGUsed(3) As Boolean
        Dim intBad() As Integer
        Dim intLast As Integer = 0
        Dim intCount As Integer
        Dim intAffix As Integer
        Dim intGood() As Integer
        Dim cfgItem As ShipRecord
        Dim intElement As Integer
        Dim intRoll As Integer
        Select Case kind
            Case TimeSlot.SlotCategory.Weapon
                intGood = New Integer() {1, 3, 4, 7, 9}
                intBad = New Integer() {2, 5, 6, 8}
                cfgItem = GameData.Index.GetItem(lngItemID)
                intRoll = Calc.RandomBetween(1, 100)
                If intRoll <= 10 Then
                    intCount = 0
                ElseIf intRoll <= 35 Then
                    intCount = cfgItem.SlotCount
                Else
                    intCount = Calc.RandomBetween(1, cfgItem.SlotCount)
                End If
                If intCount > 0 Then
                    For IDX As Integer = 1 To intCount
                        If intLast > 0 Then
                            If Calc.RandomBetween(1, 100) <= 35 Then
                                intAffix = intLast
                            Else
                                intAffix = Calc.RandomBetween(1, 9)
                            End If
                        Else
                            If Calc.RandomBetween(1, 100) <= 70 Then
                                intAffix = intGood(Calc.RandomBetween(0, intGood.Length - 1))
                            Else
                                intAffix = intBad(Calc.RandomBetween(0, intBad.Length - 1))
                            End If
                            ' intLast is only set on this branch, so later repeats copy the first
                            ' affix, not the most recent one.
                            intLast = intAffix
                        End If
                        AddAffix(lngSerial, intAffix)
                    Next
                End If
            Case TimeSlot.SlotCategory.Armor
                intGood = New Integer() {1, 4, 5}
                intBad = New Integer() {2, 3, 6}
                cfgItem = GameData.Index.GetItem(lngItemID)
                intRoll = Calc.RandomBetween(1, 100)
                If intRoll <= 10 Then
                    intCount = 0
                ElseIf intRoll <= 35 Then
                    intCount = cfgItem.SlotCount
                Else
                    intCount = Calc.RandomBetween(1, cfgItem.SlotCount)
                End If
                If intCount > 0 Then
                    For IDX As Integer = 1 To intCount
                        ' Armour only: a 5% roll gives element kind 7–10, or a plain kind 1–6 if
                        ' that element is already on the piece. Setting intLast to 0 makes the
                        ' next affix a fresh good/bad draw.
                        If Calc.RandomBetween(1, 100) <= 5 Then
                            intElement = Calc.RandomBetween(0, 3)
                            If Not FLGUsed(intElement) Then
                                intAffix = 7 + intElement
                                FLGUsed(intElement) = True
                            Else
                                intAffix = Calc.RandomBetween(1, 6)
                            End If
                            intLast = 0
                        ElseIf intLast > 0 Then
                            If Calc.RandomBetween(1, 100) <= 35 Then
                                intAffix = intLast
                            Else
                                intAffix = Calc.RandomBetween(1, 6)
                            End If
                        Else
                            If Calc.RandomBetween(1, 100) <= 70 Then
                                intAffix = intGood(Calc.RandomBetween(0, intGood.Length - 1))
                            Else
                                intAffix = intBad(Calc.RandomBetween(0, intBad.Length - 1))
                            End If
                            intLast = intAffix
                        End If
                        AddAffix(lngSerial, intAffix)
                    Next
                End If
            Case TimeSlot.SlotCategory.Helmet
                intGood = New Integer() {1, 4, 5}
                intBad = New Integer() {2, 3, 6}
                cfgItem = GameData.Index.GetItem(lngItemID)
                intRoll = Calc.RandomBetween(1, 100)
                If intRoll <= 10 Then
                    intCount = 0
                ElseIf intRoll <= 35 Then
                    intCount = cfgItem.SlotCount
                Else
                    intCount = Calc.RandomBetween(1, cfgItem.SlotCount)
                End If
                If intCount > 0 Then
                    For IDX As Integer = 1 To intCount
                        If intLast > 0 Then
                            If Calc.RandomBetween(1, 100) <= 35 Then
                                intAffix = intLast
                            Else
                                intAffix = Calc.RandomBetween(1, 6)
                            End If
                        Else
                            If Calc.RandomBetween(1, 100) <= 70 Then
                                intAffix = intGood(Calc.RandomBetween(0, intGood.Length - 1))
                            Else
                                intAffix = intBad(Calc.RandomBetween(0, intBad.Length - 1))
                            End If
                            intLast = intAffix
                        End If
                        AddAffix(lngSerial, intAffix)
                    Next
                End If
            ' Shields are category 12 in GetAffixBonus, whose table makes 2, 3 and 5 lighter,
            ' pricier and stronger, hence this good list.
            Case TimeSlot.SlotCategory.Shield
                intGood = New Integer() {2, 3, 5}
                intBad = New Integer() {1, 4, 6}
                cfgItem = GameData.Index.GetItem(lngItemID)
                intRoll = Calc.RandomBetween(1, 100)
                If intRoll <= 10 Then
                    intCount = 0
                ElseIf intRoll <= 35 Then
                    intCount = cfgItem.SlotCount
                Else
                    intCount = Calc.RandomBetween(1, cfgItem.SlotCount)
                End If
                If intCount > 0 Then
                    For IDX As Integer = 1 To intCount
                        If intLast > 0 Then
                            If Calc.RandomBetween(1, 100) <= 35 Then
                                intAffix = intLast
                            Else
                                intAffix = Calc.RandomBetween(1, 6)
                            End If
                        Else
                            If Calc.RandomBetween(1, 100) <= 70 Then
                                intAffix = intGood(Calc.RandomBetween(0, intGood.Length - 1))
                            Else
                                intAffix = intBad(Calc.RandomBetween(0, intBad.Length - 1))
                            End If
                            intLast = intAffix
                        End If
                        AddAffix(lngSerial, intAffix)
                    Next
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Generates intCount items for one placement mode, registers each with its affixes and returns
    ''' rows of serial and kind keyed "ID" &amp; serial for the map. Floor mode draws
    ''' RandomBetween(1,100) Mod 9: 0 and 3 give one of four foods, 1 and 8 a disk stone, 2
    ''' material, 4–7 helmet, weapon, shield and armour. Chest mode draws Mod 8 over treasure (0 and
    ''' 7), armour, disk stone, shield, weapon, secret book and helmet.
    ''' </summary>
    Private Function MakeItemList(ByVal mode As TimeSlot.SlotMode, ByVal intCount As Integer) As Collection
        Dim lngItemID As Integer
        Dim kind As TimeSlot.SlotCategory
        Dim intEnergy As Integer
        Dim rw As Row
        Dim clList As New Collection
        Dim FLGKeyItem As Boolean = False
        Dim lngKeyItem As Integer
        For IDX As Integer = 0 To intCount - 1
            If mode = TimeSlot.SlotMode.アイテム Then
                Select Case Calc.RandomBetween(1, 100) Mod 9
                    Case 0, 3
                        Select Case Calc.RandomBetween(0, 3)
                            Case 0
                                kind = TimeSlot.SlotCategory.Meat
                            Case 1
                                kind = TimeSlot.SlotCategory.Herb
                            Case 2
                                kind = TimeSlot.SlotCategory.Fruit
                            Case 3
                                kind = TimeSlot.SlotCategory.Medicine
                        End Select
                    Case 2
                        kind = TimeSlot.SlotCategory.Material
                    Case 4
                        kind = TimeSlot.SlotCategory.Helmet
                    Case 5
                        kind = TimeSlot.SlotCategory.Weapon
                    Case 6
                        kind = TimeSlot.SlotCategory.Shield
                    Case 7
                        kind = TimeSlot.SlotCategory.Armor
                    Case 1, 8
                        kind = TimeSlot.SlotCategory.DiskStone
                End Select
            ElseIf mode = TimeSlot.SlotMode.宝箱 Then
                ' Only the first chest is checked, so at most one key item is placed per floor,
                ' and only when the player lacks that entry; lngItemID is set here because
                ' RollItem keeps the passed id for key items.
                If IDX = 0 AndAlso GameData.Text.HasTargetInArea(cfgCave.Id) Then
                    lngKeyItem = GameData.Text.GetTargetItemInArea(cfgCave.Id)
                    If lngKeyItem > 0 AndAlso Not GameData.Player.HasItemEntry(lngKeyItem) Then
                        kind = TimeSlot.SlotCategory.KeyItem
                        lngItemID = lngKeyItem
                        FLGKeyItem = True
                    End If
                End If
                If Not FLGKeyItem Then
                    Select Case Calc.RandomBetween(1, 100) Mod 8
                        Case 0
                            kind = TimeSlot.SlotCategory.Treasure
                        Case 1
                            kind = TimeSlot.SlotCategory.Armor
                        Case 2
                            kind = TimeSlot.SlotCategory.DiskStone
                        Case 3
                            kind = TimeSlot.SlotCategory.Shield
                        Case 4
                            kind = TimeSlot.SlotCategory.Weapon
                        Case 5
                            kind = TimeSlot.SlotCategory.SecretBook
                        Case 6
                            kind = TimeSlot.SlotCategory.Helmet
                        Case 7
                            kind = TimeSlot.SlotCategory.Treasure
                    End Select
                End If
                ' Reset on each pass so later chests fall back to random kinds.
                FLGKeyItem = False
            Else
                FLGKeyItem = False
            End If

            RollItem(kind, lngItemID, intEnergy)
            rw = New Row(1)
            rw.SetCell(0, CStr(AddItem(kind, lngItemID, intEnergy)))
            rw.SetCell(1, CStr(CInt(kind)))
            clList.Add(rw, "ID" & rw.Cell(0))
            ' Affixes are rolled after AddItem because they are linked to the item by its new
            ' serial.
            RollAffixes(kind, CInt(rw.Cell(0)), lngItemID)
            rw = Nothing
        Next
        Return clList
    End Function

    ''' <summary>
    ''' Fills clFieldMonster with Width\2 to Width groups drawn from master monsters of the cave's
    ''' rank and returns the group count. Each group places 1–6 monsters, 1–4 at rank 5, on distinct
    ''' positions from a shuffled 0–5 sequence, with serials running on across groups. At rank 5 a
    ''' group of exactly one monster gets id 8–10 at position 1. Labels count repeats of one pick
    ''' within a group, so the second of a type is B.
    ''' </summary>
    Private Function MakeMonsters() As Integer
        Dim intMonster() As Integer
        Dim intUsed() As Integer
        Dim mon As Unit
        Dim intGroups As Integer = Calc.RandomBetween(cfgCave.Width \ 2, cfgCave.Width)
        Dim intSerial As Integer
        Dim intCount As Integer = 0
        Dim clMonsterList As Collection = GameData.Index.GetCaveMonsters()
        Dim intPattern() As Integer
        Dim intLast As Integer
        Dim intPick As Integer
        Dim intPos As Integer
        Dim lngMonsterID As Integer
        ' Two passes: the first counts matching monsters to size the arrays, the second fills
        ' intMonster with their ids.
        For Each rec As WideRecord In clMonsterList
            With rec
                If .Rank = cfgCave.Rank Then
                    intCount += 1
                End If
            End With
        Next
        ReDim intMonster(intCount - 1)
        ReDim intUsed(intCount - 1)
        intSerial = 0
        For Each rec As WideRecord In clMonsterList
            With rec
                If .Rank = cfgCave.Rank Then
                    intMonster(intSerial) = .Id
                    intSerial += 1
                End If
            End With
        Next

        intSerial = 1
        For intGroup As Integer = 1 To intGroups
            intPattern = Calc.Shuffle(Calc.Sequence(0, 5), Calc.RandomBetween(1, 10000000))
            intLast = Calc.RandomBetween(0, 5)
            If cfgCave.Rank = 5 Then
                intLast = Calc.RandomBetween(0, 3)
            End If
            ' Repeat counts restart per group so labels start at A in every group.
            For IDX As Integer = 0 To intUsed.Length - 1
                intUsed(IDX) = 0
            Next
            For IDX As Integer = 0 To intLast
                intPick = Calc.RandomBetween(0, intMonster.Length - 1)
                lngMonsterID = intMonster(intPick)
                intPos = intPattern(IDX)
                intUsed(intPick) += 1
                If cfgCave.Rank = 5 AndAlso intLast = 0 Then
                    lngMonsterID = Calc.RandomBetween(8, 10)
                    intPos = 1
                End If
                mon = New Unit("ID" & CStr(intSerial), lngMonsterID)
                With mon
                    .GroupId = intGroup
                    .Position = intPos
                    .Serial = intSerial
                    .Label = String.Format("{0:c}", Chr(64 + intUsed(intPick)))
                End With
                clFieldMonster.Add(mon, "ID" & CStr(intSerial))
                intSerial += 1
            Next
        Next
        Return intGroups
    End Function

    ''' <summary>
    ''' Clears the curse on the item with this serial and returns the message to show; an uncursed
    ''' item is left alone, and a serial not present gives an empty string.
    ''' </summary>
    Private Function PurifyItem(ByVal lngSerial As Integer) As String
        Dim strResult As String = ""
        For Each item As Combatant In clHavingItems
            With item
                If .Serial = lngSerial Then
                    If .IsCursed Then
                        .ClearCursed()
                        strResult = GetCaveItemName(lngSerial) & "は浄化された"
                    Else
                        strResult = GetCaveItemName(lngSerial) & "に効果はなかった"
                    End If
                    Exit For
                End If
            End With
        Next
        Return strResult
    End Function

    ''' <summary>
    ''' Marks an item as carried; from then on it counts toward load, lists and escape rewards.
    ''' </summary>
    Private Sub TakeItem(ByVal lngSerial As Integer)
        For Each item As Combatant In clHavingItems
            With item
                If .Serial = lngSerial Then
                    .MarkTaken()
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Deletes an item and all its affix rows by key, so its serial and effect ids become free for
    ''' reuse.
    ''' </summary>
    Private Sub RemoveItem(ByVal lngSerial As Integer)
        clHavingItems.Remove("ID" & CStr(lngSerial))
        For Each effect As CounterTrio In clItemEffects
            With effect
                If .ItemSerial = lngSerial Then
                    clItemEffects.Remove("ID" & CStr(.Id))
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Marks an item identified; for a disk stone the identification is also recorded per cave in
    ''' master data, which changes the name GetCaveItemName gives every stone of that id in this
    ''' cave.
    ''' </summary>
    Private Sub IdentifyItem(ByVal lngSerial As Integer)
        For Each item As Combatant In clHavingItems
            With item
                If .Serial = lngSerial Then
                    .MarkIdentified()
                    If .Kind = TimeSlot.SlotCategory.DiskStone Then
                        If Not GameData.Master.IsDiskStoneIdentified(cfgCave.Id, .ItemId) Then
                            GameData.Master.IdentifyDiskStone(cfgCave.Id, .ItemId)
                        End If
                    End If
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Clears the broken state on the item with this serial and returns the message to show; an
    ''' unbroken item is left alone.
    ''' </summary>
    Private Function RepairItem(ByVal lngSerial As Integer) As String
        Dim strResult As String = ""
        For Each item As Combatant In clHavingItems
            With item
                If .Serial = lngSerial Then
                    If .IsBroken Then
                        .ClearBroken()
                        strResult = GetCaveItemName(lngSerial) & "は再生された"
                    Else
                        strResult = GetCaveItemName(lngSerial) & "に効果はなかった"
                    End If
                    Exit For
                End If
            End With
        Next
        Return strResult
    End Function

    Private Sub BreakItem(ByVal lngSerial As Integer)
        For Each item As Combatant In clHavingItems
            With item
                If .Serial = lngSerial Then
                    .ApplyBreak()
                    Exit For
                End If
            End With
        Next
    End Sub

    Private Sub CurseItem(ByVal lngSerial As Integer)
        For Each item As Combatant In clHavingItems
            With item
                If .Serial = lngSerial Then
                    .ApplyCurse()
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Removes a random amount intMin..intMax of one food, capped at the stock, and returns how
    ''' much was lost; an empty stock loses nothing. Example: stock 3 and a roll of 7 lose 3.
    ''' </summary>
    Private Function LoseFood(ByVal kind As FoodKind, ByVal intMax As Integer, Optional ByVal intMin As Integer = 1) As Integer
        Dim intLost As Integer = 0
        If ca食料(CInt(kind) - 1).GetValue() > 0 Then
            intLost = Calc.RandomBetween(intMin, intMax)
            If intLost > ca食料(CInt(kind) - 1).GetValue() Then
                intLost = CInt(ca食料(CInt(kind) - 1).GetValue())
            End If
            ca食料(CInt(kind) - 1).Subtract(intLost)
        End If
        Return intLost
    End Function

    ''' <summary>
    ''' True when no member is alive, which also holds for an empty party.
    ''' </summary>
    Private Function IsPartyWiped() As Boolean
        Dim FLGWiped As Boolean = True
        For Each member As Colony In clMember
            If Not member.IsDead Then
                FLGWiped = False
                Exit For
            End If
        Next
        Return FLGWiped
    End Function

    ''' <summary>
    ''' Called by the owner when a battle or other outside step ends; clearing FLGWaiting releases
    ''' the wait loop in cCave_MonsterDefeated.
    ''' </summary>
    Public Sub EnableInput()
        Disp.Enabled = True
        Disp.BringToFront()
        FLGWaiting = False
    End Sub

    ''' <summary>
    ''' Fights one monster group: collects the group, raises BattleRequested and waits for
    ''' EnableInput, then redraws all slots. If anyone survived, each member with health above 0
    ''' gains defeated count × rank factor (1, 2, 4, 6, 10) experience, raised 25% for the Mimic
    ''' perk and again for the Practical trait, truncating each time. Example: 3 defeated at rank 3
    ''' give 12, and with both bonuses 12 → 15 → 18. A wiped party ends the run unless FLGNoGameOver
    ''' is set.
    ''' </summary>
    Private Sub cCave_MonsterDefeated(ByVal intGroup As Integer, ByVal FLGNoGameOver As Boolean, ByVal FLGAsleep As Boolean) Handles cCave.MonsterDefeated
        Dim intDefeated As Integer
        Dim clMonster As New Collection
        Dim FLGFound As Boolean
        Dim strLevelUp As String
        Dim intExp As Integer
        Dim strMsg As String
        For Each mon As Unit In clFieldMonster
            With mon
                If .GroupId = intGroup Then
                    clMonster.Add(mon, "ID" & CStr(.Serial))
                End If
            End With
        Next

        FLGFound = False
        ' If no monster of the group stands in positions 0–2, all are moved 3 down so the back row
        ' becomes the front row.
        For IDX As Integer = 0 To 2
            For Each mon As Unit In clMonster
                With mon
                    If .Position = IDX Then
                        FLGFound = True
                        Exit For
                    End If
                End With
            Next
        Next
        If Not FLGFound Then
            For Each mon As Unit In clMonster
                With mon
                    .Position -= 3
                End With
            Next
        End If

        Disp.Enabled = False
        FLGWaiting = True
        ' Both collections go ByRef to the handler, which changes health in place; the results
        ' below are read from these same objects.
        RaiseEvent BattleRequested(clMember, clMonster, FLGAsleep)
        Do
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Loop While FLGWaiting

        GameData.Books.Play("探検")
        For IDX As Integer = 0 To 5
            DrawMember(IDX)
        Next

        If Not IsPartyWiped() Then
            ' Tells the map that play goes on; with FLGNoGameOver and a wiped party it is told
            ' False instead.
            cCave.SetTurnContinues(True)
            For Each mon As Unit In clMonster
                With mon
                    If .Health <= 0 Then
                        intDefeated += 1
                    End If
                End With
            Next
            If intDefeated > 0 Then
                Select Case cfgCave.Rank
                    Case 1
                        intDefeated = intDefeated * 1
                    Case 2
                        intDefeated = intDefeated * 2
                    Case 3
                        intDefeated = intDefeated * 4
                    Case 4
                        intDefeated = intDefeated * 6
                    Case 5
                        intDefeated = intDefeated * 10
                End Select
                strLevelUp = ""
                For Each member As Colony In clMember
                    With member
                        If .Health > 0 Then
                            intExp = intDefeated
                            If GameData.Progress.HasPerk(.CrewId, PartyRoster.CombatPerk.Mimic) Then
                                intExp = CInt(Fix(intExp * 1.25))
                            End If
                            If .CombatTrait = PartyRoster.Trait.Practical Then
                                intExp = CInt(Fix(intExp * 1.25))
                            End If
                            strMsg = GameData.Progress.GainExperience(.CrewId, intExp)
                            If strMsg <> "" Then
                                strLevelUp = Calc.AppendLine(strLevelUp, strMsg)
                                ' Max health is read again after a level-up because vitality may
                                ' have risen.
                                .MaxHealth = GameData.Progress.GetStatValue(.CrewId, StatBlock.SlotKey.Vitality)
                                DrawMember(.Position)
                            End If
                        End If
                    End With
                Next
                If strLevelUp <> "" Then
                    GameData.Books.Play("レベルアップ")
                    ShowConfirm(strLevelUp, False, True)
                End If
                DrawLoad()
            End If
        ElseIf Not FLGNoGameOver Then
            PartyWipedOut()
        Else
            cCave.SetTurnContinues(False)
        End If
    End Sub

    Private Sub cCave_IdleTurnPassed() Handles cCave.IdleTurnPassed
        ' The map's idle-turn event ends the run the same way as a wipe.
        PartyWipedOut()
    End Sub

    ''' <summary>
    ''' Handles a pickup from the map. Food only raises its counter; the cast to FoodKind and the
    ''' index CInt(kind) − 1 need the four food categories to share values 1–4 with FoodKind. Any
    ''' other known kind is marked taken and identified at once if a living member has the matching
    ''' skill: 33 armour, 34 shield or helmet, 35 disk stone or material, 37–40 by weapon category.
    ''' The map then shows the pickup message.
    ''' </summary>
    Private Sub cCave_ItemPicked(ByVal kind As TimeSlot.SlotCategory, ByVal lngSerial As Integer) Handles cCave.ItemPicked
        Dim FLGEquip As Boolean
        Dim strName As String = ""
        Dim FLGSkill As Boolean
        Dim cfgItem As ShipRecord
        FLGEquip = False
        Select Case kind
            Case TimeSlot.SlotCategory.Medicine, TimeSlot.SlotCategory.Meat, TimeSlot.SlotCategory.Fruit, TimeSlot.SlotCategory.Herb
                strName = GetFoodName(CType(kind, FoodKind))
                ca食料(CInt(kind) - 1).AddValue(1)
                DrawFood(CType(kind, FoodKind))
            Case TimeSlot.SlotCategory.Armor
                strName = GetCaveItemName(lngSerial)
                FLGEquip = True
            Case TimeSlot.SlotCategory.DiskStone
                strName = GetCaveItemName(lngSerial)
                FLGEquip = True
            Case TimeSlot.SlotCategory.KeyItem
                strName = GetCaveItemName(lngSerial)
                FLGEquip = True
            Case TimeSlot.SlotCategory.Shield
                strName = GetCaveItemName(lngSerial)
                FLGEquip = True
            Case TimeSlot.SlotCategory.SecretBook
                strName = GetCaveItemName(lngSerial)
                FLGEquip = True
            Case TimeSlot.SlotCategory.Weapon
                strName = GetCaveItemName(lngSerial)
                FLGEquip = True
            Case TimeSlot.SlotCategory.Helmet
                strName = GetCaveItemName(lngSerial)
                FLGEquip = True
            Case TimeSlot.SlotCategory.Treasure
                strName = GetCaveItemName(lngSerial)
                FLGEquip = True
            Case TimeSlot.SlotCategory.Material
                strName = GetCaveItemName(lngSerial)
                FLGEquip = True
            Case Else
                strName = "不明"
        End Select

        If FLGEquip Then
            TakeItem(lngSerial)
            FLGSkill = False
            ' FLGSkill is overwritten per member and the loop stops at the first True, so one
            ' skilled member is enough; treasure, books and key items have no case and are never
            ' identified here.
            For Each member As Colony In clMember
                With member
                    If Not .IsDead Then
                        Select Case kind
                            Case TimeSlot.SlotCategory.Armor
                                FLGSkill = GameData.Progress.HasLearnedSkill(.CrewId, 33)
                            Case TimeSlot.SlotCategory.Shield, TimeSlot.SlotCategory.Helmet
                                FLGSkill = GameData.Progress.HasLearnedSkill(.CrewId, 34)
                            Case TimeSlot.SlotCategory.DiskStone, TimeSlot.SlotCategory.Material
                                FLGSkill = GameData.Progress.HasLearnedSkill(.CrewId, 35)
                            Case TimeSlot.SlotCategory.Weapon
                                cfgItem = GameData.Index.GetItem(GetItemValue(lngSerial, Combatant.CombatValue.ItemId))
                                Select Case cfgItem.Category
                                    Case 3, 4
                                        FLGSkill = GameData.Progress.HasLearnedSkill(.CrewId, 37)
                                    Case 1, 2
                                        FLGSkill = GameData.Progress.HasLearnedSkill(.CrewId, 38)
                                    Case 7, 8
                                        FLGSkill = GameData.Progress.HasLearnedSkill(.CrewId, 39)
                                    Case 5, 6
                                        FLGSkill = GameData.Progress.HasLearnedSkill(.CrewId, 40)
                                End Select
                        End Select
                        If FLGSkill Then Exit For
                    End If
                End With
            Next
            If FLGSkill Then
                IdentifyItem(lngSerial)
                ' Stone names change with identification, so the name is read again for the
                ' message.
                If kind = TimeSlot.SlotCategory.DiskStone Then
                    strName = GetCaveItemName(lngSerial)
                End If
            End If
            cCave.ShowItemMessage(strName & "を拾った" & GetAffixText(lngSerial), kind)
        Else
            cCave.ShowItemMessage(strName & "を拾った", kind)
        End If
        ' Load and stone count are redrawn after every pickup, food included.
        DrawLoad()
        DrawDiskCount()
    End Sub

    ''' <summary>
    ''' Ends the run successfully. Carried treasure is sold for gold: full price, 75% if cursed, 50%
    ''' if broken, with the curse checked first, so a cursed treasure worth 200 adds 150. Intact
    ''' secret books are counted, and every other carried item except disk stones goes with its
    ''' affix rows to CaveCleared; stones never leave the cave. The summary dialog blocks until
    ''' closed, then money and books are credited and the event is raised.
    ''' </summary>
    Private Sub EscapeCave()
        Dim clItem As New Collection
        Dim clEffect As New Collection
        Disp.Enabled = False
        Dim lngGold As Integer
        Dim intBooks As Integer = 0
        Dim cfgItem As ShipRecord
        lngGold = 0
        For Each item As Combatant In clHavingItems
            With item
                If .IsTaken AndAlso .Kind <> TimeSlot.SlotCategory.DiskStone Then
                    Select Case .Kind
                        Case TimeSlot.SlotCategory.Treasure
                            cfgItem = GameData.Index.GetItem(.ItemId)
                            If .IsCursed Then
                                lngGold = CInt(lngGold + cfgItem.BasePrice * 0.75)
                            ElseIf .IsBroken Then
                                lngGold = CInt(lngGold + cfgItem.BasePrice * 0.5)
                            Else
                                lngGold += cfgItem.BasePrice
                            End If
                        Case TimeSlot.SlotCategory.SecretBook
                            If Not .IsBroken AndAlso Not .IsCursed Then
                                intBooks += 1
                            End If
                        Case Else
                            clItem.Add(item, "ID" & CStr(.Serial))
                            For Each effect As CounterTrio In clItemEffects
                                If effect.ItemSerial = .Serial Then
                                    clEffect.Add(effect, "ID" & CStr(effect.Id))
                                End If
                            Next
                    End Select
                End If
            End With
        Next
        Me.ShowConfirm("洞窟から脱出しました" & vbCrLf & vbCrLf & "秘技書" & CStr(intBooks) & "冊入手" & vbCrLf & vbCrLf & "売却アイテム" & CStr(lngGold) & "エニス", False, False)
        GameData.Text.AddMoney(lngGold)
        GameData.Player.AddSecretBooks(intBooks)
        RaiseEvent CaveCleared(cfgCave.Id, clItem, clEffect)
    End Sub

    Private Sub cCave_StairsUsed() Handles cCave.StairsUsed
        EscapeCave()
    End Sub

    ''' <summary>
    ''' Map actions set FLGBusy so the mouse handlers ignore drags and clicks until ActionFinished.
    ''' </summary>
    Private Sub cCave_ActionStarted() Handles cCave.ActionStarted
        FLGBusy = True
        Disp.Enabled = False
        RaiseEvent BusyStarted()
    End Sub

    ''' <summary>
    ''' Per-turn upkeep after the map moves the party: a wiped party ends the run, otherwise hunger
    ''' is applied and the party checked again, since hunger can finish it. The weakness countdown
    ''' drops on every call, even after a wipe.
    ''' </summary>
    Private Sub cCave_ExplorationChanged(ByVal FLGRest As Boolean) Handles cCave.ExplorationChanged
        If IsPartyWiped() Then
            PartyWipedOut()
        Else
            PassTurn(FLGRest)
            If IsPartyWiped() Then
                PartyWipedOut()
            End If
        End If
        If caWeakTurns.GetValue() > 0 Then
            caWeakTurns.Subtract(1)
        End If
    End Sub

    ''' <summary>
    ''' Resolves a trap the party stepped on. The trigger chance is level × 20 − 10 percent, halved
    ''' for careful movement: level 3 gives 50%, or 25% careful. Damage traps roll a per-member hit
    ''' chance shifted by diet trait and skipped by resistance 1 for fire, 2 for water drop, 3 for
    ''' tornado and 4 for landmine. Last, the cell may be revealed: on a one-in-three roll, or
    ''' always for landmine and confusion.
    ''' </summary>
    Private Sub cCave_TrapTriggered(ByVal intRow As Integer, ByVal intCol As Integer, ByVal trap As DungeonMap.TrapKind, ByVal FLGCareful As Boolean) Handles cCave.TrapTriggered
        Dim strComment As String
        Dim FLGShowCell As Boolean = False
        Dim strMessage As String = ""
        Dim intDamage As Integer
        Dim intHit As Integer
        Dim lngTarget As Integer
        Dim intLost As Integer
        strComment = ""
        Dim intRate As Integer = CInt(caTrapLevel.GetValue() * 20 - 10)
        If FLGCareful Then
            intRate = CInt(intRate / 2)
        End If

        If intRate >= Calc.RandomBetween(1, 100) Then
            cCave.PlayTrapAnimation(trap)
            Select Case trap
                ' These three are carried out by the map itself.
                Case DungeonMap.TrapKind.Teleport, DungeonMap.TrapKind.Sleep, DungeonMap.TrapKind.Confusion
                    cCave.RunTrapEffect(trap)
                Case DungeonMap.TrapKind.Fire
                    For Each member As Colony In clMember
                        With member
                            If Not .IsDead Then
                                intHit = Calc.RandomBetween(20, 30)
                                If .DietTrait = PartyRoster.Trait.LightEater Then
                                    intHit -= 15
                                ElseIf .DietTrait = PartyRoster.Trait.Glutton Then
                                    intHit += 15
                                End If
                                If GameData.Player.OwnerHasResistance(.CrewId, 1) Then
                                    strComment = Calc.AppendLine(strComment, GameData.Progress.GetCrewName(.CrewId) & "には効かなかった")
                                ElseIf intHit >= Calc.RandomBetween(1, 100) Then
                                    ' Fire damage is a sixth to a third of max health: 120 max
                                    ' health gives 20–40.
                                    intDamage = Calc.RandomBetween(.MaxHealth \ 6, .MaxHealth \ 3)
                                    .TakeDamage(intDamage)
                                    DrawMember(.Position)
                                    strComment = Calc.AppendLine(strComment, GameData.Progress.GetCrewName(.CrewId) & "は" & CStr(intDamage) & "のダメージ")
                                Else
                                    strComment = Calc.AppendLine(strComment, GameData.Progress.GetCrewName(.CrewId) & "は避けた")
                                End If
                            End If
                        End With
                    Next
                Case DungeonMap.TrapKind.Landmine
                    For Each member As Colony In clMember
                        With member
                            If Not .IsDead Then
                                intHit = Calc.RandomBetween(25, 40)
                                If .DietTrait = PartyRoster.Trait.LightEater Then
                                    intHit -= 15
                                    ' Only the light-eater branch has a floor, so a landmine
                                    ' fraction never drops below 10% for those members.
                                    If intHit < 10 Then intHit = 10
                                ElseIf .DietTrait = PartyRoster.Trait.Glutton Then
                                    intHit += 10
                                End If
                                ' Landmine damage scales with current health, not max: at 30% a
                                ' member with 200 health takes 60.
                                intDamage = CInt(Fix(.Health * (intHit / 100)))
                                If GameData.Player.OwnerHasResistance(.CrewId, 4) Then
                                    strComment = Calc.AppendLine(strComment, GameData.Progress.GetCrewName(.CrewId) & "には効かなかった")
                                Else
                                    .TakeDamage(intDamage)
                                    DrawMember(.Position)
                                    strComment = Calc.AppendLine(strComment, GameData.Progress.GetCrewName(.CrewId) & "は" & CStr(intDamage) & "のダメージ")
                                End If
                            End If
                        End With
                    Next
                    lngTarget = PickRandomItem()
                    ' After the blast an eligible item breaks on a roll of 50 or more.
                    If lngTarget > 0 AndAlso Calc.RandomBetween(1, 100) >= 50 Then
                        BreakItem(lngTarget)
                        strMessage = GetCaveItemName(lngTarget) & "が壊れた"
                    End If
                Case DungeonMap.TrapKind.Curse
                    lngTarget = PickRandomItem()
                    If lngTarget > 0 Then
                        CurseItem(lngTarget)
                        strMessage = GetCaveItemName(lngTarget) & "が呪われた"
                    End If
                Case DungeonMap.TrapKind.Weakness
                    ' Weakness neither stacks nor refreshes while already active.
                    If caWeakTurns.GetValue() = 0 Then
                        caWeakTurns.SetValue(Calc.RandomBetween(4, 10))
                        strMessage = "衰弱状態になった"
                    End If
                Case DungeonMap.TrapKind.RollingStone
                    lngTarget = PickRandomItem()
                    If lngTarget > 0 Then
                        BreakItem(lngTarget)
                        strMessage = GetCaveItemName(lngTarget) & "が壊れた"
                    End If
                Case DungeonMap.TrapKind.Tornado
                    For Each member As Colony In clMember
                        With member
                            If Not .IsDead Then
                                intHit = Calc.RandomBetween(20, 35)
                                If .DietTrait = PartyRoster.Trait.LightEater Then
                                    intHit -= 15
                                ElseIf .DietTrait = PartyRoster.Trait.Glutton Then
                                    intHit += 15
                                End If
                                If GameData.Player.OwnerHasResistance(.CrewId, 3) Then
                                    strComment = Calc.AppendLine(strComment, GameData.Progress.GetCrewName(.CrewId) & "には効かなかった")
                                ElseIf intHit >= Calc.RandomBetween(1, 100) Then
                                    intDamage = Calc.RandomBetween(30, 50)
                                    .TakeDamage(intDamage)
                                    DrawMember(.Position)
                                    strComment = Calc.AppendLine(strComment, GameData.Progress.GetCrewName(.CrewId) & "は" & CStr(intDamage) & "のダメージ")
                                Else
                                    strComment = Calc.AppendLine(strComment, GameData.Progress.GetCrewName(.CrewId) & "は避けた")
                                End If
                            End If
                        End With
                    Next
                Case DungeonMap.TrapKind.WaterDrop
                    For Each member As Colony In clMember
                        With member
                            If Not .IsDead Then
                                intHit = Calc.RandomBetween(20, 40)
                                If .DietTrait = PartyRoster.Trait.LightEater Then
                                    intHit -= 15
                                ElseIf .DietTrait = PartyRoster.Trait.Glutton Then
                                    intHit += 15
                                End If
                                If GameData.Player.OwnerHasResistance(.CrewId, 2) Then
                                    strComment = Calc.AppendLine(strComment, GameData.Progress.GetCrewName(.CrewId) & "には効かなかった")
                                ElseIf intHit >= Calc.RandomBetween(1, 100) Then
                                    intDamage = Calc.RandomBetween(5, 20)
                                    .TakeDamage(intDamage)
                                    DrawMember(.Position)
                                    strComment = Calc.AppendLine(strComment, GameData.Progress.GetCrewName(.CrewId) & "は" & CStr(intDamage) & "のダメージ")
                                Else
                                    strComment = Calc.AppendLine(strComment, GameData.Progress.GetCrewName(.CrewId) & "は避けた")
                                End If
                            End If
                        End With
                    Next
                    ' The water trap also washes away one food kind chosen at random: up to 5
                    ' meat, or up to 10 of the others.
                    Select Case Calc.RandomBetween(1, 100) Mod 4
                        Case 0
                            intLost = LoseFood(FoodKind.Meat, 5, 1)
                            If intLost > 0 Then
                                strMessage = "肉" & CStr(intLost) & "個を失った"
                                DrawFood(FoodKind.Meat)
                            End If
                        Case 1
                            intLost = LoseFood(FoodKind.Fruit, 10, 1)
                            If intLost > 0 Then
                                strMessage = "果物" & CStr(intLost) & "個を失った"
                                DrawFood(FoodKind.Fruit)
                            End If
                        Case 2
                            intLost = LoseFood(FoodKind.Herb, 10, 1)
                            If intLost > 0 Then
                                strMessage = "薬草" & CStr(intLost) & "個を失った"
                                DrawFood(FoodKind.Herb)
                            End If
                        Case 3
                            intLost = LoseFood(FoodKind.Medicine, 10, 1)
                            If intLost > 0 Then
                                strMessage = "薬" & CStr(intLost) & "個を失った"
                                DrawFood(FoodKind.Medicine)
                            End If
                    End Select
            End Select
            ' If the damage wiped the party, the message and the cell result are skipped.
            If strComment <> "" Then
                If IsPartyWiped() Then
                    Exit Sub
                End If
            End If
            If strMessage <> "" Then
                cCave.ShowMessage(strMessage)
            End If
        Else
            cCave.ShowMessage(cCave.GetTrapName(trap) & "を避けた")
        End If

        If Calc.RandomBetween(1, 100) Mod 3 = 0 Then
            FLGShowCell = True
        Else
            Select Case trap
                Case DungeonMap.TrapKind.Landmine, DungeonMap.TrapKind.Confusion
                    FLGShowCell = True
            End Select
        End If
        cCave.ShowCellResult(intRow, intCol, FLGShowCell, "", strComment)
    End Sub

    Private Sub cCave_ActionFinished() Handles cCave.ActionFinished
        FLGBusy = False
        Disp.Enabled = True
        RaiseEvent BusyEnded()
    End Sub

    ''' <summary>
    ''' Shows the wipe message on the map, waits for an empty confirm dialog to be closed, then
    ''' raises PartyWiped; Disp stays disabled.
    ''' </summary>
    Private Sub PartyWipedOut()
        Disp.Enabled = False
        cCave.ShowMessageAndRefresh("全滅しました")
        ShowConfirm("", False, False)
        RaiseEvent PartyWiped(cfgCave.Id)
    End Sub

    ''' <summary>
    ''' Starts a run. Per-run collections and weakness are cleared first, then the cave definition
    ''' is read, because generation depends on it and on the emptied affix collection. Monsters,
    ''' lngFloorRows chests and lngFloorRows floor items go to the map, all slots and panels are
    ''' drawn, and Disp is enabled. clInput cells 0–3 give starting food counts in FoodKind order.
    ''' </summary>
    Public Sub LoadCave(ByVal clPartyMember As Collection, ByVal CaveID As Integer, ByVal clInput As Row)
        clHavingItems.Clear()
        clItemEffects.Clear()
        clDropItem.Clear()
        clFieldMonster.Clear()
        caWeakTurns.SetValue(0)

        GameData.Books.Play("探検")

        cfgCave = GameData.Index.GetCave(CaveID)

        lngFloorRows = cfgCave.Width
        lngFloorCols = cfgCave.Height
        clMember = clPartyMember

        With cCave
            ' Arguments run left to right, so monsters are made first and chest items take lower
            ' serials than floor items.
            .LoadFloor(lngFloorRows, lngFloorCols, MakeMonsters(), MakeItemList(TimeSlot.SlotMode.宝箱, lngFloorRows), MakeItemList(TimeSlot.SlotMode.アイテム, lngFloorRows))
        End With

        For IDX As Integer = 0 To 5
            DrawMember(IDX)
            pbMember(IDX).Refresh()
        Next

        For IDX As Integer = 0 To 3
            ca食料(IDX).SetValue(CInt(clInput.Cell(IDX)))
            DrawFood(CType(IDX + 1, FoodKind))
        Next

        DrawLoad()
        DrawDiskCount()
        With Disp
            .Enabled = True
            .BringToFront()
        End With
    End Sub

    ''' <summary>
    ''' Builds the screen on frmBase: the full-size Disp showing the panorama, the map on top of it
    ''' and the side menu as Disp's child controls. Each slot and food panel gets its own bitmap and
    ''' is tagged with its index for the mouse handlers. The trap radios start on level 3 to match
    ''' caTrapLevel, and the detail panel's background is captured last, after the radios and the
    ''' label are in place.
    ''' </summary>
    Public Sub New(ByVal frmBase As Form)
        MyBase.New()

        cMSGBase = frmBase
        Dim ImgBG As New Bitmap(1120, 630)
        Using gBG As Graphics = Graphics.FromImage(ImgBG)
            gBG.DrawImage(GameData.Images.GetImage("洞窟全景"), 0, 0, New Rectangle(0, 0, 1120, 630), GraphicsUnit.Pixel)
        End Using

        Disp = New PictureBox
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(1120, 630)
            .Image = ImgBG
            .Enabled = False
        End With
        frmBase.Controls.Add(Disp)

        cCave = New DungeonMap(Disp)

        Dim imgMember(5) As Bitmap
        For IDX As Integer = 0 To 5
            pbMember(IDX) = New PictureBox
            imgMember(IDX) = New Bitmap(180, 60)
            imgMember(IDX).SetResolution(96.012F, 96.012F)
            Using gMember As Graphics = Graphics.FromImage(imgMember(IDX))
                gMember.DrawImage(GameData.Images.GetImage("洞窟全景"), 0, 0, New Rectangle(lngMenuLeft + 180 - 180 * (IDX \ 3), 60 * (IDX Mod 3), 180, 60), GraphicsUnit.Pixel)
            End Using

            With pbMember(IDX)
                .Location = New Point(lngMenuLeft + 180 - 180 * (IDX \ 3), 60 * (IDX Mod 3))
                .Size = New Size(180, 60)
                .Visible = True
                .Enabled = True
                ' Slots accept drops of both food and members; the payload prefix decides which.
                .AllowDrop = True
                .Image = imgMember(IDX)
                .Tag = IDX
                AddHandler .DragDrop, AddressOf pbMember_DragDrop
                AddHandler .DragOver, AddressOf pbMember_DragOver
                AddHandler .GiveFeedback, AddressOf pbMember_GiveFeedback
                AddHandler .MouseDown, AddressOf pbMember_MouseDown
                AddHandler .MouseEnter, AddressOf pbMember_MouseEnter
                AddHandler .MouseLeave, AddressOf pbMember_MouseLeave
            End With
            Disp.Controls.Add(pbMember(IDX))
        Next

        Dim imgFood(3) As Bitmap
        For IDX As Integer = 0 To 3
            imgFood(IDX) = New Bitmap(80, 80)
            imgFood(IDX).SetResolution(96.012F, 96.012F)
            pbItems(IDX) = New PictureBox

            With pbItems(IDX)
                .Location = New Point(lngMenuLeft + IDX * 85, 200)
                .Size = New Size(80, 80)
                .Image = imgFood(IDX)
                .Tag = IDX
                ' Food panels are only drag sources; no drop handler is attached to them.
                .AllowDrop = True
                AddHandler .GiveFeedback, AddressOf pbItems_GiveFeedback
                AddHandler .MouseDown, AddressOf pbItems_MouseDown
            End With

            Disp.Controls.Add(pbItems(IDX))
            ca食料(IDX) = New Counter("王国見聞録", 0)
        Next

        pbLoad = New PictureBox
        Dim imgLoad As New Bitmap(160, 40)
        imgLoad.SetResolution(96.012F, 96.012F)

        With pbLoad
            .Location = New Point(lngMenuLeft + 20, 300)
            .Size = New Size(160, 40)
            .Image = imgLoad
        End With
        Disp.Controls.Add(pbLoad)

        pbDisk = New PictureBox
        Dim imgDisk As New Bitmap(80, 40)

        With pbDisk
            .Location = New Point(lngMenuLeft + 200, 300)
            .Size = New Size(imgDisk.Width, imgDisk.Height)
            .BorderStyle = Windows.Forms.BorderStyle.None
            .Image = imgDisk
        End With
        Disp.Controls.Add(pbDisk)

        caTrapLevel = New Counter("王国見聞録", 0)
        caTrapLevel.SetValue(3)

        caWeakTurns = New Counter("王国見聞録", 0)

        Dim strTrapCheck() As String = { _
                            "念入りにチェック" _
                            , "慎重にチェック" _
                            , "適度なチェック" _
                            , "大胆なチェック" _
                            , "チェックしない"}
        For IDX As Integer = 0 To 4
            ' Level IDX+1 is passed, so box 0 is level 1.
            cCHK_Trap(IDX) = New CellControl(New Point(lngMenuLeft, 370 + IDX * 30), New Size(200, 20), CellControl.CheckBoxStyle.Radio, IDX + 1)
            With cCHK_Trap(IDX)
                .FontSize = 14
                .TextColor = Color.White
                .SetCheck(Disp.Image, GameData.Images.GetImage("check"), strTrapCheck(IDX), False, True)
                .BackAlpha = 50
                .FillColor = Color.Black
                .Visible = True
                .Enabled = True
                AddHandler .Clicked, AddressOf ChkTrap_Click
            End With
            Disp.Controls.Add(cCHK_Trap(IDX))
        Next

        ' Box 2 is level 3, the value caTrapLevel starts with.
        cCHK_Trap(2).Checked = True

        Using gLabel As Graphics = Graphics.FromImage(Disp.Image)
            Dim fn As New Font("MS UI Gothic", 14)
            Calc.DrawText(gLabel, "罠チェック", fn, New RectangleF(lngMenuLeft, 350, 200, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            fn.Dispose()
        End Using

        Dim imgMemberDetail As New Bitmap(250, 260)

        pbMemberDetail = New PictureBox
        With pbMemberDetail
            .Location = New Point(850, 350)
            .Size = New Size(imgMemberDetail.Width, imgMemberDetail.Height)
            .Image = imgMemberDetail
            .Visible = False
        End With
        Disp.Controls.Add(pbMemberDetail)

        imgMemberDetailBG = New Bitmap(imgMemberDetail.Width, imgMemberDetail.Height)
        ' A shaded copy of the screen under the detail panel, so ShowMemberDetail can repaint
        ' without capturing again.
        Dim imgMsgBGBackup As Bitmap = Overlays.CaptureImage(Disp)
        Using gMG As Graphics = Graphics.FromImage(imgMemberDetailBG)
            gMG.DrawImage(imgMsgBGBackup, 0, 0, New Rectangle(pbMemberDetail.Left, pbMemberDetail.Top, imgMemberDetailBG.Width, imgMemberDetailBG.Height), GraphicsUnit.Pixel)
            Calc.FillShade(gMG, New Point(0, 0), imgMemberDetailBG.Size, Color.Black, 50)
        End Using
        imgMsgBGBackup.Dispose()
    End Sub

    ''' <summary>
    ''' Switches the trap level to the clicked box's Tag. Clicking the current level keeps it
    ''' checked; otherwise the new box is checked, the old one at index level − 1 cleared and
    ''' caTrapLevel updated, so only one box stays checked.
    ''' </summary>
    Private Sub ChkTrap_Click(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim intLevel As Integer = CInt(CType(sender, PictureBox).Tag)
        If intLevel = caTrapLevel.GetValue() Then
            cCHK_Trap(intLevel - 1).Checked = True
        Else
            cCHK_Trap(intLevel - 1).Checked = True
            cCHK_Trap(CInt(caTrapLevel.GetValue() - 1)).Checked = False
            caTrapLevel.SetValue(intLevel)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the drag cursor with the dragged food's icon: plain for Copy, blue ring for Move,
    ''' red cross for None or any other effect. The food comes from lngDragFoodIndex set in
    ''' MouseDown, and DragOver sets Move only for a member who may eat it, so the cursor shows
    ''' whether the drop will be taken.
    ''' </summary>
    Private Sub pbItems_GiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs)
        e.UseDefaultCursors = False
        Dim cCursor As Cursor
        Dim strFood As String = GetFoodName(CType(lngDragFoodIndex + 1, FoodKind))
        Dim csIcon As Icon
        If e.Effect = DragDropEffects.Copy Then
            csIcon = Me.MakeIcon(GameData.Images.GetImage(strFood), 0, True)
        ElseIf e.Effect = DragDropEffects.Move Then
            csIcon = Me.MakeIcon(GameData.Images.GetImage(strFood), 1, True)
        ElseIf e.Effect = DragDropEffects.None Then
            csIcon = Me.MakeIcon(GameData.Images.GetImage(strFood), 2, True)
        Else
            csIcon = Me.MakeIcon(GameData.Images.GetImage(strFood), 2, True)
        End If
        cCursor = New Cursor(csIcon.Handle)

        Cursor.Current = cCursor
        DestroyIcon(csIcon.Handle)
    End Sub

    ''' <summary>
    ''' Starts a drag of one unit of food with payload "食料:" plus the FoodKind value; an empty stock
    ''' starts nothing. DoDragDrop blocks until the drag ends, and the cursor is set to the
    ''' red-cross icon afterwards.
    ''' </summary>
    Private Sub pbItems_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If FLGBusy = True Then Exit Sub
        lngDragFoodIndex = CInt(CType(sender, PictureBox).Tag)

        If ca食料(lngDragFoodIndex).GetValue() > 0 Then
            Dim cCursor As Cursor
            Dim result As System.Windows.Forms.DragDropEffects = pbItems(lngDragFoodIndex).DoDragDrop("食料:" & CStr(lngDragFoodIndex + 1), DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)
            Dim strFood As String = GetFoodName(CType(lngDragFoodIndex + 1, FoodKind))
            Dim csIcon As Icon = Me.MakeIcon(GameData.Images.GetImage(strFood), 2, True)
            cCursor = New Cursor(csIcon.Handle)

            Cursor.Current = cCursor
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then DestroyIcon(csIcon.Handle) ' user32 は Windows にだけある
        End If
    End Sub

    ''' <summary>
    ''' Same cursor rules as the food feedback, but with the dragged member's small portrait.
    ''' </summary>
    Private Sub pbMember_GiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs)
        e.UseDefaultCursors = False
        Dim cCursor As Cursor
        Dim csIcon As Icon
        Dim strImage As String = "縮小" & GameData.Progress.GetImageKey(lngDragMemberID)
        If e.Effect = DragDropEffects.Copy Then
            csIcon = Me.MakeIcon(GameData.Images.GetImage(strImage), 0, True)
        ElseIf e.Effect = DragDropEffects.Move Then
            csIcon = Me.MakeIcon(GameData.Images.GetImage(strImage), 1, True)
        ElseIf e.Effect = DragDropEffects.None Then
            csIcon = Me.MakeIcon(GameData.Images.GetImage(strImage), 2, True)
        Else
            csIcon = Me.MakeIcon(GameData.Images.GetImage(strImage), 2, True)
        End If
        cCursor = New Cursor(csIcon.Handle)

        Cursor.Current = cCursor
        DestroyIcon(csIcon.Handle)
    End Sub

    ''' <summary>
    ''' Shows the detail panel for the member in the hovered slot, or hides it for an empty slot.
    ''' </summary>
    Private Sub pbMember_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        If FLGBusy = True Then Exit Sub
        Dim intSlot As Integer = CInt(CType(sender, PictureBox).Tag)
        Dim lngID As Integer = 0
        For Each member As Colony In clMember
            With member
                If .Position = intSlot Then
                    lngID = .CrewId
                    Exit For
                End If
            End With
        Next

        If lngID > 0 Then
            ShowMemberDetail(lngID)
            pbMemberDetail.Visible = True
            pbMemberDetail.BringToFront()
        Else
            pbMemberDetail.Visible = False
        End If
    End Sub

    Private Sub pbMember_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        pbMemberDetail.Visible = False
    End Sub

    ''' <summary>
    ''' Starts a member drag when the slot is occupied; the payload carries the crew id, but
    ''' DragDrop uses the slot and id saved here.
    ''' </summary>
    Private Sub pbMember_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If FLGBusy = True Then Exit Sub
        lngDragMemberSlot = CInt(CType(sender, PictureBox).Tag)
        Dim cCursor As Cursor
        Dim result As System.Windows.Forms.DragDropEffects
        Dim csIcon As Icon
        Dim strImage As String
        lngDragMemberID = 0
        For Each member As Colony In clMember
            With member
                If .Position = lngDragMemberSlot Then
                    lngDragMemberID = .CrewId
                    Exit For
                End If
            End With
        Next

        If lngDragMemberID > 0 Then
            result = pbMember(lngDragMemberSlot).DoDragDrop("メンバー:" & CStr(lngDragMemberID), DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)
            strImage = "縮小" & GameData.Progress.GetImageKey(lngDragMemberID)
            csIcon = Me.MakeIcon(GameData.Images.GetImage(strImage), 2, True)
            cCursor = New Cursor(csIcon.Handle)

            Cursor.Current = cCursor
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then DestroyIcon(csIcon.Handle) ' user32 は Windows にだけある
        End If
    End Sub

    ''' <summary>
    ''' Applies a drop on a slot. Food: the member there eats one unit, and counter, slot, food
    ''' panel and load are redrawn. Member: whoever sits in the target slot moves to the dragged
    ''' member's old slot and the dragged member takes the target; an empty target just receives the
    ''' member. Example: dragging from slot 0 onto occupied slot 4 puts the occupant in 0 and the
    ''' dragged member in 4, and both are redrawn.
    ''' </summary>
    Private Sub pbMember_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        If FLGBusy = True Then Exit Sub
        Dim lngDropTo As String = CStr(CInt(CType(sender, PictureBox).Tag))
        If e.Data.GetDataPresent(GetType(String)) Then
            Dim strDroped As String = CStr(e.Data.GetData(GetType(String)))
            Dim itDroped() As String
            Dim food As FoodKind
            Dim lngID As Integer

            '食料ドラッグからの場合
            If strDroped.StartsWith("食料:") Then
                itDroped = strDroped.Split(":"c)
                food = CType(CInt(itDroped(1)), FoodKind)

                For Each member As Colony In clMember
                    With member
                        If .Position = lngDropTo Then
                            .Eat(food)
                            ca食料(CInt(food) - 1).Subtract(1)
                            DrawMember(.Position)
                            DrawFood(food)
                            DrawLoad()
                            Exit For
                        End If
                    End With
                Next
            ElseIf strDroped.StartsWith("メンバー:") Then
                lngID = -1
                For Each member As Colony In clMember
                    With member
                        If .Position = lngDropTo Then
                            lngID = .Position
                            .Position = lngDragMemberSlot
                            Exit For
                        End If
                    End With
                Next

                If lngID >= 0 Then
                    For Each member As Colony In clMember
                        With member
                            If .CrewId = lngDragMemberID Then
                                .Position = lngID
                                Exit For
                            End If
                        End With
                    Next
                Else
                    lngID = CInt(lngDropTo)
                    For Each member As Colony In clMember
                        With member
                            If .CrewId = lngDragMemberID Then
                                .Position = lngID
                                Exit For
                            End If
                        End With
                    Next
                End If
                DrawMember(lngID)
                DrawMember(lngDragMemberSlot)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the drop effect that GiveFeedback turns into a cursor: food on a living member is Move
    ''' unless a vegetarian gets meat or a carnivore gets fruit or herb, food on a member with no
    ''' health is None, member drags are always Move. While food hovers over a member, that member's
    ''' detail panel is shown.
    ''' </summary>
    Private Sub pbMember_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        If FLGBusy = True Then Exit Sub
        Dim lngDropTo As Integer = CInt(CType(sender, PictureBox).Tag)

        If e.Data.GetDataPresent(GetType(String)) Then
            Dim strDroped As String = CStr(e.Data.GetData(GetType(String)))

            '食料ドラッグからの場合
            If strDroped.StartsWith("食料:") Then
                For Each member As Colony In clMember
                    Dim itDroped() As String
                    Dim food As FoodKind
                    With member
                        If .Position = lngDropTo Then
                            ShowMemberDetail(.CrewId)
                            pbMemberDetail.Visible = True
                            pbMemberDetail.BringToFront()
                            If .Health > 0 Then
                                itDroped = strDroped.Split(":"c)
                                food = CType(CInt(itDroped(1)), FoodKind)
                                If .DietTrait = PartyRoster.Trait.Vegetarian Then
                                    If food = FoodKind.Meat Then
                                        e.Effect = DragDropEffects.None
                                    Else
                                        e.Effect = DragDropEffects.Move
                                    End If
                                ElseIf .DietTrait = PartyRoster.Trait.Carnivore Then
                                    Select Case food
                                        Case FoodKind.Fruit, FoodKind.Herb
                                            e.Effect = DragDropEffects.None
                                        Case Else
                                            e.Effect = DragDropEffects.Move
                                    End Select
                                Else
                                    e.Effect = DragDropEffects.Move
                                End If
                            Else
                                e.Effect = DragDropEffects.None
                            End If
                            Exit For
                        End If
                    End With
                Next
            ElseIf strDroped.StartsWith("メンバー:") Then
                e.Effect = DragDropEffects.Move
            Else
                e.Effect = DragDropEffects.None
            End If
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub cMSG_Closed() Handles cMSG.Closed
        ' The dialog's Closed event releases the wait loops in ShowConfirm and ShowSelect.
        FLGWaiting = False
    End Sub

    Private Sub Disp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Disp.Click
    End Sub

    Private Sub Disp_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Disp.MouseClick
    End Sub

    ''' <summary>
    ''' Uses one disk stone. Weakness or no usable stone shows an empty dialog and stops. Otherwise
    ''' the chosen stone's current name is announced, a target item is asked for if the effect needs
    ''' one (no cancel; 0 if nothing can be targeted), the stone becomes identified for this cave
    ''' and the effect runs. The stone is then removed, panels redrawn, and effects that change the
    ''' floor are passed to the map last.
    ''' </summary>
    Private Sub pbDisk_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbDisk.MouseClick
        Dim intTarget As Integer
        If FLGBusy = True Then Exit Sub
        If caWeakTurns.GetValue() > 0 Then
            ShowConfirm("", False, False)
            Exit Sub
        End If

        Dim clList As ArrayList = GetDiskStoneList()
        If clList.Count > 0 Then
            Dim strSelectCard As String = ShowSelect("使用する円盤石を選択してください", clList, "円盤石使用", "ID", False, True)
            If strSelectCard <> "" Then
                Dim effect As DiskStoneEffect = CType(GetItemValue(CInt(strSelectCard), Combatant.CombatValue.ItemId), DiskStoneEffect)
                Dim stone As FlagRecord = GameData.Index.GetDiskStoneEffect(CInt(effect))
                If Not GameData.Master.IsDiskStoneIdentified(cfgCave.Id, CInt(effect)) Then
                    Dim cardName As ShortRecord = GameData.Index.GetDiskStoneName(GameData.Master.GetDiskStoneNameId(cfgCave.Id, CInt(effect)))
                    cCave.ShowMessage(cardName.Text & "円盤石を割った")
                Else
                    cCave.ShowMessage(stone.Text & "の円盤石を割った")
                End If

                If stone.TargetsItem Then
                    ' The target list leaves out the stone itself.
                    Dim clListItem As ArrayList = GetItemList(CInt(strSelectCard))
                    If clListItem.Count > 0 Then
                        Dim strTargetItem As String = ShowSelect("アイテムを選択してください", clListItem, "洞窟アイテム", "ID", False, False)
                        If strTargetItem <> "" Then
                            intTarget = CInt(strTargetItem)
                        End If
                    Else
                        intTarget = 0
                    End If
                End If

                ' Identification happens whether or not the effect does anything, and the message
                ' pairs the old name with the real one.
                If Not GameData.Master.IsDiskStoneIdentified(cfgCave.Id, CInt(effect)) Then
                    Dim unknownName As ShortRecord = GameData.Index.GetDiskStoneName(GameData.Master.GetDiskStoneNameId(cfgCave.Id, CInt(effect)))
                    GameData.Master.IdentifyDiskStone(cfgCave.Id, CInt(effect))
                    cCave.ShowMessage(unknownName.Text & "円盤石は" & stone.Text & "の円盤石だった")
                End If

                If stone.TargetsItem Then
                    If intTarget = 0 Then
                        cCave.ShowMessage("何も起きなかった")
                    Else
                        ' Effects that remove the target show its name first, because
                        ' GetCaveItemName returns empty once the item is gone.
                        Select Case effect
                            Case DiskStoneEffect.Identify
                                IdentifyItem(intTarget)
                                cCave.ShowMessage(GetCaveItemName(intTarget) & "が識別された")
                            Case DiskStoneEffect.MonsterDecrease
                                cCave.ShowMessage(GetCaveItemName(intTarget) & "を失った")
                                RemoveItem(intTarget)
                            Case DiskStoneEffect.Purify
                                cCave.ShowMessage(PurifyItem(intTarget))
                            Case DiskStoneEffect.Curse
                                cCave.ShowMessage(GetCaveItemName(intTarget) & "が呪われた")
                                CurseItem(intTarget)
                            Case DiskStoneEffect.DestroyItem
                                cCave.ShowMessage(GetCaveItemName(intTarget) & "を失った")
                                RemoveItem(intTarget)
                            Case DiskStoneEffect.Duplicate
                                ' The copy gets the same kind, id and weight but no affix rows,
                                ' since AddItem creates none.
                                Dim targetItem As Combatant = CType(clHavingItems("ID" & CStr(intTarget)), Combatant)
                                If targetItem.Kind <> TimeSlot.SlotCategory.KeyItem Then
                                    Dim lngNewItem As Integer = AddItem(targetItem.Kind, targetItem.ItemId, targetItem.Weight)
                                    cCave.ShowMessage(GetCaveItemName(lngNewItem) & "に変わった")
                                    TakeItem(lngNewItem)
                                Else
                                    cCave.ShowMessage(GetCaveItemName(intTarget) & "は複製できなかった")
                                End If
                            Case DiskStoneEffect.Regenerate
                                cCave.ShowMessage(RepairItem(intTarget))
                        End Select
                    End If
                Else
                    Select Case effect
                        Case DiskStoneEffect.FoodIncrease
                            For IDX As Integer = 0 To 3
                                ca食料(IDX).AddValue(Calc.RandomBetween(2, 5))
                                DrawFood(CType(IDX + 1, FoodKind))
                            Next
                            cCave.ShowMessage("食料が増えた")
                        Case DiskStoneEffect.HealAll
                            For Each member As Colony In clMember
                                With member
                                    If .IsDead Then
                                        .Revive()
                                    End If
                                    .RestoreHealth(0)
                                    .RestoreSp(0)
                                    DrawMember(.Position)
                                End With
                            Next
                            cCave.ShowMessage("全員が癒された")
                        Case DiskStoneEffect.GainItem
                            Dim lngItemID As Integer = GameData.Player.PickTreasureId(cfgCave.Rank)
                            Dim cfgItem As ShipRecord = GameData.Index.GetItem(lngItemID)
                            Dim lngNewItem As Integer = AddItem(TimeSlot.SlotCategory.Treasure, lngItemID, cfgItem.Weight)
                            cCave.ShowMessage(GetCaveItemName(lngNewItem) & "を手に入れた")
                            TakeItem(lngNewItem)
                        Case DiskStoneEffect.Rewrite
                            Dim clListCard As ArrayList = GameData.Master.GetIdentifiedDiskStoneRows(cfgCave.Id)
                            If clListCard.Count > 0 Then
                                Dim CardTarget As String = ShowSelect("書き換える円盤石を選択してください", clListCard, "円盤石使用", "ID", False, False)
                                If CardTarget <> "" Then
                                    ' The selected value is used directly as the new stone's id.
                                    Dim lngCard As Integer = AddItem(TimeSlot.SlotCategory.DiskStone, CInt(CardTarget), 5)
                                    cCave.ShowMessage(GetCaveItemName(lngCard) & "になった")
                                    TakeItem(lngCard)
                                End If
                            Else
                                cCave.ShowMessage("識別されている円盤石はなかった")
                            End If
                        Case DiskStoneEffect.CreateNewStone
                            ' Ids 1–29 cover every DiskStoneEffect value.
                            Dim lngCard As Integer = AddItem(TimeSlot.SlotCategory.DiskStone, Calc.RandomBetween(1, 29), 5)
                            For Each member As Colony In clMember
                                With member
                                    If Not .IsDead AndAlso GameData.Progress.HasLearnedSkill(.CrewId, 35) Then
                                        IdentifyItem(lngCard)
                                        Exit For
                                    End If
                                End With
                            Next
                            cCave.ShowMessage(GetCaveItemName(lngCard) & "になった")
                            TakeItem(lngCard)
                        Case DiskStoneEffect.Transform
                            Dim lngNewItem As Integer
                            Dim lngItemID As Integer = Calc.RandomBetween(1, 325)
                            Dim cfgItem As ShipRecord = GameData.Index.GetItem(lngItemID)
                            Dim newKind As TimeSlot.SlotCategory
                            ' The master category decides the new kind; any category outside 1–16
                            ' falls back to item 1 as a weapon.
                            Select Case cfgItem.Category
                                Case 1, 2, 3, 4, 5, 6, 7, 8
                                    newKind = TimeSlot.SlotCategory.Weapon
                                Case 9, 10, 11
                                    newKind = TimeSlot.SlotCategory.Armor
                                Case 12
                                    newKind = TimeSlot.SlotCategory.Shield
                                Case 13, 14
                                    newKind = TimeSlot.SlotCategory.Helmet
                                Case 15
                                    newKind = TimeSlot.SlotCategory.Treasure
                                Case 16
                                    newKind = TimeSlot.SlotCategory.Material
                                Case Else
                                    lngItemID = 1
                                    newKind = TimeSlot.SlotCategory.Weapon
                            End Select

                            lngNewItem = AddItem(newKind, lngItemID, cfgItem.Weight)

                            ' Same skill-based identification as a pickup in cCave_ItemPicked.
                            For Each member As Colony In clMember
                                With member
                                    If Not .IsDead Then
                                        Select Case newKind
                                            Case TimeSlot.SlotCategory.Armor
                                                If GameData.Progress.HasLearnedSkill(.CrewId, 33) Then
                                                    IdentifyItem(lngNewItem)
                                                    Exit For
                                                End If
                                            Case TimeSlot.SlotCategory.Shield, TimeSlot.SlotCategory.Helmet
                                                If GameData.Progress.HasLearnedSkill(.CrewId, 34) Then
                                                    IdentifyItem(lngNewItem)
                                                    Exit For
                                                End If
                                            Case TimeSlot.SlotCategory.DiskStone, TimeSlot.SlotCategory.Material
                                                If GameData.Progress.HasLearnedSkill(.CrewId, 35) Then
                                                    IdentifyItem(lngNewItem)
                                                    Exit For
                                                End If
                                            Case TimeSlot.SlotCategory.Weapon
                                                Select Case cfgItem.Category
                                                    Case 3, 4
                                                        If GameData.Progress.HasLearnedSkill(.CrewId, 37) Then
                                                            IdentifyItem(lngNewItem)
                                                            Exit For
                                                        End If
                                                    Case 1, 2
                                                        If GameData.Progress.HasLearnedSkill(.CrewId, 38) Then
                                                            IdentifyItem(lngNewItem)
                                                            Exit For
                                                        End If
                                                    Case 7, 8
                                                        If GameData.Progress.HasLearnedSkill(.CrewId, 39) Then
                                                            IdentifyItem(lngNewItem)
                                                            Exit For
                                                        End If
                                                    Case 5, 6
                                                        If GameData.Progress.HasLearnedSkill(.CrewId, 40) Then
                                                            IdentifyItem(lngNewItem)
                                                            Exit For
                                                        End If
                                                End Select
                                        End Select
                                    End If
                                End With
                            Next
                            cCave.ShowMessage(GetCaveItemName(lngNewItem) & "に変わった")
                            TakeItem(lngNewItem)
                        Case DiskStoneEffect.StealItem
                            Dim intCount As Integer = 0
                            Dim intPick As Integer
                            Dim intIndex As Integer
                            For Each item As Combatant In clHavingItems
                                With item
                                    ' The stone in use is excluded so it cannot be the item taken.
                                    If .IsTaken AndAlso .Serial <> CInt(strSelectCard) Then
                                        intCount += 1
                                    End If
                                End With
                            Next
                            If intCount > 0 Then
                                intPick = Calc.RandomBetween(0, intCount - 1)
                                intIndex = 0
                                For Each item As Combatant In clHavingItems
                                    With item
                                        If .IsTaken AndAlso .Serial <> CInt(strSelectCard) Then
                                            If intIndex = intPick Then
                                                cCave.ShowMessage(GetCaveItemName(.Serial) & "を失った")
                                                RemoveItem(.Serial)
                                                Exit For
                                            End If
                                            intIndex += 1
                                        End If
                                    End With
                                Next
                            Else
                                cCave.ShowMessage("奪われるアイテムがなかった")
                            End If
                        Case DiskStoneEffect.Weaken
                            If caWeakTurns.GetValue() <= 0 Then
                                caWeakTurns.SetValue(Calc.RandomBetween(4, 10))
                                cCave.ShowMessage("衰弱状態になった")
                            End If
                        Case DiskStoneEffect.Escape
                            cCave.ShowMessage("洞窟から脱出します")
                            EscapeCave()
                    End Select
                End If

                ' The used stone is removed only after the effect, so stones and items created by
                ' it get serials other than the stone's own.
                RemoveItem(CInt(strSelectCard))
                DrawDiskCount()
                DrawLoad()
                Select Case effect
                    ' These effects act on the floor and are handed to the map after the stone is
                    ' gone.
                    Case DiskStoneEffect.MonsterWarp, DiskStoneEffect.StairsWarp, DiskStoneEffect.RandomWarp, DiskStoneEffect.TreasureWarp, _
                         DiskStoneEffect.Lighten, DiskStoneEffect.MonsterMapping, DiskStoneEffect.MonsterVanish, DiskStoneEffect.TrapVanish, _
                         DiskStoneEffect.MonsterSleep, DiskStoneEffect.TrapIncrease, DiskStoneEffect.Slowness, DiskStoneEffect.PlayerSleep, _
                         DiskStoneEffect.Confusion, DiskStoneEffect.MonsterDecrease
                        cCave.RunFloorEvent(effect)
                End Select
            End If
        Else
            ShowConfirm("", False, False)
        End If
    End Sub

    ''' <summary>
    ''' Lets the player discard several carried items at once; the dialog returns serials joined by
    ''' ':', and each is removed with its affixes. With nothing carried only an empty dialog is
    ''' shown.
    ''' </summary>
    Private Sub pbLoad_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbLoad.MouseClick
        If FLGBusy = True Then Exit Sub
        Dim clList As ArrayList = GetItemList(0)
        If clList.Count > 0 Then
            Dim strSelect As String = ShowSelect("捨てるアイテムを選択してください", clList, "洞窟アイテム", "ID", True, True)
            If strSelect <> "" Then
                Dim strItems() As String = strSelect.Split(":"c)
                For IDX As Integer = 0 To strItems.Length - 1
                    RemoveItem(CInt(strItems(IDX)))
                Next
                DrawLoad()
                DrawDiskCount()
            End If
        Else
            ShowConfirm("", False, False)
        End If
    End Sub

    Private Sub Disp_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Disp.MouseEnter
        ' Moving from the slots onto the main surface hides the detail panel.
        pbMemberDetail.Visible = False
    End Sub

    Public Delegate Sub BusyStartedHandler()
    Public Delegate Sub BusyEndedHandler()
    Public Delegate Sub CaveClearedHandler(ByVal CaveID As Integer, ByVal clHavingItem As Collection, ByVal clItemEffect As Collection)
    ''' <summary>
    ''' Collections are passed ByRef; cCave_MonsterDefeated reads the battle results from the same
    ''' objects after the handler returns.
    ''' </summary>
    Public Delegate Sub ExploreRequestedHandler(ByRef arrMember As Collection, ByRef arrMonster As Collection, ByVal FLGAsleep As Boolean)

    ''' <summary>
    ''' Values 1–4, minus one, index ca食料 and pbItems, and cCave_ItemPicked casts the food values of
    ''' TimeSlot.SlotCategory to this enum.
    ''' </summary>
    Public Enum FoodKind As Integer
        Medicine = 1
        Meat = 2
        Fruit = 3
        Herb = 4
    End Enum

    Public Delegate Sub PartyWipedHandler(ByVal CaveID As Integer)

    ''' <summary>
    ''' A disk stone's ItemId is one of these values: RollItem and CreateNewStone draw ids 1–29, and
    ''' pbDisk_MouseClick casts the id to this enum.
    ''' </summary>
    Public Enum DiskStoneEffect As Integer
        MonsterWarp = 1
        Escape = 2
        StairsWarp = 3
        RandomWarp = 4
        TreasureWarp = 5
        Lighten = 6
        GainItem = 7
        MonsterMapping = 8
        MonsterVanish = 9
        TrapVanish = 10
        FoodIncrease = 11
        HealAll = 12
        Rewrite = 13
        CreateNewStone = 14
        Transform = 15
        MonsterSleep = 16
        TrapIncrease = 17
        StealItem = 18
        Slowness = 19
        Weaken = 20
        PlayerSleep = 21
        Confusion = 22
        Identify = 23
        MonsterDecrease = 24
        Purify = 25
        Curse = 26
        DestroyItem = 27
        Duplicate = 28
        Regenerate = 29
    End Enum
End Class
