' Builds the cave expedition setup screen on the owner form: a full-size picture box holding a
' cave list, a person list, six member slots, four supply sliders with count labels, a member
' detail panel and run/return buttons. People are dragged into slots from the person list or
' between slots as string payloads "人物:id" or "移動:id", and the drop writes the id into clMemberID
' and redraws the slot. Every change to the cave choice, a slot or a slider calls CanStart, which
' totals weight, capacity and cost, repaints the weight readout and decides whether the run button
' is active. Running deducts the cost and raises ExpeditionRequested; the port button raises
' ReturnRequested. The screen starts disabled, and Show must be called to fill the lists, reset
' the selections and enable it.
Imports System.Runtime.InteropServices

Partial Public Class CaveScreen2
    ''' <summary>
    ''' Carries no data; the handler only signals that the player wants to leave the screen.
    ''' </summary>
    Public Delegate Sub ReturnHandler()
    ''' <summary>
    ''' clMember receives a Collection of Colony objects keyed "ID" &amp; person id, and HavingItem
    ''' receives a Row whose cells 0-3 hold the supply counts in slider order.
    ''' </summary>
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
    Private supplySliders(3) As ItemSlider
    ''' <summary>メンバースロットのPBOX</summary>
    Private clMemberSlot(5) As PictureBox
    ''' <summary>メンバーの人物ID</summary>
    Private clMemberID(5) As Integer
    ''' <summary>選択された洞窟ID</summary>
    Private selectedCaveId As Integer
    ''' <summary>選択された人物ID</summary>
    Private draggedMemberId As Integer
    ''' <summary>人物詳細のPBOX</summary>
    Private detailPanel As PictureBox
    ''' <summary>アイテム個数表示ボタン</summary>
    Private supplyCountLabels(3) As ActionButton
    ''' <summary>アイテムの一個当たりの値段</summary>
    Private supplyPrices As Integer() = New Integer(3) {500, 250, 100, 100}
    ''' <summary>アイテムの一個当たりの重量</summary>
    Private supplyWeights As Integer() = New Integer(3) {2, 3, 1, 1}

    ''' <summary>
    ''' Releases the unmanaged icon handles that IconFromImage creates through Bitmap.GetHicon once
    ''' a drag cursor has been built from them.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="DestroyIcon")>
    Private Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function

    ''' <summary>洞窟探検画面を作成する</summary>
    ''' <param name="owner">表示を行うフォーム</param>
    ''' <remarks></remarks>
    Public Sub New(ByRef owner As Form)
        '画面BMP作成
        Me.Disp = New PictureBox
        ' The canvas takes the owner's full Width and Height. The 出航 image fills it, and the
        ' 800x600 洞窟探検 image is drawn at x = 320. Every later redraw of the 洞窟探検 area relies on
        ' that 320 offset.
        Dim canvas As New Bitmap(owner.Width, owner.Height)
        '画面イメージ作成
        Using g As Graphics = Graphics.FromImage(canvas)
            g.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, canvas.Width, canvas.Height), GraphicsUnit.Pixel)
            g.DrawImage(GameData.Images.GetImage("洞窟探検"), 320, 0, New Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using
        '画面を設定する
        With Me.Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = canvas
            ' Disabled at construction so the screen and its child controls ignore input until
            ' Show enables it. RunButton_Clicked and PortButton_Clicked disable it again.
            .Enabled = False
            .Visible = True
        End With
        owner.Controls.Add(Me.Disp)

        '戻るボタン追加
        Me.cPort = New ActionButton(New Point(965, 602), New Size(150, 25))
        With Me.cPort
            .FontSize = 14
            ' Each child control is given Disp.Image itself, the same bitmap that the constructor
            ' and CanStart keep drawing onto, as its background.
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
        Dim slotImages(Me.clMemberSlot.Length - 1) As Bitmap
        For i As Integer = 0 To Me.clMemberSlot.Length - 1
            Me.clMemberSlot(i) = New PictureBox
            With Me.clMemberSlot(i)
                ' Integer division picks the column and Mod picks the row. Slots 0-2 sit in the
                ' right column at x = 890, and slots 3-5 sit in the left column at x = 690, 60 px
                ' apart. For example, i = 4 gives (690, 310).
                .Location = New Point(890 - (i \ 3) * 200, 250 + (i Mod 3) * 60)
                .Size = New Size(180, 52)
                slotImages(i) = New Bitmap(.Size.Width, .Size.Height)
                .Image = slotImages(i)
                ' Tag holds the slot index. Every slot handler reads it back with CInt to index
                ' clMemberSlot and clMemberID.
                .Tag = i
                .AllowDrop = True
            End With
            ' All six slots share one set of handlers and tell themselves apart only by Tag.
            AddHandler Me.clMemberSlot(i).DragOver, AddressOf Me.MemberSlot_DragOver
            AddHandler Me.clMemberSlot(i).DragDrop, AddressOf Me.MemberSlot_DragDrop
            AddHandler Me.clMemberSlot(i).MouseDown, AddressOf Me.MemberSlot_MouseDown
            AddHandler Me.clMemberSlot(i).GiveFeedback, AddressOf Me.MemberSlot_GiveFeedback
            AddHandler Me.clMemberSlot(i).MouseLeave, AddressOf Me.MemberSlot_MouseLeave
            AddHandler Me.clMemberSlot(i).MouseEnter, AddressOf Me.MemberSlot_MouseEnter
            AddHandler Me.clMemberSlot(i).MouseUp, AddressOf Me.MemberSlot_MouseUp
            Me.Disp.Controls.Add(Me.clMemberSlot(i))
            ' clMemberID is all zero at this point, so each slot is drawn as an empty shaded,
            ' framed box.
            Me.MemberSlotRefresh(i)
        Next

        '所持アイテムスロット追加
        For i As Integer = 0 To Me.supplySliders.Length - 1
            ' Each slider allows 0-50 units. Slider i sits at y = 37 + i * 50, and its count label
            ' sits at x = 1020 on the same row.
            Me.supplySliders(i) = New ItemSlider(New Point(820, 37 + i * 50), New Size(200, 20))
            With Me.supplySliders(i)
                .Visible = True
                .Value = 0
                .Maximum = 50
                .SetScrollImage(GameData.Images.GetImage("スクロール"))
                .SetBackground(Me.Disp.Image)
                .SlotIndex = i
                .AllowDrop = True
            End With
            ' NumberChanged passes the slider's index and new count to ItemSlot_ValueChanged,
            ' which updates the label and rechecks CanStart.
            AddHandler Me.supplySliders(i).NumberChanged, AddressOf Me.ItemSlot_ValueChanged
            Me.Disp.Controls.Add(Me.supplySliders(i))
            Me.supplyCountLabels(i) = New ActionButton(New Point(1020, 37 + i * 50), New Size(40, 20))
            With Me.supplyCountLabels(i)
                .FontSize = 14
                .BorderWidth = 0
                .BackAlpha = 20
                .FillColor = Color.Black
                .TextColor = Color.White
                ' Inactive, so the count label only displays a number and does not act as a
                ' button.
                .Active = False
                .TextAlign = StringAlignment.Far
                .SetBackground(Me.Disp.Image)
                .Caption = "0"
                .AllowDrop = True
            End With
            Me.Disp.Controls.Add(Me.supplyCountLabels(i))
        Next
        '重量追加
        Dim supplyNames() As String = {"薬", "肉", "果物", "薬草"}
        Dim f As New Font("MS UI Gothic", 12)
        Using g As Graphics = Graphics.FromImage(Me.Disp.Image)

            For i As Integer = 0 To Me.supplySliders.Length - 1
                ' The 32x32 icon goes at x = 788 left of the slider. The caption row at y = 17 + i
                ' * 50 sits 20 px above its slider. For example, i = 1 puts the caption at 67 and
                ' the slider at 87.
                g.DrawImage(GameData.Images.GetImage("拡大" & supplyNames(i)), 788, 25 + i * 50, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
                '重量背景
                Calc.FillShade(g, New Point(820, 17 + i * 50), New Size(200, 20), Color.Black, 50)
                '文字枠追加
                Calc.DrawText(g, supplyNames(i) & "(重量" & Me.supplyWeights(i) & ")", _
                                                              New RectangleF(820, 17 + i * 50, 100, 20), f, Color.White, _
                                                              StringAlignment.Near, StringAlignment.Center, False)
                ' Name with weight goes in the left 100 px of the caption row, and the unit price
                ' goes in the right 100 px.
                Calc.DrawText(g, Me.supplyPrices(i) & "エニス", _
                                                              New RectangleF(920, 17 + i * 50, 100, 20), f, Color.White, _
                                                              StringAlignment.Near, StringAlignment.Far, False)
            Next

        End Using

        '人物詳細表示追加
        Dim detailImage As New Bitmap(250, 260)
        Me.detailPanel = New PictureBox
        With Me.detailPanel
            .Location = New Point(25, 250)
            .Size = New Size(detailImage.Width, detailImage.Height)
            .Image = detailImage
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.detailPanel)

        '実行ボタン
        Me.cCMD = New ActionButton(New Point(965, 562), New Size(150, 25))
        With Me.cCMD
            .FontSize = 14
            .SetBackground(Me.Disp.Image)
            .Caption = "実行"
            ' Stays inactive until CanStart returns True after a cave, member or slider change.
            .Active = False
        End With
        Me.Disp.Controls.Add(Me.cCMD)

        Me.Disp.Refresh()
        ' Wired with AddHandler rather than Handles. The Integer that Clicked passes is ignored by
        ' RunButton_Clicked.
        AddHandler Me.cCMD.Clicked, AddressOf Me.RunButton_Clicked
    End Sub

    ''' <summary>探検できるかをチェックする</summary>
    Private Function CanStart() As Boolean
        ' Besides returning the verdict, the function always repaints the weight/capacity readout.
        ' Callers use the result to set cCMD.Active.
        CanStart = False

        '費用と重量と容量を集計する
        Dim totalCost As Integer = 0
        Dim totalWeight As Integer = 0
        Dim capacity As Integer = 0
        Dim hasMember As Boolean = False
        ' A slot counts only when its id is above 0. Each member adds Strength to capacity and
        ' equipped gear weight to totalWeight. For example, members with Strength 10 and 8
        ' carrying 5 and 4 give capacity 18 and weight 9.
        For i As Integer = 0 To Me.clMemberID.Length - 1
            If Me.clMemberID(i) > 0 Then
                Dim sailor As StatBlock = GameData.Progress.GetSailor(Me.clMemberID(i))
                ' Carrying capacity is the sum of each member's Strength, which the detail panel
                ' shows as 筋力. It is compared against member weight plus supply weight.
                capacity += sailor.Strength
                totalWeight += GameData.Player.SumEquippedWeight(Me.clMemberID(i))
                hasMember = True
            End If
        Next
        For i As Integer = 0 To Me.supplySliders.Length - 1
            ' Weight uses supplyWeights and cost uses supplyPrices, the price. For example,
            ' 3 of item 0 add 3 * 2 = 6 weight and 3 * 500 = 1500 to the cost.
            totalWeight += Me.supplyWeights(i) * Me.supplySliders(i).Value
            ' Continuing the example, 3 of item 0 bring the weight to 9 + 6 = 15, which is within
            ' 18, and add 1500 to the cost.
            totalCost += Me.supplySliders(i).Value * Me.supplyPrices(i)
        Next

        '洞窟が選択され、重量が容量の範囲にある
        If Me.selectedCaveId > 0 AndAlso totalWeight <= capacity Then
            ' hasMember is set only when at least one slot holds a member.
            If hasMember Then
                Dim cave As CaveDefinition = GameData.Index.GetCave(Me.selectedCaveId)
                ' The cave's rank sets an extra fee on top of the supply cost. Equal to the money
                ' on hand still passes.
                totalCost += GameData.Master.GetCaveCost(cave.Rank)
                '所持金が足りているかチェック
                If totalCost <= GameData.Text.Money Then
                    CanStart = True
                End If
            End If
        End If

        '値を更新する
        Using Gr As Graphics = Graphics.FromImage(Me.Disp.Image)
            Dim f As New Font("MS UI Gothic", 14)
            ' The 150 px readout is split into 70 px for the weight, 20 px for "/", and 60 px for
            ' the capacity. Its screen x is 320 + 500 = 820.
            Dim weightRect As New Rectangle(500, 500, 150, 25)
            ' weightRect is given in the coordinates of the 洞窟探検 image. That image is drawn at x = 320
            ' on the screen, so 320 is added to place it. Redrawing the background first erases
            ' the previous numbers before the shade and new text go on.
            Gr.DrawImage(GameData.Images.GetImage("洞窟探検"), 320 + weightRect.Left, _
             0 + weightRect.Top, _
             weightRect, GraphicsUnit.Pixel)
            Calc.FillShade(Gr, New Point(320 + weightRect.Left, 0 + weightRect.Top), _
                 weightRect.Size, Color.Black, 50)
            ' The weight turns red when it exceeds capacity, matching the case where CanStart
            ' returns False for weight.
            If totalWeight > capacity Then
                Calc.DrawText(Gr, totalWeight, New RectangleF(320 + weightRect.Left, 0 + weightRect.Top, 70, 25), f, Color.Red, _
                                                              StringAlignment.Far, StringAlignment.Center, False)
            Else
                Calc.DrawText(Gr, totalWeight, New RectangleF(320 + weightRect.Left, 0 + weightRect.Top, 70, 25), f, Color.White, _
                                                              StringAlignment.Far, StringAlignment.Center, False)
            End If
            '枠文字
            Calc.DrawText(Gr, "/", New RectangleF(320 + weightRect.Left + 70, 0 + weightRect.Top, 20, 25), f, Color.White, _
                                                         StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(Gr, capacity, New RectangleF(320 + weightRect.Left + 90, 0 + weightRect.Top, 60, 25), f, Color.White, _
                                                         StringAlignment.Near, StringAlignment.Center, False)
            f.Dispose()
        End Using
        ' Disp is refreshed so the new readout appears at once, even when the caller ignores the
        ' result.
        Me.Disp.Refresh()
    End Function

    ''' <summary>実行ボタンが押されたときに発生する</summary>
    Private Sub RunButton_Clicked(ByVal value As Integer)
        ' The check is repeated at click time, so money is taken only if the totals pass right
        ' now.
        If Not Me.CanStart() Then
            Exit Sub
        End If
        '探検に行くメンバー
        Dim members As New Collection
        For i As Integer = 0 To Me.clMemberID.Length - 1
            If Me.clMemberID(i) > 0 Then
                Dim sailor As StatBlock = GameData.Progress.GetSailor(Me.clMemberID(i))
                ' 人物ID, スロット, 体力, 筋力, SP
                Dim member As New Colony(Me.clMemberID(i), i, sailor.Vitality, sailor.Strength, sailor.MaxSp, "王国見聞録")
                ' 性格（食事・体格と戦い方）
                member.DietTrait = sailor.DietTrait
                member.CombatTrait = sailor.CombatTrait
                members.Add(member, "ID" & CStr(Me.clMemberID(i)))
            End If
        Next
        '持ち物と費用（CanStart と同じ計算）
        Dim supplies As New Row(3)
        ' The cost repeats CanStart's arithmetic and must stay in step with it. Otherwise the
        ' amount charged would differ from the amount that was checked against Money.
        Dim totalCost As Integer = GameData.Master.GetCaveCost(GameData.Index.GetCave(Me.selectedCaveId).Rank)
        For i As Integer = 0 To Me.supplySliders.Length - 1
            supplies.SetCell(i, Me.supplySliders(i).Value)
            totalCost += Me.supplySliders(i).Value * Me.supplyPrices(i)
        Next
        ' Money is deducted before the event is raised. Disabling Disp next stops a second click
        ' from charging again until Show re-enables the screen.
        GameData.Text.SubtractMoney(totalCost)
        Me.Disp.Enabled = False
        RaiseEvent ExpeditionRequested(members, Me.selectedCaveId, supplies)
    End Sub

    ''' <summary>戻るボタンが押されたときに発生する</summary>
    Private Sub PortButton_Clicked() Handles cPort.Clicked
        ' The screen is disabled before raising, so it takes no input again until Show is called.
        Me.Disp.Enabled = False
        RaiseEvent ReturnRequested()
    End Sub

    ''' <summary>人物の詳細を表示する</summary>
    Private Sub DrawMemberDetail(ByVal memberId As Integer)
        Dim values(), captions() As String
        Dim f As New Font("MS UI Gothic", 12)

        'フレーム枠追加
        captions = New String() {"Lv", "体力", "筋力", "敏捷", "知性", "精神", "魅力", "SP", "武器", "鎧", "兜", "盾"}
        ' values has one entry per caption, 12 in all. lines has 13 rows for the text drawn in the
        ' right column.
        ReDim values(captions.Length - 1)
        Dim lines(12) As String
        Using g As Graphics = Graphics.FromImage(Me.detailPanel.Image)
            With Me.detailPanel
                ' The panel first copies the part of Disp.Image that lies under it. This lets the
                ' shade look translucent over the screen and wipes the previous member's text.
                g.DrawImage(Me.Disp.Image, 0, 0, New Rectangle(.Left, .Top, .Width, .Height), GraphicsUnit.Pixel)
            End With
            Calc.FillShade(g, New Point(0, 0), Me.detailPanel.Size, Color.Black, 50)
            Calc.DrawFrame(g, Me.detailPanel.Size.Width - 1, Me.detailPanel.Size.Height - 1, 1, Color.Gold)

            ' With memberId 0 the panel keeps only the shaded gold frame.
            If memberId > 0 Then
                Dim sailor As StatBlock = GameData.Progress.GetSailor(memberId)
                With sailor
                    ' Rows 0-7 of values are stats. Rows 8-11 are filled by the equipment loop below
                    ' to match the 武器, 鎧, 兜 and 盾 captions.
                    values(0) = .Level & "(" & GameData.Progress.GetExperienceGauge(.CrewId) & ")"
                    values(1) = CStr(.Vitality)
                    values(2) = CStr(.Strength)
                    values(3) = CStr(.Agility)
                    values(4) = CStr(.Intelligence)
                    values(5) = CStr(.Spirit)
                    values(6) = CStr(.Charm)
                    values(7) = CStr(.MaxSp)
                End With
                ' lines holds 13 rows: 0-2 traits, 3-4 skills, and perks from row 5 on. Empty rows
                ' are skipped when drawing.
                lines(0) = GameData.Progress.GetTraitName(sailor.DietTrait)
                lines(1) = GameData.Progress.GetTraitName(sailor.CombatTrait)
                lines(2) = GameData.Progress.GetTraitName(sailor.RoleTrait)
                GameData.Progress.GetSkillNames(memberId, lines(3), lines(4))

                Dim perkRows As ArrayList = GameData.Progress.GetPerkRows(memberId)
                ' Perks take rows 5 and up of lines, one per perk in list order.
                Dim n As Integer = 0
                For Each d As Row In perkRows
                    lines(5 + n) = d.Cell(0)
                    n += 1
                Next

                ' i = 0-3 is cast to PartyRoster.ResourceKind and fills values 8-11. A category of
                ' 0 shows "装備不可". A usable slot with nothing equipped leaves its value unset.
                For i As Integer = 0 To 3
                    Dim equipType As Integer = GameData.Progress.GetEquipableCategory(memberId, CType(i, PartyRoster.ResourceKind))
                    If equipType > 0 Then
                        Dim equipTypeRecord As IdLabelPair = GameData.Index.GetEquipmentCategory(equipType)
                        Dim itemName As String = ""
                        Dim entryId As Integer = GameData.Player.FindEquippedEntryId(memberId, CType(i, PartyRoster.ResourceKind))
                        If entryId > 0 Then
                            Dim power As Integer, weight As Integer, hit As Integer
                            ' ReadEntryStats fills itemName through its ByRef argument. Power,
                            ' weight and hit are read but only the name is shown.
                            GameData.Player.ReadEntryStats(entryId, itemName, power, weight, hit)
                            values(8 + i) = itemName
                        End If
                    Else
                        values(8 + i) = "装備不可"
                    End If
                Next

                ' Rows are 20 px apart. Stats 0-7 are drawn in a narrow value column at x 40-100,
                ' and equipment names 8-11 get the wider 50-170 range.
                For i As Integer = 0 To captions.Length - 1
                    Calc.DrawText(g, captions(i), New RectangleF(1, 1 + i * 20, 50, 19), f, Color.White, _
                          StringAlignment.Near, StringAlignment.Center, False)
                    If i <= 7 Then
                        Calc.DrawText(g, values(i), New RectangleF(40, 1 + i * 20, 60, 19), f, Color.White, _
                          StringAlignment.Far, StringAlignment.Center, False)
                    Else
                        Calc.DrawText(g, values(i), New RectangleF(50, 1 + i * 20, 120, 19), f, Color.White, _
                             StringAlignment.Near, StringAlignment.Center, False)
                    End If
                Next

                ' The right-hand text shares the 20 px rows, so lines(i) sits beside caption row
                ' i. Row 12 lands at y = 241 and still fits the 260 px panel.
                For i As Integer = 0 To lines.Length - 1
                    If lines(i) <> "" Then
                        Calc.DrawText(g, lines(i), New RectangleF(100, 1 + i * 20, 145, 19), f, Color.White, _
                              StringAlignment.Far, StringAlignment.Center, False)
                    End If
                Next

            End If
        End Using

        Me.detailPanel.Refresh()
        f.Dispose()
    End Sub

    ''' <summary>メンバースロットの表示を行う</summary>
    Private Sub MemberSlotRefresh(ByVal Index As Integer)
        Dim f As New Font("MS UI Gothic", 14)

        Using Gr As Graphics = Graphics.FromImage(Me.clMemberSlot(Index).Image)
            With Me.clMemberSlot(Index)
                ' The slot background is cut from 洞窟探検 at the slot position minus the 320 offset.
                ' For example, slot 0 at (890, 250) copies source (570, 250).
                Gr.DrawImage(GameData.Images.GetImage("洞窟探検"), 0 + 0, 0 + 0, _
                             New Rectangle(.Left - 320, .Top - 0, .Width, .Height), GraphicsUnit.Pixel)
                Calc.FillShade(Gr, New Point(0, 0), .Size, Color.Black, 50)
                Calc.DrawFrame(Gr, .Size.Width - 1, .Size.Height - 1, 1, Color.Gold)

                If Me.clMemberID(Index) > 0 Then
                    Dim portraitKey As String = "縮小" & GameData.Progress.GetImageKey(Me.clMemberID(Index))
                    Dim sailor As StatBlock = GameData.Progress.GetSailor(Me.clMemberID(Index))
                    Dim imageSize As Size = GameData.Images.GetImageSize(portraitKey)
                    ' The portrait is bottom-aligned in the 52 px slot. A 40 px tall image is
                    ' drawn at y = 49 - 40 = 9.
                    Gr.DrawImage(GameData.Images.GetImage(portraitKey), 1 + 0, 0 + (49 - imageSize.Height), _
                                 New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)

                    '文字枠追加
                    Dim memberName As String = GameData.Progress.GetCrewName(Me.clMemberID(Index))
                    ' The name is drawn at x = 80, to the right of the portrait area.
                    Calc.DrawText(Gr, memberName, New RectangleF(80, 2, 100, 50), f, Color.White, _
                          StringAlignment.Near, StringAlignment.Center, False)

                End If

            End With
        End Using

        '更新する
        Me.clMemberSlot(Index).Refresh()
        f.Dispose()
    End Sub

    ''' <summary>人物一覧からドラッグ</summary>
    Private Sub PersonList_DragStarted(ByVal Index As Integer, ByVal source As PictureBox) Handles cPersonList.DragStarted
        ' The person list's ID column gives the id. It is stored before DoDragDrop so the feedback
        ' handlers can build the portrait cursor during the drag.
        Me.draggedMemberId = CInt(Me.cPersonList.GetValue(Index, "ID"))
        ' DoDragDrop does not return until the drag ends, so the cursor below is set only after
        ' the drop or cancel. draggedMemberId is stored first because the feedback handlers build
        ' the drag cursor from it while the drag is in progress.
        Dim dropEffect As DragDropEffects = source.DoDragDrop("人物:" & CStr(Me.draggedMemberId), _
            DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)
        ' After the drag ends, the cursor is set to the portrait with the red cross.
        Dim dragIcon As Icon
        Dim portraitKey As String = "縮小" & GameData.Progress.GetImageKey(Me.draggedMemberId)
        Dim portrait As Bitmap = GameData.Images.GetImage(portraitKey)
        dragIcon = Me.IconFromImage(portrait, 2, True)
        Dim dragCursor As New Cursor(dragIcon.Handle)
        Cursor.Current = dragCursor
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then DestroyIcon(dragIcon.Handle) ' user32 は Windows にだけある
    End Sub

    ''' <summary>ドロップ中の処理</summary>
    Private Sub PersonList_DragFeedback(ByVal sender As Object, ByVal e As GiveFeedbackEventArgs) Handles cPersonList.DragFeedback
        ' Turning off default cursors lets the handler show the portrait instead. Copy gets a
        ' plain portrait, Move gets a blue circle, and anything else gets a red cross.
        e.UseDefaultCursors = False
        Dim dragIcon As Icon
        Dim portraitKey As String = "縮小" & GameData.Progress.GetImageKey(Me.draggedMemberId)
        If e.Effect = DragDropEffects.Copy Then
            dragIcon = Me.IconFromImage(GameData.Images.GetImage(portraitKey), 0, True)
        ElseIf e.Effect = DragDropEffects.Move Then
            dragIcon = Me.IconFromImage(GameData.Images.GetImage(portraitKey), 1, True)
        ElseIf e.Effect = DragDropEffects.None Then
            dragIcon = Me.IconFromImage(GameData.Images.GetImage(portraitKey), 2, True)
        Else
            dragIcon = Me.IconFromImage(GameData.Images.GetImage(portraitKey), 2, True)
        End If
        Dim dragCursor As New Cursor(dragIcon.Handle)
        Cursor.Current = dragCursor

        '作成されたアイコンの破棄
        DestroyIcon(dragIcon.Handle)
    End Sub

    ''' <summary>イメージからアイコンを生成する</summary>
    Private Function IconFromImage(ByRef image As Bitmap, ByVal MaskType As Integer, Optional ByVal stretch As Boolean = False) As Icon
        ' Every icon is built on a fixed 48x48 canvas, whatever the source image size.
        Dim canvas As New Bitmap(48, 48)
        Dim result As Icon
        Using gr As Graphics = Graphics.FromImage(canvas)
            ' Without stretch the image is drawn at its own size and clipped to 48x48. With
            ' stretch it is scaled to fill 48x48.
            If Not stretch Then
                gr.DrawImage(image, 0, 0, New Rectangle(0, 0, image.Width, image.Height), GraphicsUnit.Pixel)
            Else
                gr.DrawImage(image, 0, 0, 48, 48)
            End If

            ' MaskType 0, and any value other than 1 or 2, leaves the portrait unmarked. 1 adds a
            ' blue circle and 2 adds a red X from corner to corner.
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

        ' GetHicon creates a new unmanaged handle, and Icon.FromHandle does not take ownership of
        ' it. That is why callers pass the handle to DestroyIcon. The bitmap can be disposed once
        ' the handle exists.
        result = Icon.FromHandle(canvas.GetHicon)
        IconFromImage = result
        canvas.Dispose()
    End Function

    ''' <summary>アイテムの個数が変わった時に発生する</summary>
    Private Sub ItemSlot_ValueChanged(ByVal Index As Integer, ByVal Count As Integer)
        Me.supplyCountLabels(Index).Caption = CStr(Count)
        ' Any count change can push weight over capacity or cost over money, so the run button is
        ' re-evaluated.
        Me.cCMD.Active = Me.CanStart
    End Sub

    ''' <summary>人物がDrag＆Dropされた時に発生する</summary>
    Private Sub MemberSlot_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        ' The target slot comes from Tag. Only string payloads starting with "人物:" or "移動:" and
        ' carrying a numeric id after the colon are accepted.
        Dim DropIndex As Integer = CInt(CType(sender, PictureBox).Tag)
        If e.Data.GetDataPresent(GetType(String)) Then
            Dim payload As String = CStr(e.Data.GetData(GetType(String)))
            If payload.StartsWith("人物:") OrElse payload.StartsWith("移動:") Then
                Dim parts() As String = payload.Split(New Char() {CChar(":")})
                If IsNumeric(parts(1)) Then
                    Dim id As Integer = CInt(parts(1))

                    ' If the id already sits in another slot, that slot receives whatever the
                    ' target held, or 0. For example, slot 0 holds 7 and slot 3 holds 9; dropping
                    ' 7 on slot 3 leaves slot 0 with 9 and slot 3 with 7.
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
                    ' The slot contents changed, so capacity and weight are recomputed and the run
                    ' button is updated.
                    Me.cCMD.Active = Me.CanStart
                End If
            End If
        End If
    End Sub

    ''' <summary>人物Drag＆Drop中の処理</summary>
    Private Sub MemberSlot_DragOver(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim DropIndex As Integer = CInt(CType(sender, PictureBox).Tag)
        ' Both prefixes with a numeric id give Move, and anything else gives None. Data that is
        ' not a string leaves Effect untouched.
        If e.Data.GetDataPresent(GetType(String)) Then
            Dim payload As String = CStr(e.Data.GetData(GetType(String)))
            If payload.StartsWith("人物:") Then
                Dim parts() As String = payload.Split(New Char() {CChar(":")})
                If IsNumeric(parts(1)) Then
                    e.Effect = DragDropEffects.Move
                Else
                    e.Effect = DragDropEffects.None
                End If
            ElseIf payload.StartsWith("移動:") Then
                Dim parts() As String = payload.Split(New Char() {CChar(":")})
                If IsNumeric(parts(1)) Then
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
    Private Sub CaveList_SelectionChanged(ByVal Index As Integer, ByVal column As Integer) Handles cList.SelectionChanged
        ' Only a checked row sets the cave. Unchecking it returns to the "no cave" state.
        If Me.cList.IsChecked(Index) Then
            Me.selectedCaveId = CInt(Me.cList.GetValue(Index, "ID"))
        Else
            ' Deselecting sets selectedCaveId to 0, which CanStart treats as no cave chosen.
            Me.selectedCaveId = 0
        End If
        Me.cCMD.Active = Me.CanStart
    End Sub

    ''' <summary>ドロップ中の処理</summary>
    Private Sub MemberSlot_GiveFeedback(ByVal sender As Object, ByVal e As GiveFeedbackEventArgs)
        Dim Index As Integer = CInt(CType(sender, PictureBox).Tag)

        ' Same cursor rules as PersonList_DragFeedback. Since MemberSlot_DragOver only sets Move
        ' or None, a slot shows either the circle or the cross.
        e.UseDefaultCursors = False
        Dim dragIcon As Icon
        Dim portraitKey As String = "縮小" & GameData.Progress.GetImageKey(Me.draggedMemberId)
        If e.Effect = DragDropEffects.Copy Then
            dragIcon = Me.IconFromImage(GameData.Images.GetImage(portraitKey), 0, True)
        ElseIf e.Effect = DragDropEffects.Move Then
            dragIcon = Me.IconFromImage(GameData.Images.GetImage(portraitKey), 1, True)
        ElseIf e.Effect = DragDropEffects.None Then
            dragIcon = Me.IconFromImage(GameData.Images.GetImage(portraitKey), 2, True)
        Else
            dragIcon = Me.IconFromImage(GameData.Images.GetImage(portraitKey), 2, True)
        End If
        Dim dragCursor As New Cursor(dragIcon.Handle)
        Cursor.Current = dragCursor

        '作成されたアイコンの破棄
        DestroyIcon(dragIcon.Handle)
    End Sub

    ''' <summary>人物がマウスダウンした時に発生する(移動用)</summary>
    Private Sub MemberSlot_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim Index As Integer = CInt(CType(sender, PictureBox).Tag)
        ' Only a left press on a filled slot starts a "移動:" drag. After the drag ends, the cursor
        ' is set to the crossed portrait.
        If Me.clMemberID(Index) > 0 AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
            Me.draggedMemberId = Me.clMemberID(Index)
            Dim dropEffect As DragDropEffects = Me.clMemberSlot(Index).DoDragDrop("移動:" & CStr(Me.draggedMemberId), _
                DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)
            Dim dragIcon As Icon
            Dim portraitKey As String = "縮小" & GameData.Progress.GetImageKey(Me.draggedMemberId)
            dragIcon = Me.IconFromImage(GameData.Images.GetImage(portraitKey), 2, True)
            Dim dragCursor As New Cursor(dragIcon.Handle)
            Cursor.Current = dragCursor
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then DestroyIcon(dragIcon.Handle) ' user32 は Windows にだけある
        End If
    End Sub

    ''' <summary>人物が右ボタンを押された時に発生する(クリア用)</summary>
    Private Sub MemberSlot_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim Index As Integer = CInt(CType(sender, PictureBox).Tag)
        ' A right click on a filled slot empties it, then the slot and the run button are
        ' refreshed.
        If Me.clMemberID(Index) > 0 AndAlso e.Button = Windows.Forms.MouseButtons.Right Then
            Me.clMemberID(Index) = 0
            Me.MemberSlotRefresh(Index)
            Me.cCMD.Active = Me.CanStart
        End If
    End Sub

    ''' <summary>人物一覧からポインタが離れた時に発生する</summary>
    Private Sub PersonList_PointerLeft() Handles cPersonList.PointerLeft
        Me.detailPanel.Visible = False
    End Sub

    ''' <summary>人物一覧の項目が指された時に発生する</summary>
    Private Sub PersonList_ItemPointed(ByVal Index As Integer, ByVal column As Integer) Handles cPersonList.ItemPointed
        ' Hovering a person row shows that person's details in the panel. PersonList_PointerLeft
        ' hides it again.
        Dim memberId As Integer = CInt(Me.cPersonList.GetValue(Index, "ID"))

        Me.DrawMemberDetail(memberId)
        Me.detailPanel.Visible = True
    End Sub

    ''' <summary>メンバースロットのENTERイベント</summary>
    Private Sub MemberSlot_MouseEnter(ByVal Sender As Object, ByVal E As EventArgs)
        Dim PB As PictureBox = CType(Sender, PictureBox)
        Dim Index As Integer = CInt(PB.Tag)

        ' An empty slot hides the panel rather than showing a blank frame.
        If Me.clMemberID(Index) > 0 Then
            Me.DrawMemberDetail(Me.clMemberID(Index))
            Me.detailPanel.Visible = True
        Else
            Me.detailPanel.Visible = False
        End If
    End Sub

    ''' <summary>メンバースロットのLEAVEイベント</summary>
    Private Sub MemberSlot_MouseLeave(ByVal Sender As Object, ByVal E As EventArgs)
        Me.detailPanel.Visible = False
    End Sub

    ''' <summary>洞窟一覧・人物一覧の更新をする</summary>
    Private Sub RefreshLists()
        ' Caves come from the current island. Both lists take their columns from the named table
        ' definitions and have rows whose "ID" column the handlers read.
        Dim caveRows As ArrayList = GameData.Master.GetCaveRows(GameData.Text.CurrentIsland)
        Me.cList.SetItems(GameData.Table.GetColumns("洞窟"), caveRows)
        Dim memberRows As ArrayList = GameData.Progress.BuildTargetRows()
        Me.cPersonList.SetItems(GameData.Table.GetColumns("洞窟探索メンバー"), memberRows)
    End Sub

    '外部からの呼び出し//////////////////////////////////////////////////////////////////////////

    ''' <summary>選択をすべて解除する</summary>
    Public Sub ClearSlots()
        ' Empties and redraws all six slots. cCMD.Active is not recomputed here.
        For i As Integer = 0 To 5
            Me.clMemberID(i) = 0
            Me.MemberSlotRefresh(i)
        Next
    End Sub

    ''' <summary>画面を表示する</summary>
    Public Sub Show()
        ' Lists are refilled first. The cave choice and all slider values are then reset, while
        ' members are kept across visits unless they are no longer joined.
        Me.RefreshLists()

        '選択中の洞窟を解除する
        Me.selectedCaveId = 0
        For i As Integer = 0 To Me.supplySliders.Length - 1
            Me.supplySliders(i).Value = 0
        Next
        For i As Integer = 0 To 5
            ' Members for whom IsJoined returns False are removed, so CanStart never counts them.
            If Me.clMemberID(i) > 0 AndAlso GameData.Progress.IsJoined(Me.clMemberID(i)) = False Then
                '行動不能になっている場合は削除する
                Me.clMemberID(i) = 0
                Me.MemberSlotRefresh(i)
            End If
        Next
        GameData.DrawVoyageReport(Me.Disp)
        ' Called only to repaint the weight readout. selectedCaveId was just reset to 0, so the result
        ' is always False here, which matches disabling the run button next.
        Me.CanStart()
        Me.cCMD.Active = False
        With Me.Disp
            ' BringToFront puts this screen above the owner's other controls before input is
            ' re-enabled.
            .BringToFront()
            .Enabled = True
        End With
    End Sub
End Class
