Partial Public Class FormationScreen

    Public Event Confirmed As ConfirmHandler
    Public Event Opening As OpeningHandler
    Public Event Closing As ClosingHandler

    Public Delegate Sub ConfirmHandler()
    Public Delegate Sub OpeningHandler()
    Public Delegate Sub ClosingHandler()

    Private Enum ScreenMode
        Members = 1
        Formation = 2
        Crew = 3
    End Enum

    Private WithEvents Disp As PictureBox

    Private WithEvents cPort As ActionButton
    Private WithEvents cList As ItemListBox
    Private WithEvents cSubList1 As ItemListBox
    Private cSubList2(2) As ActionButton
    Private WithEvents cCMD As ActionButton
    Private WithEvents cCancel As ActionButton

    Private TargetKind As ScreenMode
    Private TargetEquipmentKind As PartyRoster.ShipRole

    Private cPart As Integer
    Private cEquipment(3) As PictureBox
    Private cEquipmentInfo(3) As Integer
    Private SelectEquipment As Integer
    Private SelectAbility As Integer
    Private SelectThink As Integer
    Private cDetailImage As PictureBox
    Private WithEvents cMSG As Overlays.ConfirmDialog

    Private echange As Boolean = False

    Private Function showmsgdialogchose(ByVal text As String, ByVal item As ArrayList, ByVal caption As String, ByRef chose As Integer) As Boolean
        Dim ok As Boolean = False

        Disp.Enabled = False
        RaiseEvent Opening()
        Dim clientsize As Size = New Size(800, 600)
        Dim m As Point = New Point(320 + (800 - clientsize.Width) \ 2, 0 + (600 - clientsize.Height) \ 2)
        Dim bmp As Bitmap = Overlays.CaptureImage(Me.Disp)
        Calc.FillShade(bmp, m, clientsize, Color.Black, 50)
        Calc.DrawFrame(bmp, m, clientsize, Color.Gold, 1)
        echange = True
        cMSG = New Overlays.ConfirmDialog(GameData.MainForm, m, clientsize, bmp, "はい", "いいえ")
        cMSG.ShowMessage(text, item, caption, "ID", False, True, 20)

        Application.DoEvents()

        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While echange = True

        Application.DoEvents()

        ok = cMSG.IsAccepted()
        If ok = True Then
            chose = CInt(cMSG.selectvalue())
        End If
        bmp.Dispose()
        Disp.BringToFront()

        cMSG.CloseDialog()
        cMSG = Nothing
        RaiseEvent Closing()
        Disp.Enabled = True

        Return ok
    End Function

    Private Function showmsgdialog(ByVal text As String, ByVal buttondraw As Boolean) As Boolean
        Disp.Enabled = False
        RaiseEvent Opening()
        Dim clientsize As Size = New Size(480, 360)
        Dim m As Point = New Point(320 + (800 - clientsize.Width) \ 2, 0 + (600 - clientsize.Height) \ 2)
        Dim bmp As Bitmap = Overlays.CaptureImage(Me.Disp)
        Calc.FillShade(bmp, m, clientsize, Color.Black, 50)
        Calc.DrawFrame(bmp, m, clientsize, Color.Gold, 1)
        echange = True
        cMSG = New Overlays.ConfirmDialog(GameData.MainForm, m, clientsize, bmp, "はい", "いいえ")
        cMSG.ShowMessage(text, buttondraw, False, 10)

        Application.DoEvents()

        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While echange = True

        Application.DoEvents()

        Dim no As Boolean = cMSG.IsAccepted()
        bmp.Dispose()
        Disp.BringToFront()

        cMSG.CloseDialog()
        cMSG = Nothing
        RaiseEvent Closing()
        Disp.Enabled = True

        Return no
    End Function

    Private Sub checkcanchangeFighter()
        Dim stats As PlayerStats = GameData.CurrentVoyage.GetShipStats()
        If GameData.Progress.CountJoined() = 0 OrElse stats.ShipTypeId = 0 Then
            Me.cSubList2(2).Active = False
        Else
            Me.cSubList2(2).Active = True
        End If
    End Sub

    Public Sub ReturnToMenu()
        Me.checkcanchangeFighter()
        Me.viewlist(True)
        GameData.DrawVoyageReport(Me.Disp)
        Me.viewequipmentinfo(0)
        Me.cPart = 0
        With Me.Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub

    Public Sub New(ByRef m_Form As Form)
        Me.Disp = New PictureBox

        Dim bmp_main As Bitmap = New Bitmap(m_Form.Width, m_Form.Height)
        Using gr As Graphics = Graphics.FromImage(bmp_main)
            gr.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, bmp_main.Width, bmp_main.Height), GraphicsUnit.Pixel)
            gr.DrawImage(GameData.Images.GetImage("編成"), 320, 0, New Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using

        With Me.Disp
            .Location = New Point(0, 0)
            .Size = New Size(m_Form.Width, m_Form.Height)
            .Image = bmp_main
            .Enabled = False
            .Visible = True
        End With
        m_Form.Controls.Add(Disp)

        Me.cPort = New ActionButton(New Point(965, 602), New Size(150, 25))
        With Me.cPort
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "港に戻る"
        End With
        Disp.Controls.Add(Me.cPort)

        Dim bmp As Bitmap = New Bitmap(260, 200)

        Me.cDetailImage = New PictureBox
        With Me.cDetailImage
            .Location = New Point(30, 250)
            .Size = New Size(bmp.Width, bmp.Height)
            .Image = bmp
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

        Me.cSubList1 = New ItemListBox(New Point(345, 250), Disp.Image, False)
        With Me.cSubList1
            .FlickEnabled = False
            .VisibleRows = 15
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
            .Visible = False
        End With
        Disp.Controls.Add(Me.cSubList1)

        Dim text() As String = New String() {"装備", "秘技書", "船役職"}
        For i As Integer = 0 To Me.cSubList2.Length - 1
            Me.cSubList2(i) = New ActionButton(New Point(345, 25 + i * 40), New Size(150, 25))
            With Me.cSubList2(i)
                .FontSize = 14
                .SetBackground(Disp.Image)
                .Caption = text(i)
                .Value = i + 1
                AddHandler .Clicked, AddressOf drawpart
            End With
            Disp.Controls.Add(Me.cSubList2(i))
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

        Dim bmpec() As Bitmap = New Bitmap(3) {}

        For i As Integer = 0 To Me.cEquipment.Length - 1
            Me.cEquipment(i) = New PictureBox
            With Me.cEquipment(i)
                .Location = New Point(420 + (i Mod 2) * 320, 400 + (i \ 2) * 70)
                .Size = New Size(300, 60)
                bmpec(i) = New Bitmap(.Size.Width, .Size.Height)
                .Image = bmpec(i)
                .Tag = i
                AddHandler .MouseEnter, AddressOf mauseover
                AddHandler .MouseLeave, AddressOf mauseleave
                AddHandler .MouseUp, AddressOf equipment
                .Visible = False
            End With
            Disp.Controls.Add(Me.cEquipment(i))
        Next

        AddHandler Me.cCancel.Clicked, AddressOf ReturnToMenu
    End Sub

    Private Sub returnport() Handles cPort.Clicked
        Disp.Enabled = False
        RaiseEvent Confirmed()
    End Sub

    '送られたパラメータの種類によって、リストの内容を見せる
    Private Sub viewlist(ByVal tf As Boolean)
        Dim index As Integer = 0
        For i As Integer = index To Me.cSubList2.Length - 1
            Me.cSubList2(i).Visible = tf
        Next
        Me.cList.Visible = False
        Me.cSubList1.Visible = False

        Me.cCMD.Visible = Not tf
        Me.cCMD.Active = False
        Me.cCancel.Visible = Not tf

        For index = 0 To Me.cEquipment.Length - 1
            Me.cEquipment(index).Visible = False
        Next
        Me.drawequipment(0)
        Me.cDetailImage.Visible = False
    End Sub

    Private Sub drawpart(ByVal p As Integer)
        Me.TargetKind = CType(p, ScreenMode)
        Me.viewlist(False)

        Select Case Me.TargetKind
            Case ScreenMode.Members
                Dim item1 As ArrayList = GameData.Progress.BuildMemberRows(False)
                Me.cList.VisibleRows = 16
                Me.cList.SetItems(GameData.Table.GetColumns("メンバー"), item1)
                Me.cList.Visible = True
                For i As Integer = 0 To Me.cEquipment.Length - 1
                    Me.viewequipment(0, i, False)
                    Me.cEquipment(i).Visible = True
                Next
            Case ScreenMode.Crew
                Me.cList.VisibleRows = 11
                Dim item1 As ArrayList = GameData.CurrentVoyage.BuildCrewRoleRows()
                Me.cList.SetItems(GameData.Table.GetColumns("船員"), item1)
                Me.cList.Visible = True
            Case ScreenMode.Formation
                Me.cList.VisibleRows = 11
                Dim item1 As ArrayList = GameData.Progress.BuildCrewRows(True)
                Me.cList.SetItems(GameData.Table.GetColumns("編成"), item1)
                Me.cList.Visible = True
        End Select

    End Sub

    Private Sub drawequipment(ByVal cpid As Integer)
        Dim rec As Rectangle = New Rectangle(250, 562, 200, 25)
        Dim fmt As Font = New Font("MS UI Gothic", 14)
        Using gr As Graphics = Graphics.FromImage(Disp.Image)
            gr.DrawImage(GameData.Images.GetImage("編成"), 320 + rec.Left, 0 + rec.Top, rec, GraphicsUnit.Pixel)

            If cpid > 0 Then
                Calc.FillShade(gr, New Point(320 + rec.Left, 0 + rec.Top), rec.Size, Color.Black, 50)

                Dim ship As StatBlock = GameData.Progress.GetSailor(cpid)
                Dim weight As Integer = GameData.Player.SumEquippedWeight(cpid)
                Calc.DrawText(gr, "重量", fmt, New RectangleF(320 + rec.Left + 0, 0 + rec.Top + 0, 60, 25), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Calc.DrawText(gr, weight, fmt, New RectangleF(320 + rec.Left + 0, 0 + rec.Top + 0, 100, 25), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                Calc.DrawText(gr, "/", fmt, New RectangleF(320 + rec.Left + 100, 0 + rec.Top + 0, 20, 25), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                With ship
                    Calc.DrawText(gr, .Strength, fmt, New RectangleF(320 + rec.Left + 120, 0 + rec.Top + 0, 60, 25), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                End With
            End If
        End Using

        Disp.Refresh()
        fmt.Dispose()
    End Sub

    Private Sub viewequipment(ByVal cpid As Integer, ByVal cpart As Integer, ByVal disable As Boolean)
        Dim itd As Integer
        Dim name As String
        Dim weight As Integer

        Dim buki() As String = New String() {"武器", "防具", "兜", "盾"}
        Dim fmt_basic As Font = New Font("MS UI Gothic", 14)
        Dim fmt As Font = New Font("MS UI Gothic", 12)

        Using gr As Graphics = Graphics.FromImage(Me.cEquipment(cpart).Image)
            gr.DrawImage(GameData.Images.GetImage("編成"), 0, 0, _
                New Rectangle(Me.cEquipment(cpart).Left - 320, Me.cEquipment(cpart).Top - 0, Me.cEquipment(cpart).Width, Me.cEquipment(cpart).Height), GraphicsUnit.Pixel)
            If disable = False Then
                Calc.FillShade(gr, New Point(0, 0), Me.cEquipment(cpart).Size, Color.Black, 50)
            Else
                Calc.FillShade(gr, New Point(0, 0), Me.cEquipment(cpart).Size, Color.Gray, 50)
            End If

            If disable = False Then
                Calc.DrawFrame(gr, Me.cEquipment(cpart).Width - 1, Me.cEquipment(cpart).Height - 1, 1, Color.Gold)
            Else
                Calc.DrawFrame(gr, Me.cEquipment(cpart).Width - 1, Me.cEquipment(cpart).Height - 1, 1, Color.Aqua)
            End If

            If cpid = 0 Then
                Calc.DrawText(gr, buki(cpart), fmt_basic, New RectangleF(0, 0, Me.cEquipment(cpart).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
            Else
                itd = GameData.Progress.GetEquipableCategory(cpid, CType(cpart, PartyRoster.ResourceKind))

                If itd > 0 Then
                    Dim ird As IdLabelPair = GameData.Index.GetEquipmentCategory(itd)
                    Calc.DrawText(gr, buki(cpart) & "(" & ird.Label & ")", fmt_basic, New RectangleF(0, 0, Me.cEquipment(cpart).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)

                    name = ""
                    weight = GameData.Player.FindEquippedEntryId(cpid, CType(cpart, PartyRoster.ResourceKind))
                    If weight > 0 Then
                        Dim tmp4 As Integer = GameData.Player.GetStatValueOfEntry(weight, EquipmentManager.StatKind.Price)
                        Dim tmp3 As Integer = GameData.Player.GetStatValueOfEntry(weight, EquipmentManager.StatKind.FreeSlots)
                        Dim tmp5 As Integer
                        Dim tmp_hit As Integer
                        Dim tmp_weight As Integer
                        GameData.Player.ReadEntryStats(weight, name, tmp5, tmp_weight, tmp_hit)
                        Calc.DrawText(gr, name & "(スロット=" & CStr(tmp3) & " 価格=" & CStr(tmp4) & ")", fmt, New RectangleF(0, 20, Me.cEquipment(cpart).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)

                        Select Case cpart
                            Case 0 '武器
                                Dim itda As ShipRecord = GameData.Index.GetItem(GameData.Player.GetItemIdOfEntry(weight))
                                Dim tmp9 As Integer = GameData.Player.ComputeStatValue(itda, weight, EquipmentManager.StatKind.Critical)

                                If tmp9 = 0 Then tmp9 = 2 Else tmp9 = 2 + tmp9 * 3
                                Calc.DrawText(gr, "攻撃=" & CStr(tmp5) & " 重量=" & CStr(tmp_weight) & " 命中=" & CStr(tmp_hit) & " 会心=" & CStr(tmp9), fmt, New RectangleF(0, 40, Me.cEquipment(cpart).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                            Case 1 '防具
                                Calc.DrawText(gr, "防御=" & CStr(tmp5) & " 重量=" & CStr(tmp_weight) & GameData.Player.DescribeResistances(weight), fmt, New RectangleF(0, 40, Me.cEquipment(cpart).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                            Case 2 '兜
                                Calc.DrawText(gr, "防御=" & CStr(tmp5) & " 重量=" & CStr(tmp_weight), fmt, New RectangleF(0, 40, Me.cEquipment(cpart).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                            Case 3 '盾
                                Calc.DrawText(gr, "回避=" & CStr(tmp5) & " 重量=" & CStr(tmp_weight), fmt, New RectangleF(0, 40, Me.cEquipment(cpart).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                        End Select
                    End If

                Else
                    Calc.DrawText(gr, buki(cpart) & "(装備不可)", fmt_basic, New RectangleF(0, 0, Me.cEquipment(cpart).Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                End If
            End If
        End Using
        Me.cEquipment(cpart).Refresh()

        fmt_basic.Dispose()
    End Sub

    Private Sub viewequipmentinfo(ByVal cpid As Integer)
        Const fname As String = "MS UI Gothic"
        Dim fmt As Font
        fmt = New Font(fname, 12)
        Dim rec As Rectangle
        rec = New Rectangle(550, 25, 240, 400)

        Using gr As Graphics = Graphics.FromImage(Disp.Image)
            gr.DrawImage(GameData.Images.GetImage("編成"), 320 + rec.Left, 0 + rec.Top, rec, GraphicsUnit.Pixel)

            If cpid > 0 Then
                Calc.FillShade(gr, New Point(320 + rec.Left, 0 + rec.Top), New Size(rec.Width, rec.Height), Color.Black, 50)

                Dim ci As StatBlock = GameData.Progress.GetSailor(cpid)

                Dim si As StatBlock3 = GameData.Index.GetJob(ci.RaceId)

                Dim job As String = ""
                If cpid = 100 Then
                    job = "プレイヤー"
                Else
                    job = si.ImageKey
                End If

                Dim bmpsize As Size = GameData.Images.GetImageSize("縮小" & job)
                gr.DrawImage(GameData.Images.GetImage("縮小" & job), 320 + rec.Left, 0 + rec.Top + (49 - bmpsize.Height), New Rectangle(0, 0, bmpsize.Width, bmpsize.Height), GraphicsUnit.Pixel)

                Dim scstr(13) As String
                Dim cs As StatBlock = GameData.Progress.GetSailor(cpid)
                scstr(0) = GameData.Progress.GetTraitName(CType(cs.DietTrait, PartyRoster.Trait))
                scstr(1) = GameData.Progress.GetTraitName(CType(cs.CombatTrait, PartyRoster.Trait))
                scstr(2) = GameData.Progress.GetTraitName(CType(cs.RoleTrait, PartyRoster.Trait))
                scstr(3) = "職種 : " & si.Name

                GameData.Progress.GetSkillNames(cpid, scstr(4), scstr(5))

                Dim xx As ArrayList = GameData.Progress.GetPerkRows(cpid)
                Dim cnt As Integer = 0
                If xx.Count > 0 Then
                    For Each xt As Row In xx
                        scstr(6 + cnt) = xt.Cell(0)
                        cnt += 1
                    Next
                End If

                For index As Integer = 0 To scstr.Length - 1
                    If scstr(index) <> "" Then
                        Calc.DrawText(gr, scstr(index), fmt, New RectangleF(320 + rec.Left, 0 + rec.Top + 50 + index * 20, rec.Width, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                    End If
                Next
            End If

        End Using
        Disp.Refresh()

        fmt.Dispose()
    End Sub

    Private Sub viewequipmentinfo2(ByVal vnum As Integer)
        Const fname As String = "MS UI Gothic"
        Const fsize As Integer = 12

        Using gr As Graphics = Graphics.FromImage(Me.cDetailImage.Image)
            gr.DrawImage(Disp.Image, 0, 0, New Rectangle(Me.cDetailImage.Left, Me.cDetailImage.Top, Me.cDetailImage.Width, Me.cDetailImage.Height), GraphicsUnit.Pixel)

            Calc.FillShade(gr, New Point(0, 0), Me.cDetailImage.Size, Color.Black, 50)
            Calc.DrawFrame(gr, Me.cDetailImage.Width - 1, Me.cDetailImage.Height - 1, 1, Color.Gold)

            Dim ci As StatBlock = GameData.Progress.GetSailor(vnum)

            Dim scstr(12) As String
            scstr(0) = GameData.Progress.GetTraitName(CType(ci.DietTrait, PartyRoster.Trait))
            scstr(1) = GameData.Progress.GetTraitName(CType(ci.CombatTrait, PartyRoster.Trait))
            scstr(2) = GameData.Progress.GetTraitName(CType(ci.RoleTrait, PartyRoster.Trait))

            GameData.Progress.GetSkillNames(vnum, scstr(3), scstr(4))
            Dim xx As ArrayList = GameData.Progress.GetPerkRows(vnum)
            Dim cnt As Integer = 0

            For Each xt As Row In xx
                scstr(5 + cnt) = xt.Cell(0)
                cnt += 1
            Next

            Dim fmt2 As Font
            fmt2 = New Font(fname, fsize)

            Calc.DrawText(gr, "SP " & CStr(ci.MaxSp), fmt2, New RectangleF(1, 1, 145, 19), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            For index As Integer = 0 To scstr.Length - 1
                If scstr(index) <> "" Then
                    Calc.DrawText(gr, scstr(index), fmt2, New RectangleF(1, 1 + 20 + index * 20, 145, 19), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                End If
            Next

            fmt2.Dispose()
        End Using
        Me.cDetailImage.Refresh()
    End Sub

    Private Sub selectlist() Handles cList.PointerLeft
        Select Case Me.TargetKind
            Case ScreenMode.Members
                For i As Integer = 0 To Me.cEquipment.Length - 1
                    Me.viewequipment(Me.cPart, i, False)
                Next
                Me.drawequipment(Me.cPart)
                If Me.cPart = 0 Then
                    Me.cDetailImage.Visible = False
                Else
                    Me.viewequipmentinfo2(Me.cPart)
                    Me.cDetailImage.Refresh()
                End If
            Case ScreenMode.Formation
                Me.viewequipmentinfo(Me.cPart)
        End Select
    End Sub

    Private Sub selectlistValue(ByVal value As Integer, ByVal index As Integer) Handles cList.ItemPointed
        Select Case Me.TargetKind
            Case ScreenMode.Members
                Dim t As Integer = CInt(Me.cList.GetValue(value, "ID"))
                For i As Integer = 0 To Me.cEquipment.Length - 1
                    Me.viewequipment(t, i, False)
                Next
                Me.drawequipment(t)
                Me.viewequipmentinfo2(t)
                Me.cDetailImage.Visible = True
            Case ScreenMode.Formation
                Dim t As Integer = CInt(Me.cList.GetValue(value, "ID"))
                Me.viewequipmentinfo(t)
        End Select
    End Sub

    Private Sub selectlist2(ByVal value As Integer, ByVal index As Integer) Handles cList.SelectionChanged
        If Me.cList.IsChecked(value) = True Then
            Select Case Me.TargetKind
                Case ScreenMode.Crew
                    Me.TargetEquipmentKind = CType(Me.cList.GetValue(value, "ID"), PartyRoster.ShipRole)
                    Dim item1 As ArrayList = GameData.Progress.BuildRoleRows(Me.TargetEquipmentKind)
                    Me.cSubList1.SetItems(GameData.Table.GetColumns("船役職"), item1)
                    Me.cSubList1.Visible = True
                Case ScreenMode.Members
                    Me.cPart = CInt(Me.cList.GetValue(value, "ID"))
                    For i As Integer = 0 To Me.cEquipment.Length - 1
                        Me.cEquipmentInfo(i) = GameData.Progress.GetEquipableCategory(Me.cPart, CType(i, PartyRoster.ResourceKind))
                    Next
                Case ScreenMode.Formation
                    Me.cPart = CInt(Me.cList.GetValue(value, "ID"))
                    Dim item1 As ArrayList = GameData.Progress.BuildSkillRows(Me.cPart)
                    If item1.Count > 0 Then
                        Me.cSubList1.SetItems(GameData.Table.GetColumns("技リスト"), item1)
                        Me.cSubList1.Visible = True
                    Else
                        Me.cSubList1.Visible = False
                    End If
            End Select
        Else
            Select Case Me.TargetKind
                Case ScreenMode.Crew
                    Me.cSubList1.Visible = False
                Case ScreenMode.Members
                    Me.cPart = 0
                    For i As Integer = 0 To Me.cEquipment.Length - 1
                        Me.cEquipmentInfo(i) = 0
                    Next
                Case ScreenMode.Formation
                    Me.cPart = 0
                    Me.cSubList1.Visible = False
            End Select
        End If
        Me.cCMD.Active = False
    End Sub

    Private Sub equipment(ByVal sender As Object, ByVal mevnt As System.Windows.Forms.MouseEventArgs)
        Dim index As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        If mevnt.Button = MouseButtons.Left Then
            If Me.cEquipmentInfo(index) > 0 Then
                Me.SelectEquipment = index
                Dim name As String = ""
                Select Case index
                    Case 0 : name = "装備武器"
                    Case 1 : name = "装備鎧"
                    Case 2 : name = "装備兜"
                    Case 3 : name = "装備盾"
                End Select

                Dim msglist As ArrayList = GameData.Player.BuildUpgradeRows(Me.cPart, CType(index, PartyRoster.ResourceKind))
                If msglist.Count > 0 Then
                    Dim value As Integer
                    If showmsgdialogchose("どれを装備しますか？", msglist, name, value) = True Then
                        GameData.Player.UnequipCategory(Me.cPart, CType(Me.SelectEquipment, PartyRoster.ResourceKind))
                        GameData.Player.AssignEquipOwner(Me.cPart, value)
                        Me.viewequipment(Me.cPart, Me.SelectEquipment, False)
                        Me.drawequipment(Me.cPart)
                    End If
                Else
                    Me.SelectEquipment = -1
                    showmsgdialog("　", False)
                End If
            End If
        ElseIf mevnt.Button = MouseButtons.Right Then
            If Me.cEquipmentInfo(index) > 0 Then
                GameData.Player.UnequipCategory(Me.cPart, CType(index, PartyRoster.ResourceKind))
                Me.viewequipment(Me.cPart, index, True)
                Me.drawequipment(Me.cPart)
            End If
        End If
    End Sub

    Private Sub mauseover(ByVal sender As Object, ByVal mevnt As System.EventArgs)
        Dim index As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        If Me.cEquipmentInfo(index) > 0 Then
            Me.viewequipment(Me.cPart, index, True)
        End If
    End Sub

    Private Sub mauseleave(ByVal sender As Object, ByVal mevnt As System.EventArgs)
        Dim index As Integer = CType(CType(sender, PictureBox).Tag, Integer)
        If Me.cEquipmentInfo(index) > 0 Then
            Me.viewequipment(Me.cPart, index, False)
        End If
    End Sub

    Private Sub selectcancel() Handles cSubList1.PointerLeft
        If Me.TargetKind = ScreenMode.Formation Then Me.cDetailImage.Visible = False
    End Sub

    Private Sub selectlistthink(ByVal value As Integer, ByVal index As Integer) Handles cSubList1.ItemPointed
        If Me.TargetKind = ScreenMode.Formation Then
            Dim thinkparam As Integer = CInt(Me.cSubList1.GetValue(value, "ID"))
            If thinkparam < 1000 Then
                Dim effects As Collection = GameData.Progress.GetSkillEffects(thinkparam)
                If effects.Count > 0 Then
                    Dim fmt As Font = New Font("MS UI Gothic", 12)
                    Using gr As Graphics = Graphics.FromImage(Me.cDetailImage.Image)
                        gr.DrawImage(Disp.Image, 0, 0, New Rectangle(Me.cDetailImage.Left, Me.cDetailImage.Top, Me.cDetailImage.Width, Me.cDetailImage.Height), GraphicsUnit.Pixel)
                        Calc.FillShade(gr, New Point(0, 0), Me.cDetailImage.Size, Color.Black, 50)
                        Calc.DrawFrame(gr, Me.cDetailImage.Width - 1, Me.cDetailImage.Height - 1, 1, Color.Gold)

                        Dim cnt As Integer = 0
                        For Each y As StatsRecord In effects
                            Dim msg As String = GameData.Progress.GetEffectName(y.EffectKind)
                            Select Case y.EffectKind
                                Case 17
                                    If y.SkillId = 44 Then
                                        msg = "全体に65％で命中"
                                    ElseIf y.SkillId = 81 Then
                                        msg = "何かが起こる"
                                    End If
                                Case 16
                                    msg = msg & "(成功率" & y.Amount & "％)"
                                Case 1 To 9
                                    If y.TargetSide = 0 Then
                                        If y.TargetRange = 0 Then
                                            msg = "単体" & msg & y.Amount & "％"
                                        ElseIf y.TargetRange = 1 Then
                                            msg = "味方全体" & msg & y.Amount & "％"
                                        Else
                                            msg = "味方同列" & msg & y.Amount & "％"
                                        End If
                                    Else
                                        If y.TargetRange = 0 Then
                                            msg = "単体" & msg & y.Amount & "％"
                                        ElseIf y.TargetRange = 1 Then
                                            msg = "敵全体" & msg & y.Amount & "％"
                                        Else
                                            msg = "敵同列" & msg & y.Amount & "％"
                                        End If
                                    End If
                                    msg = msg & "(" & y.Turns & "ターン継続)"
                            End Select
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

    Private Sub selectlistcmd(ByVal value As Integer, ByVal index As Integer) Handles cSubList1.SelectionChanged
        If Me.cSubList1.IsChecked(value) = True Then
            Select Case Me.TargetKind
                Case ScreenMode.Crew
                    Me.cCMD.Active = True
                    Me.cPart = CInt(Me.cSubList1.GetValue(value, "ID"))
                Case ScreenMode.Formation
                    Me.SelectThink = CInt(Me.cSubList1.GetValue(value, "ID"))
                    If GameData.Player.GetSecretBooks() >= GameData.Progress.GetLearnCost(Me.SelectThink) Then
                        Me.cCMD.Active = True
                    Else
                        Me.cCMD.Active = False
                    End If
                Case ScreenMode.Members
            End Select
        Else
            Select Case Me.TargetKind
                Case ScreenMode.Crew
                    Me.cPart = 0
                Case ScreenMode.Formation
                    Me.SelectThink = 0
                Case ScreenMode.Members
            End Select
            Me.cCMD.Active = False
        End If
    End Sub

    Private Sub cmdsetBlue() Handles cCMD.Clicked
        Select Case Me.TargetKind
            Case ScreenMode.Members
                GameData.Player.UnequipCategory(Me.cPart, CType(Me.SelectEquipment, PartyRoster.ResourceKind))
                GameData.Player.AssignEquipOwner(Me.cPart, Me.SelectAbility)
                Me.viewequipment(Me.cPart, Me.SelectEquipment, False)
                Me.drawequipment(Me.cPart)
            Case ScreenMode.Crew
                GameData.Progress.ClearCrewRole(Me.cPart)
                GameData.Progress.AssignRole(Me.cPart, Me.TargetEquipmentKind)

                Dim item1 As ArrayList = GameData.CurrentVoyage.BuildCrewRoleRows()
                Me.cList.SetItems(GameData.Table.GetColumns("船員"), item1)
                Me.cSubList1.Visible = False
            Case ScreenMode.Formation
                Dim price As Integer = GameData.Progress.GetLearnCost(Me.SelectThink)
                GameData.Player.SpendSecretBooks(price)
                If Me.SelectThink = 10000 Then
                    GameData.Progress.IncreaseMaxSp(Me.cPart)
                ElseIf Me.SelectThink > 1000 Then
                    GameData.Progress.LearnPerk(Me.cPart, CType(Me.SelectThink - 1000, PartyRoster.CombatPerk))
                Else
                    GameData.Progress.LearnSkill(Me.cPart, Me.SelectThink)
                End If

                Dim item1 As ArrayList = GameData.Progress.BuildCrewRows(True)
                Me.cList.SetItems(GameData.Table.GetColumns("編成"), item1)
                Me.cSubList1.Visible = False
                Me.cPart = 0
                Me.viewequipmentinfo(0)
                GameData.DrawVoyageReport(Me.Disp)
        End Select
        Me.cCMD.Active = False
        Me.cCMD.ResetState()
    End Sub

    Private Sub delegateOK() Handles cMSG.Closed
        Me.echange = False
    End Sub

End Class
