Imports System.Runtime.InteropServices

Partial Public Class CaveScreen2
    Public Delegate Sub ReturnHandler()
    Public Delegate Sub ExpeditionHandler(ByVal clMember As Collection, ByVal CaveID As Integer, ByVal HavingItem As Row)

    ''' <summary>戻るボタンが押されたときに発生します</summary>
    Public Event ReturnRequested As ReturnHandler
    ''' <summary>実行ボタンが押されたときに発生します</summary>
    ''' <param name="clMember">探検に行くメンバー</param>
    ''' <param name="CaveID">洞窟の種類ID</param>
    ''' <param name="HavingItem">持ち物資金</param>
    Public Event ExpeditionRequested As ExpeditionHandler
    ''' <summary>画面</summary>
    Private WithEvents Disp As PictureBox
    ''' <summary>戻るボタン</summary>
    Private WithEvents cPort As ActionButton
    ''' <summary>洞窟一覧</summary>
    Private WithEvents cList As ItemList
    ''' <summary>人物一覧</summary>
    Private WithEvents cPersonList As ItemList
    ''' <summary>実行ボタン</summary>
    Private WithEvents cCMD As ActionButton
    ''' <summary>所持アイテムスロット</summary>
    Private memberSlot(3) As ItemSlider
    ''' <summary>メンバースロットのPBOX</summary>
    Private clMemberSlot(5) As PictureBox
    ''' <summary>メンバーの人物ID</summary>
    Private clMemberID(5) As Integer
    ''' <summary>選択された洞窟ID</summary>
    Private Selected As Integer
    ''' <summary>選択された人物ID</summary>
    Private SelectedPerson As Integer
    ''' <summary>人物詳細のPBOX</summary>
    Private cNSPic As PictureBox
    ''' <summary>アイテム個数表示ボタン</summary>
    Private clItemCMD(3) As ActionButton
    ''' <summary>アイテムの一個当たりの値段</summary>
    Private clPerItemUseSpace As Integer() = New Integer(3) {500, 250, 100, 100}
    ''' <summary>アイテムの一個当たりの重量</summary>
    Private clPerItemSpace As Integer() = New Integer(3) {2, 3, 1, 1}

    <DllImport("user32.dll", EntryPoint:="DestroyIcon")>
    Private Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function

    ''' <summary>洞窟探検画面を作成する</summary>
    ''' <param name="Form">表示を行うフォーム</param>
    ''' <remarks></remarks>
    Public Sub New(ByRef Form As Form)
        '画面BMP作成
        Me.Disp = New PictureBox
        Dim bm As New Bitmap(Form.Width, Form.Height)
        '画面イメージ作成
        Using g As Graphics = Graphics.FromImage(bm)
            g.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, bm.Width, bm.Height), GraphicsUnit.Pixel)
            g.DrawImage(GameData.Images.GetImage("洞窟探検"), 320, 0, New Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using
        '画面を設定する
        With Me.Disp
            .Location = New Point(0, 0)
            .Size = New Size(Form.Width, Form.Height)
            .Image = bm
            ' The screen stays disabled until Show enables it. The return button disables it
            ' again.
            .Enabled = False
            .Visible = True
        End With
        Form.Controls.Add(Me.Disp)

        '戻るボタン追加
        Me.cPort = New ActionButton(New Point(965, 602), New Size(150, 25))
        With Me.cPort
            .FontSize = 14
            .SetBackground(Me.Disp.Image)
            .Caption = "港に戻る"
        End With
        Me.Disp.Controls.Add(Me.cPort)

        '洞窟一覧・人物一覧追加
        Me.cList = New ItemList(New Point(345, 25), Me.Disp.Image, False)
        With Me.cList
            .FlickEnabled = False    'フリックを無効に
            .TwoLine = False    '二行表示を無効に
            .ScrollWidth = 21      'スクロールバーの幅を狭く
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
        End With
        Me.Disp.Controls.Add(Me.cList)
        Me.cPersonList = New ItemList(New Point(345, 250), Me.Disp.Image, False)
        With Me.cPersonList
            .FlickEnabled = False    'フリックを無効に
            .TwoLine = True    '二行表示を有効に
            .ScrollWidth = 21      'スクロールバーの幅を狭く
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
        End With
        Me.Disp.Controls.Add(Me.cPersonList)

        'メンバースロットPbox追加
        Dim Fbm(Me.clMemberSlot.Length - 1) As Bitmap
        For i As Integer = 0 To Me.clMemberSlot.Length - 1
            Me.clMemberSlot(i) = New PictureBox
            With Me.clMemberSlot(i)
                ' Slots 0-2 form the right column (x = 890) and slots 3-5 the left column (x =
                ' 690). Rows are at y = 250, 310 and 370.
                .Location = New Point(890 - (i \ 3) * 200, 250 + CInt(i Mod 3) * 60)
                .Size = New Size(180, 52)
                Fbm(i) = New Bitmap(.Size.Width, .Size.Height)
                .Image = Fbm(i)
                .Tag = i
                .AllowDrop = True
            End With
            AddHandler Me.clMemberSlot(i).DragOver, AddressOf Me.MemberSlot_DragOver
            AddHandler Me.clMemberSlot(i).DragDrop, AddressOf Me.MemberSlot_DragDrop
            AddHandler Me.clMemberSlot(i).MouseDown, AddressOf Me.MemberSlot_MouseDown
            AddHandler Me.clMemberSlot(i).GiveFeedback, AddressOf Me.MemberSlot_GiveFeedback
            AddHandler Me.clMemberSlot(i).MouseLeave, AddressOf Me.MemberSlot_MouseLeave
            AddHandler Me.clMemberSlot(i).MouseEnter, AddressOf Me.MemberSlot_MouseEnter
            AddHandler Me.clMemberSlot(i).MouseUp, AddressOf Me.MemberSlot_MouseUp
            Me.Disp.Controls.Add(Me.clMemberSlot(i))
            ' Drawn once here so that empty slots show their frame before any member is assigned.
            Me.MemberSlotRefresh(i)
        Next

        '所持アイテムスロット追加
        For i As Integer = 0 To Me.memberSlot.Length - 1
            Me.memberSlot(i) = New ItemSlider(New Point(820, 37 + i * 50), New Size(200, 20))
            With Me.memberSlot(i)
                .Visible = True
                .Value = 0
                .Maximum = 50
                .SetScrollImage(GameData.Images.GetImage("スクロール"))
                .SetBackground(Me.Disp.Image)
                .SlotIndex = i
                .AllowDrop = True
            End With
            AddHandler Me.memberSlot(i).NumberChanged, AddressOf Me.ItemSlot_ValueChanged
            Me.Disp.Controls.Add(Me.memberSlot(i))
            Me.clItemCMD(i) = New ActionButton(New Point(1020, 37 + i * 50), New Size(40, 20))
            With Me.clItemCMD(i)
                .FontSize = 14
                .BorderWidth = 0
                .BackAlpha = 20
                .FillColor = Color.Black
                .TextColor = Color.White
                ' These buttons only display the slider count and are not meant to be clicked.
                .Active = False
                .TextAlign = StringAlignment.Far
                .SetBackground(Me.Disp.Image)
                .Caption = "0"
                .AllowDrop = True
            End With
            Me.Disp.Controls.Add(Me.clItemCMD(i))
        Next
        '重量追加
        Dim pc() As String = {"薬", "肉", "果物", "薬草"}
        Dim f As New Font("MS UI Gothic", 12)
        Using g As Graphics = Graphics.FromImage(Me.Disp.Image)

            For i As Integer = 0 To Me.memberSlot.Length - 1
                g.DrawImage(GameData.Images.GetImage("拡大" & pc(i)), 788, 25 + i * 50, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
                '重量背景
                Calc.FillShade(g, New Point(820, 17 + i * 50), New Size(200, 20), Color.Black, 50)
                '文字枠追加
                Calc.DrawText(g, pc(i) & "(重量" & Me.clPerItemSpace(i) & ")", _
                                                              New RectangleF(820, 17 + i * 50, 100, 20), f, Color.White, _
                                                              StringAlignment.Near, StringAlignment.Center, False)
                Calc.DrawText(g, Me.clPerItemUseSpace(i) & "エニス", _
                                                              New RectangleF(920, 17 + i * 50, 100, 20), f, Color.White, _
                                                              StringAlignment.Near, StringAlignment.Far, False)
            Next

        End Using

        '人物詳細表示追加
        Dim nsBm As New Bitmap(250, 260)
        Me.cNSPic = New PictureBox
        With Me.cNSPic
            .Location = New Point(25, 250)
            .Size = New Size(nsBm.Width, nsBm.Height)
            .Image = nsBm
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.cNSPic)

        '実行ボタン
        Me.cCMD = New ActionButton(New Point(965, 562), New Size(150, 25))
        With Me.cCMD
            .FontSize = 14
            .SetBackground(Me.Disp.Image)
            .Caption = "実行"
            .Active = False
        End With
        Me.Disp.Controls.Add(Me.cCMD)

        Me.Disp.Refresh()
        AddHandler Me.cCMD.Clicked, AddressOf Me.RunButton_Clicked
    End Sub

    ''' <summary>探検できるかをチェックする</summary>
    Private Function CanStart() As Boolean
        CanStart = False

        '費用と重量と容量を集計する
        Dim MemberSpace As Integer = 0
        Dim MemberWeight As Integer = 0
        Dim cpMember As Integer = 0
        Dim adIt As Boolean = False
        For i As Integer = 0 To Me.clMemberID.Length - 1
            If Me.clMemberID(i) > 0 Then
                Dim PerData As StatBlock = GameData.Progress.GetSailor(Me.clMemberID(i))
                ' Carrying capacity is the sum of each member's ShotRooms, which the detail panel
                ' shows as 筋力. It is compared against member weight plus supply weight.
                cpMember += PerData.Strength
                MemberWeight += GameData.Player.SumEquippedWeight(Me.clMemberID(i))
                adIt = True
            End If
        Next
        For i As Integer = 0 To Me.memberSlot.Length - 1
            ' Weight uses clPerItemSpace and cost uses clPerItemUseSpace, the price. For example,
            ' 3 of item 0 add 3 * 2 = 6 weight and 3 * 500 = 1500 to the cost.
            MemberWeight += Me.clPerItemSpace(i) * Me.memberSlot(i).Value
            MemberSpace += Me.memberSlot(i).Value * Me.clPerItemUseSpace(i)
        Next

        '洞窟が選択され、重量が容量の範囲にある
        If Me.Selected > 0 AndAlso MemberWeight <= cpMember Then
            ' adIt is set only when at least one slot holds a member.
            If adIt Then
                Dim iMem As CaveDefinition = GameData.Index.GetCave(Me.Selected)
                ' The cave's own cost is added to the supply cost only here, so the money check
                ' below covers supplies plus cave cost.
                MemberSpace += GameData.Master.GetCaveCost(iMem.Rank)
                '所持金が足りているかチェック
                If MemberSpace <= GameData.Text.Money Then
                    CanStart = True
                End If
            End If
        End If

        '値を更新する
        Using Gr As Graphics = Graphics.FromImage(Me.Disp.Image)
            Dim f As New Font("MS UI Gothic", 14)
            Dim Area As New Rectangle(500, 500, 150, 25)
            ' Area is given in the coordinates of the 洞窟探検 image. That image is drawn at x = 320
            ' on the screen, so 320 is added to place it. Redrawing the background first erases
            ' the previous numbers before the shade and new text go on.
            Gr.DrawImage(GameData.Images.GetImage("洞窟探検"), 320 + Area.Left, _
             0 + Area.Top, _
             Area, GraphicsUnit.Pixel)
            Calc.FillShade(Gr, New Point(320 + Area.Left, 0 + Area.Top), _
                 Area.Size, Color.Black, 50)
            ' The weight is drawn in red when it exceeds capacity.
            If MemberWeight > cpMember Then
                Calc.DrawText(Gr, MemberWeight, New RectangleF(320 + Area.Left, 0 + Area.Top, 70, 25), f, Color.Red, _
                                                              StringAlignment.Far, StringAlignment.Center, False)
            Else
                Calc.DrawText(Gr, MemberWeight, New RectangleF(320 + Area.Left, 0 + Area.Top, 70, 25), f, Color.White, _
                                                              StringAlignment.Far, StringAlignment.Center, False)
            End If
            '枠文字
            Calc.DrawText(Gr, "/", New RectangleF(320 + Area.Left + 70, 0 + Area.Top, 20, 25), f, Color.White, _
                                                         StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(Gr, cpMember, New RectangleF(320 + Area.Left + 90, 0 + Area.Top, 60, 25), f, Color.White, _
                                                         StringAlignment.Near, StringAlignment.Center, False)
            f.Dispose()
        End Using
        Me.Disp.Refresh()
    End Function

    ''' <summary>実行ボタンが押されたときに発生する</summary>
    Private Sub RunButton_Clicked(ByVal value As Integer)
        If Not Me.CanStart() Then
            Exit Sub
        End If
        '探検に行くメンバー
        Dim clMember As New Collection
        For i As Integer = 0 To Me.clMemberID.Length - 1
            If Me.clMemberID(i) > 0 Then
                Dim PerData As StatBlock = GameData.Progress.GetSailor(Me.clMemberID(i))
                ' 人物ID, スロット, 体力, 筋力, SP
                Dim member As New Colony(Me.clMemberID(i), i, PerData.Vitality, PerData.Strength, PerData.MaxSp, "王国見聞録")
                ' 性格（食事・体格と戦い方）
                member.DietTrait = PerData.DietTrait
                member.CombatTrait = PerData.CombatTrait
                clMember.Add(member, "ID" & CStr(Me.clMemberID(i)))
            End If
        Next
        '持ち物と費用（CanStart と同じ計算）
        Dim HavingItem As New Row(3)
        Dim MemberSpace As Integer = GameData.Master.GetCaveCost(GameData.Index.GetCave(Me.Selected).Rank)
        For i As Integer = 0 To Me.memberSlot.Length - 1
            HavingItem.SetCell(i, Me.memberSlot(i).Value)
            MemberSpace += Me.memberSlot(i).Value * Me.clPerItemUseSpace(i)
        Next
        GameData.Text.SubtractMoney(MemberSpace)
        Me.Disp.Enabled = False
        RaiseEvent ExpeditionRequested(clMember, Me.Selected, HavingItem)
    End Sub

    ''' <summary>戻るボタンが押されたときに発生する</summary>
    Private Sub PortButton_Clicked() Handles cPort.Clicked
        Me.Disp.Enabled = False
        RaiseEvent ReturnRequested()
    End Sub

    ''' <summary>人物の詳細を表示する</summary>
    Private Sub DrawMemberDetail(ByVal PerID As Integer)
        Dim buf(), cap() As String
        Dim f As New Font("MS UI Gothic", 12)

        'フレーム枠追加
        cap = New String() {"Lv", "体力", "筋力", "敏捷", "知性", "精神", "魅力", "SP", "武器", "鎧", "兜", "盾"}
        ReDim buf(cap.Length - 1)
        Dim his(12) As String
        Using g As Graphics = Graphics.FromImage(Me.cNSPic.Image)
            With Me.cNSPic
                ' The panel's background is copied from the part of the screen it covers, so the
                ' shade over it looks translucent.
                g.DrawImage(Me.Disp.Image, 0, 0, New Rectangle(.Left, .Top, .Width, .Height), GraphicsUnit.Pixel)
            End With
            Calc.FillShade(g, New Point(0, 0), Me.cNSPic.Size, Color.Black, 50)
            Calc.DrawFrame(g, Me.cNSPic.Size.Width - 1, Me.cNSPic.Size.Height - 1, 1, Color.Gold)

            If PerID > 0 Then
                Dim PerData As StatBlock = GameData.Progress.GetSailor(PerID)
                With PerData
                    ' Rows 0-7 of buf are stats. Rows 8-11 are filled by the equipment loop below
                    ' to match the 武器, 鎧, 兜 and 盾 captions.
                    buf(0) = .Level & "(" & GameData.Progress.GetExperienceGauge(.CrewId) & ")"
                    buf(1) = CStr(.Vitality)
                    buf(2) = CStr(.Strength)
                    buf(3) = CStr(.Agility)
                    buf(4) = CStr(.Intelligence)
                    buf(5) = CStr(.Spirit)
                    buf(6) = CStr(.Charm)
                    buf(7) = CStr(.MaxSp)
                End With
                ' his holds 13 rows: 0-2 traits, 3-4 skills, and perks from row 5 on. Empty rows
                ' are skipped when drawing.
                his(0) = GameData.Progress.GetTraitName(PerData.DietTrait)
                his(1) = GameData.Progress.GetTraitName(PerData.CombatTrait)
                his(2) = GameData.Progress.GetTraitName(PerData.RoleTrait)
                GameData.Progress.GetSkillNames(PerID, his(3), his(4))

                Dim MeiSc As ArrayList = GameData.Progress.GetPerkRows(PerID)
                Dim n As Integer = 0
                For Each d As Row In MeiSc
                    his(5 + n) = d.Cell(0)
                    n += 1
                Next

                For i As Integer = 0 To 3
                    Dim ItemID As Integer = GameData.Progress.GetEquipableCategory(PerID, CType(i, PartyRoster.ResourceKind))
                    ' A resource value of 0 marks a slot this person cannot equip. Otherwise the
                    ' equipped item's name is shown when an equip idCounter exists.
                    If ItemID > 0 Then
                        Dim sst As IdLabelPair = GameData.Index.GetEquipmentCategory(ItemID)
                        Dim st As String = ""
                        Dim sID As Integer = GameData.Player.FindEquippedEntryId(PerID, CType(i, PartyRoster.ResourceKind))
                        If sID > 0 Then
                            Dim UN As Integer, FR As Integer, Ag As Integer
                            GameData.Player.ReadEntryStats(sID, st, UN, FR, Ag)
                            buf(8 + i) = st
                        End If
                    Else
                        buf(8 + i) = "装備不可"
                    End If
                Next

                For i As Integer = 0 To cap.Length - 1
                    Calc.DrawText(g, cap(i), New RectangleF(1, 1 + i * 20, 50, 19), f, Color.White, _
                          StringAlignment.Near, StringAlignment.Center, False)
                    ' Stats (rows 0-7) are right-aligned in a narrow column. Equipment names (rows
                    ' 8-11) are left-aligned in a wider column.
                    If i <= 7 Then
                        Calc.DrawText(g, buf(i), New RectangleF(40, 1 + i * 20, 60, 19), f, Color.White, _
                          StringAlignment.Far, StringAlignment.Center, False)
                    Else
                        Calc.DrawText(g, buf(i), New RectangleF(50, 1 + i * 20, 120, 19), f, Color.White, _
                             StringAlignment.Near, StringAlignment.Center, False)
                    End If
                Next

                For i As Integer = 0 To his.Length - 1
                    If his(i) <> "" Then
                        Calc.DrawText(g, his(i), New RectangleF(100, 1 + i * 20, 145, 19), f, Color.White, _
                              StringAlignment.Far, StringAlignment.Center, False)
                    End If
                Next

            End If
        End Using

        Me.cNSPic.Refresh()
        f.Dispose()
    End Sub

    ''' <summary>メンバースロットの表示を行う</summary>
    Private Sub MemberSlotRefresh(ByVal Index As Integer)
        Dim f As New Font("MS UI Gothic", 14)

        Using Gr As Graphics = Graphics.FromImage(Me.clMemberSlot(Index).Image)
            With Me.clMemberSlot(Index)
                ' Slot positions are screen coordinates. Subtracting 320 maps them back into the
                ' 洞窟探検 image, which starts at x = 320, so the slot shows the piece of background
                ' it covers.
                Gr.DrawImage(GameData.Images.GetImage("洞窟探検"), 0 + 0, 0 + 0, _
                             New Rectangle(.Left - 320, .Top - 0, .Width, .Height), GraphicsUnit.Pixel)
                Calc.FillShade(Gr, New Point(0, 0), .Size, Color.Black, 50)
                Calc.DrawFrame(Gr, .Size.Width - 1, .Size.Height - 1, 1, Color.Gold)

                ' An idCounter of 0 means an empty slot, which keeps only the shaded frame.
                If Me.clMemberID(Index) > 0 Then
                    Dim ist As String = "縮小" & GameData.Progress.GetImageKey(Me.clMemberID(Index))
                    Dim scPers As StatBlock = GameData.Progress.GetSailor(Me.clMemberID(Index))
                    Dim Size As Size = GameData.Images.GetImageSize(ist)
                    ' The portrait is bottom-aligned inside the 52-pixel slot by offsetting it by
                    ' 49 minus its height.
                    Gr.DrawImage(GameData.Images.GetImage(ist), 1 + 0, 0 + (49 - Size.Height), _
                                 New Rectangle(0, 0, Size.Width, Size.Height), GraphicsUnit.Pixel)

                    '文字枠追加
                    Dim fo As String = GameData.Progress.GetCrewName(Me.clMemberID(Index))
                    Calc.DrawText(Gr, fo, New RectangleF(80, 2, 100, 50), f, Color.White, _
                          StringAlignment.Near, StringAlignment.Center, False)

                End If

            End With
        End Using

        '更新する
        Me.clMemberSlot(Index).Refresh()
        f.Dispose()
    End Sub

    ''' <summary>人物一覧からドラッグ</summary>
    Private Sub PersonList_DragStarted(ByVal Index As Integer, ByVal sd As PictureBox) Handles cPersonList.DragStarted
        Me.SelectedPerson = CInt(Me.cPersonList.GetValue(Index, "ID"))
        ' DoDragDrop does not return until the drag ends, so the cursor below is set only after
        ' the drop or cancel. SelectedPerson is stored first because the feedback handlers build
        ' the drag cursor from it while the drag is in progress.
        Dim HoviDrag As DragDropEffects = sd.DoDragDrop("人物:" & CStr(Me.SelectedPerson), _
            DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)
        Dim kkIc As Icon
        Dim ist As String = "縮小" & GameData.Progress.GetImageKey(Me.SelectedPerson)
        Dim bm As Bitmap = GameData.Images.GetImage(ist)
        kkIc = Me.IconFromImage(bm, 2, True)
        Dim kkCursor As New Cursor(kkIc.Handle)
        Cursor.Current = kkCursor
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then DestroyIcon(kkIc.Handle) ' user32 は Windows にだけある
    End Sub

    ''' <summary>ドロップ中の処理</summary>
    Private Sub PersonList_DragFeedback(ByVal sender As Object, ByVal e As GiveFeedbackEventArgs) Handles cPersonList.DragFeedback
        ' Default cursors are turned off so the portrait cursor set below is the one shown. Copy
        ' shows the plain portrait, Move a blue circle, and anything else a red cross.
        e.UseDefaultCursors = False
        Dim kkIc As Icon
        Dim ist As String = "縮小" & GameData.Progress.GetImageKey(Me.SelectedPerson)
        If e.Effect = DragDropEffects.Copy Then
            kkIc = Me.IconFromImage(GameData.Images.GetImage(ist), 0, True)
        ElseIf e.Effect = DragDropEffects.Move Then
            kkIc = Me.IconFromImage(GameData.Images.GetImage(ist), 1, True)
        ElseIf e.Effect = DragDropEffects.None Then
            kkIc = Me.IconFromImage(GameData.Images.GetImage(ist), 2, True)
        Else
            kkIc = Me.IconFromImage(GameData.Images.GetImage(ist), 2, True)
        End If
        Dim kkCursor As New Cursor(kkIc.Handle)
        Cursor.Current = kkCursor

        '作成されたアイコンの破棄
        DestroyIcon(kkIc.Handle)
    End Sub

    ''' <summary>イメージからアイコンを生成する</summary>
    Private Function IconFromImage(ByRef bm As Bitmap, ByVal MaskType As Integer, Optional ByVal Override As Boolean = False) As Icon
        Dim nikBm As New Bitmap(CInt(48), CInt(48))
        Dim buf As Icon
        Using gr As Graphics = Graphics.FromImage(nikBm)
            ' Without Override the image is drawn at its own size and clipped to 48x48. With
            ' Override it is scaled to fill 48x48.
            If Not Override Then
                gr.DrawImage(bm, 0, 0, New Rectangle(0, 0, bm.Width, bm.Height), GraphicsUnit.Pixel)
            Else
                gr.DrawImage(bm, 0, 0, 48, 48)
            End If

            ' MaskType 0 draws no overlay, 1 a blue circle, and 2 a red cross. Other values leave
            ' the plain image.
            If MaskType = 0 Then
            ElseIf MaskType = 1 Then
                Dim myPen As New Pen(Color.Blue, 3)
                gr.DrawEllipse(myPen, 7, 7, 39, 39)
                myPen.Dispose()
            ElseIf MaskType = 2 Then
                Dim myPen As New Pen(Color.Red, 3)
                gr.DrawLine(myPen, 5, 5, 42, 42)
                gr.DrawLine(myPen, 42, 5, 5, 42)
                myPen.Dispose()
            End If
        End Using

        ' GetHicon creates an unmanaged icon handle that Icon.FromHandle does not take ownership
        ' of. Callers release it with DestroyIcon once the cursor has been set.
        buf = Icon.FromHandle(nikBm.GetHicon)
        IconFromImage = buf
        nikBm.Dispose()
    End Function

    ''' <summary>アイテムの個数が変わった時に発生する</summary>
    Private Sub ItemSlot_ValueChanged(ByVal Index As Integer, ByVal Count As Integer)
        Me.clItemCMD(Index).Caption = CStr(Count)
        Me.cCMD.Active = Me.CanStart
    End Sub

    ''' <summary>人物がDrag＆Dropされた時に発生する</summary>
    Private Sub MemberSlot_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim DropIndex As Integer = CInt(CType(sender, PictureBox).Tag)
        If e.Data.GetDataPresent(GetType(String)) Then
            Dim tmp As String = CStr(e.Data.GetData(GetType(String)))
            ' Both payloads carry the same form: "人物:" followed by an idCounter from the person list, or
            ' "移動:" followed by an idCounter from a member slot. Only the part after the colon is used.
            If tmp.StartsWith("人物:") OrElse tmp.StartsWith("移動:") Then
                Dim sd() As String = tmp.Split(New Char() {CChar(":")})
                If IsNumeric(sd(1)) Then
                    Dim id As Integer = CInt(sd(1))

                    ' Before the new idCounter is stored, any other slot already holding the dropped
                    ' person gets this slot's previous occupant, or 0 if it was empty. A person is
                    ' never listed twice, and dragging between filled slots swaps them. This loop
                    ' must run before the assignment below, while clMemberID(DropIndex) still
                    ' holds the old occupant.
                    For i As Integer = 0 To Me.clMemberID.Length - 1
                        If Me.clMemberID(i) = id AndAlso i <> DropIndex Then
                            If Me.clMemberID(DropIndex) > 0 Then
                                Me.clMemberID(i) = Me.clMemberID(DropIndex)
                            Else
                                Me.clMemberID(i) = 0
                            End If
                            Me.MemberSlotRefresh(i)
                        End If
                    Next
                    Me.clMemberID(DropIndex) = id
                    Me.MemberSlotRefresh(DropIndex)
                    Me.cCMD.Active = Me.CanStart
                End If
            End If
        End If
    End Sub

    ''' <summary>人物Drag＆Drop中の処理</summary>
    Private Sub MemberSlot_DragOver(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim DropIndex As Integer = CInt(CType(sender, PictureBox).Tag)
        ' Only string payloads with a numeric idCounter are accepted, as a move. Non-string data leaves
        ' the effect unchanged.
        If e.Data.GetDataPresent(GetType(String)) Then
            Dim tmp As String = CStr(e.Data.GetData(GetType(String)))
            If tmp.StartsWith("人物:") Then
                Dim sd() As String = tmp.Split(New Char() {CChar(":")})
                If IsNumeric(sd(1)) Then
                    e.Effect = DragDropEffects.Move
                Else
                    e.Effect = DragDropEffects.None
                End If
            ElseIf tmp.StartsWith("移動:") Then
                Dim sd() As String = tmp.Split(New Char() {CChar(":")})
                If IsNumeric(sd(1)) Then
                    e.Effect = DragDropEffects.Move
                Else
                    e.Effect = DragDropEffects.None
                End If
            Else
                e.Effect = DragDropEffects.None
            End If
        End If
    End Sub

    ''' <summary>洞窟が選択された時に発生する</summary>
    Private Sub CaveList_SelectionChanged(ByVal Index As Integer, ByVal str As Integer) Handles cList.SelectionChanged
        If Me.cList.IsChecked(Index) Then
            Me.Selected = CInt(Me.cList.GetValue(Index, "ID"))
        Else
            ' Deselecting sets Selected to 0, which CanStart treats as no cave chosen.
            Me.Selected = 0
        End If
        Me.cCMD.Active = Me.CanStart
    End Sub

    ''' <summary>ドロップ中の処理</summary>
    Private Sub MemberSlot_GiveFeedback(ByVal sender As Object, ByVal e As GiveFeedbackEventArgs)
        Dim Index As Integer = CInt(CType(sender, PictureBox).Tag)

        e.UseDefaultCursors = False
        Dim kkIc As Icon
        Dim ist As String = "縮小" & GameData.Progress.GetImageKey(Me.SelectedPerson)
        If e.Effect = DragDropEffects.Copy Then
            kkIc = Me.IconFromImage(GameData.Images.GetImage(ist), 0, True)
        ElseIf e.Effect = DragDropEffects.Move Then
            kkIc = Me.IconFromImage(GameData.Images.GetImage(ist), 1, True)
        ElseIf e.Effect = DragDropEffects.None Then
            kkIc = Me.IconFromImage(GameData.Images.GetImage(ist), 2, True)
        Else
            kkIc = Me.IconFromImage(GameData.Images.GetImage(ist), 2, True)
        End If
        Dim kkCursor As New Cursor(kkIc.Handle)
        Cursor.Current = kkCursor

        '作成されたアイコンの破棄
        DestroyIcon(kkIc.Handle)
    End Sub

    ''' <summary>人物がマウスダウンした時に発生する(移動用)</summary>
    Private Sub MemberSlot_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim Index As Integer = CInt(CType(sender, PictureBox).Tag)
        ' Only a left press on a filled slot starts a move drag.
        If Me.clMemberID(Index) > 0 AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
            Me.SelectedPerson = Me.clMemberID(Index)
            Dim HoviDrag As DragDropEffects = Me.clMemberSlot(Index).DoDragDrop("移動:" & CStr(Me.SelectedPerson), _
                DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)
            Dim kkIc As Icon
            Dim ist As String = "縮小" & GameData.Progress.GetImageKey(Me.SelectedPerson)
            kkIc = Me.IconFromImage(GameData.Images.GetImage(ist), 2, True)
            Dim kkCursor As New Cursor(kkIc.Handle)
            Cursor.Current = kkCursor
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then DestroyIcon(kkIc.Handle) ' user32 は Windows にだけある
        End If
    End Sub

    ''' <summary>人物が右ボタンを押された時に発生する(クリア用)</summary>
    Private Sub MemberSlot_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim Index As Integer = CInt(CType(sender, PictureBox).Tag)
        ' A right click empties a filled slot.
        If Me.clMemberID(Index) > 0 AndAlso e.Button = Windows.Forms.MouseButtons.Right Then
            Me.clMemberID(Index) = 0
            Me.MemberSlotRefresh(Index)
            Me.cCMD.Active = Me.CanStart
        End If
    End Sub

    ''' <summary>人物一覧からポインタが離れた時に発生する</summary>
    Private Sub PersonList_PointerLeft() Handles cPersonList.PointerLeft
        Me.cNSPic.Visible = False
    End Sub

    ''' <summary>人物一覧の項目が指された時に発生する</summary>
    Private Sub PersonList_ItemPointed(ByVal Index As Integer, ByVal str As Integer) Handles cPersonList.ItemPointed
        Dim PerID As Integer = CInt(Me.cPersonList.GetValue(Index, "ID"))

        Me.DrawMemberDetail(PerID)
        Me.cNSPic.Visible = True
    End Sub

    ''' <summary>メンバースロットのENTERイベント</summary>
    Private Sub MemberSlot_MouseEnter(ByVal Sender As Object, ByVal E As EventArgs)
        Dim PB As PictureBox = CType(Sender, PictureBox)
        Dim Index As Integer = CInt(PB.Tag)

        If Me.clMemberID(Index) > 0 Then
            Me.DrawMemberDetail(Me.clMemberID(Index))
            Me.cNSPic.Visible = True
        Else
            Me.cNSPic.Visible = False
        End If
    End Sub

    ''' <summary>メンバースロットのLEAVEイベント</summary>
    Private Sub MemberSlot_MouseLeave(ByVal Sender As Object, ByVal E As EventArgs)
        Me.cNSPic.Visible = False
    End Sub

    ''' <summary>洞窟一覧・人物一覧の更新をする</summary>
    Private Sub RefreshLists()
        ' Only the caves for the current port are listed.
        Dim cList As ArrayList = GameData.Master.GetCaveRows(GameData.Text.CurrentIsland)
        Me.cList.SetItems(GameData.Table.GetColumns("洞窟"), cList)
        Dim cPersonList As ArrayList = GameData.Progress.BuildTargetRows()
        Me.cPersonList.SetItems(GameData.Table.GetColumns("洞窟探索メンバー"), cPersonList)
    End Sub

    '外部からの呼び出し//////////////////////////////////////////////////////////////////////////

    ''' <summary>選択をすべて解除する</summary>
    Public Sub ClearSlots()
        ' 5 is the last index of clMemberID and clMemberSlot.
        For i As Integer = 0 To 5
            Me.clMemberID(i) = 0
            Me.MemberSlotRefresh(i)
        Next
    End Sub

    ''' <summary>画面を表示する</summary>
    Public Sub Show()
        Me.RefreshLists()

        '選択中の洞窟を解除する
        Me.Selected = 0
        ' Supply counts and the cave choice are reset on every Show. Member slots are not reset
        ' here.
        For i As Integer = 0 To Me.memberSlot.Length - 1
            Me.memberSlot(i).Value = 0
        Next
        For i As Integer = 0 To 5
            ' Members who are no longer joined are removed from their slots. Joined members stay
            ' where they were between visits.
            If Me.clMemberID(i) > 0 AndAlso GameData.Progress.IsJoined(Me.clMemberID(i)) = False Then
                '行動不能になっている場合は削除する
                Me.clMemberID(i) = 0
                Me.MemberSlotRefresh(i)
            End If
        Next
        GameData.DrawVoyageReport(Me.Disp)
        ' Called only to repaint the weight readout. Selected was just reset to 0, so the result
        ' is always False here, which matches disabling the run button next.
        Me.CanStart()
        Me.cCMD.Active = False
        With Me.Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub
End Class
