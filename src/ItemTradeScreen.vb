''' <summary>
''' Runs a post-expedition item screen over a keyed collection of found items ("ID" &amp; Serial)
''' and their trait records, walking the player through up to three passes: repair broken or cursed
''' items, identify unidentified equipment, then choose which items to acquire. Open picks the first
''' pass that has rows, and each command click applies the checked rows, sells every unchecked row
''' for money, removes sold items from the collection and moves to the next non-empty pass.
''' DrawSummary previews the same money arithmetic without side effects and enables the command only
''' when it is affordable. Completed is raised once no pass has rows left, which can happen inside
''' Open itself.
''' </summary>
Public Class ItemTradeScreen

    Public Event Completed As DoneHandler

    ''' <summary>
    ''' Full-window picture box that hosts every other control and whose Image is both the drawing
    ''' surface and the shared button background.
    ''' </summary>
    Private WithEvents Disp As PictureBox  '表示するピクチャーボックス

    'コントロール
    Private WithEvents cList As ItemListBox    'アイテムリスト
    ''' <summary>
    ''' Command button whose caption follows the current mode and whose Active flag is set by
    ''' DrawSummary from the affordability check.
    ''' </summary>
    Private WithEvents cCMD As ActionButton    'コマンドリスト
    Private WithEvents cAllCheck As ActionButton    'すべてにチェック
    Private WithEvents cReverse As ActionButton    'チェックを反転

    'オプション
    Private caveId As Integer

    ''' <summary>
    ''' Items keyed by "ID" &amp; Serial; sold items are removed from this same collection, so the
    ''' caller's collection shrinks as passes run.
    ''' </summary>
    Private items As Collection   'アイテム
    ''' <summary>
    ''' Trait records linked to items by ItemSerial; an item may have any number of them, including
    ''' none.
    ''' </summary>
    Private traits As Collection   '性格

    Private mode As String       'モード
    '"識別","売却","修理"

    Private tally As Counter

    ''' <summary>
    ''' Each rate is a fraction of an item's BasePrice; for BasePrice 1000, identifying costs 100, a
    ''' broken item sells for 500 and repairs for 300, a cursed one sells for 250 and repairs for
    ''' 500.
    ''' </summary>
    Private identifyRate As Double       '識別コスト
    Private brokenSellRate As Double       '売却コスト
    Private brokenRepairRate As Double       '修理コスト
    Private cursedSellRate As Double       '売却コスト
    Private cursedRepairRate As Double       '修理コスト

    ''' <summary>
    ''' Source area inside the cave image used to repaint the info panel background before each
    ''' summary redraw.
    ''' </summary>
    Private backSourceRect As Rectangle
    Private infoRect As Rectangle


    ''' <summary>
    ''' Builds the composited background once, then lays out the list and three buttons on it;
    ''' nothing is shown or enabled until Open runs.
    ''' </summary>
    Public Sub New(ByRef owner As Form)
        MyBase.New()

        Disp = New PictureBox
        ' The canvas matches the owner's size, so the fixed control coordinates below assume a
        ' large enough window.
        Dim canvas As New Bitmap(owner.Width, owner.Height)
        Using cg As Graphics = Graphics.FromImage(canvas)
            ' The voyage image fills the whole canvas first, and the cave image is layered on top
            ' starting at x 320, which is why backSourceRect subtracts 320.
            cg.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, canvas.Width, canvas.Height), GraphicsUnit.Pixel)
            cg.DrawImage(GameData.Images.GetImage("洞窟探検"), 320, 0, New Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = canvas
            ' Kept disabled so it takes no input while it sits behind other screens; Open enables
            ' it and the final click disables it again.
            .Enabled = False
            .Visible = True
        End With
        owner.Controls.Add(Disp)

        'コマンド（見出しは Open で決める）
        cCMD = New ActionButton(New Point(965, 562), New Size(150, 25))
        With cCMD
            .FontSize = 14
            ' Each button copies the canvas as its background, so it must be set after the canvas
            ' is composed.
            .SetBackground(Disp.Image)
            .Caption = "入手する"
        End With
        Disp.Controls.Add(cCMD)

        'すべてにチェック
        cAllCheck = New ActionButton(New Point(665, 562), New Size(140, 25))
        With cAllCheck
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "全てにチェック"
        End With
        Disp.Controls.Add(cAllCheck)

        'チェックを反転
        cReverse = New ActionButton(New Point(815, 562), New Size(140, 25))
        With cReverse
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "チェックを反転"
        End With
        Disp.Controls.Add(cReverse)

        'アイテムリスト(複数チェック)
        cList = New ItemListBox(New Point(345, 25), Disp.Image, True)
        With cList
            .VisibleRows = 20
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
        End With
        Disp.Controls.Add(cList)

        tally = New Counter("王国見聞録", 0)

        '価格に対する割合
        identifyRate = 0.1
        brokenSellRate = 0.5
        brokenRepairRate = 0.3
        cursedSellRate = 0.25
        cursedRepairRate = 0.5

        ' 情報欄は画面座標、背景は 洞窟探検 画像の座標（画像は x 320 に描いてある）
        infoRect = New Rectangle(345, 500, 300, 60)
        ' With infoRect at (345, 500), the source rectangle is (25, 500, 300, 60) in cave-image
        ' coordinates, the same pixels that appear under the panel on screen.
        backSourceRect = New Rectangle(infoRect.Left - 320, infoRect.Top, infoRect.Width, infoRect.Height)
    End Sub

    ''' <summary>
    ''' Produces one row per remaining item for the acquire pass, with no filtering, so an empty
    ''' collection yields an empty list and ends the screen.
    ''' </summary>
    Private Function BuildAcquireList() As ArrayList
        Dim list As New ArrayList

        For Each item As Combatant In items
            With item
                Dim row As New Row(5)
                Dim itemData As ShipRecord = GameData.Index.GetItem(.ItemId)
                ' Column 0 starts at 0, which the list treats as the unchecked state, and the last
                ' column holds the Serial read back by cList.GetValue(i, "ID").
                row.SetCell(0, 0)
                row.SetCell(1, itemData.Name)
                row.SetCell(2, GameData.Player.GetCategoryName(itemData.Category))
                ' The shown price is adjusted by the item's Price traits, and cCMD_Click and
                ' DrawSummary use the same formula for unchecked rows, so the preview matches the
                ' payout.
                Dim bonus As Integer = GetTraitBonus(.Serial, itemData.Category, EquipmentManager.StatKind.Price)
                row.SetCell(3, GameData.Player.ComputeStatValue(itemData, EquipmentManager.StatKind.Price, bonus))
                row.SetCell(4, GetTraitText(.Serial))
                row.SetCell(5, .Serial)
                list.Add(row)
            End With
        Next

        Return list
    End Function
    ''' <summary>
    ''' Lists only broken or cursed items; an item that is both is priced by the broken rates
    ''' because that test comes first.
    ''' </summary>
    Private Function BuildRepairList() As ArrayList
        Dim list As New ArrayList

        For Each item As Combatant In items
            With item
                If .IsBroken = True OrElse .IsCursed = True Then
                    Dim row As New Row(7)
                    Dim itemData As ShipRecord = GameData.Index.GetItem(.ItemId)
                    row.SetCell(0, 0)
                    row.SetCell(1, itemData.Name)
                    row.SetCell(2, GameData.Player.GetCategoryName(itemData.Category))
                    If .IsBroken = True Then
                        ' Sell and repair prices are BasePrice times a rate, so BasePrice 400
                        ' broken shows 200 to sell and 120 to repair.
                        row.SetCell(3, itemData.BasePrice * brokenSellRate)
                        row.SetCell(4, itemData.BasePrice * brokenRepairRate)
                    Else
                        row.SetCell(3, itemData.BasePrice * cursedSellRate)
                        row.SetCell(4, itemData.BasePrice * cursedRepairRate)
                    End If
                    row.SetCell(5, .GetStatusText)
                    ' Trait names of an unidentified item stay hidden by writing an empty string.
                    If .IsIdentified = True Then
                        row.SetCell(6, GetTraitText(.Serial))
                    Else
                        row.SetCell(6, "")
                    End If
                    row.SetCell(7, .Serial)
                    list.Add(row)
                End If
            End With
        Next

        Return list
    End Function
    ''' <summary>
    ''' Lists unidentified weapons, armor, shields and helmets; every other kind is skipped, so such
    ''' items never enter the identify pass.
    ''' </summary>
    Private Function BuildIdentifyList() As ArrayList
        Dim list As New ArrayList

        For Each item As Combatant In items
            With item
                Select Case .Kind
                    Case TimeSlot.SlotCategory.Weapon, TimeSlot.SlotCategory.Armor, TimeSlot.SlotCategory.Shield, TimeSlot.SlotCategory.Helmet
                        If .IsIdentified = False Then
                            Dim row As New Row(5)
                            row.SetCell(0, 0)
                            Dim itemData As ShipRecord = GameData.Index.GetItem(.ItemId)
                            row.SetCell(1, itemData.Name)
                            row.SetCell(2, GameData.Player.GetCategoryName(itemData.Category))
                            ' Column 3 is the full BasePrice, which is the amount paid if the row
                            ' is left unchecked and sold, and column 4 is the identify fee.
                            row.SetCell(3, itemData.BasePrice)
                            row.SetCell(4, itemData.BasePrice * identifyRate)
                            row.SetCell(5, .Serial)
                            list.Add(row)
                        End If

                End Select
            End With
        Next

        Return list
    End Function
    ''' <summary>
    ''' Counts and removes key items that are neither cursed nor broken.
    ''' </summary>
    Private Function RemoveUniqueItems() As Integer
        Dim removed As Integer = 0

        For Each item As Combatant In items
            With item
                If .Kind = TimeSlot.SlotCategory.KeyItem Then
                    If .IsCursed = False Then
                        If .IsBroken = False Then
                            removed = removed + 1
                            items.Remove("ID" & .Serial)
                        End If
                    End If

                End If
            End With
        Next

        Return removed
    End Function
    ''' <summary>
    ''' Removes every treasure item and returns its summed worth: full BasePrice when intact, half
    ''' when broken, three quarters when cursed, with a cursed check winning over broken.
    ''' </summary>
    Private Function RemoveSummons() As Integer
        Dim experience As Integer = 0   '召喚経験値

        For Each item As Combatant In items
            With item
                If .Kind = TimeSlot.SlotCategory.Treasure Then
                    Dim itemData As ShipRecord = GameData.Index.GetItem(.ItemId)
                    If .IsCursed = True Then
                        ' The product is a Double, and assigning the sum back to the Integer
                        ' rounds it, so BasePrice 101 cursed adds 75.75 and the running total is
                        ' rounded after each addition.
                        experience += itemData.BasePrice * 0.75
                    ElseIf .IsBroken = True Then
                        experience += itemData.BasePrice * 0.5
                    Else
                        experience += itemData.BasePrice
                    End If
                    '削除
                    items.Remove("ID" & .Serial)
                End If
            End With
        Next

        Return experience
    End Function


    ''' <summary>
    ''' Stores the inputs, then tries the passes in the fixed order repair, identify, acquire, and
    ''' shows the first one that has rows.
    ''' </summary>
    Public Sub Open(ByVal caveId As Integer, ByVal itemCollection As Collection, ByVal traitCollection As Collection)
        Me.caveId = caveId
        items = itemCollection
        traits = traitCollection

        '識別モードの売却モードの両方売るものがない場合は何も行わない

        Dim showScreen As Boolean = True    '表示するか否か
        ' Repair comes first so broken or cursed items are dealt with before being identified or
        ' kept.
        Dim repairList As ArrayList = BuildRepairList()
        If repairList.Count > 0 Then
            SetRepairMode()
            cList.SetItems(GameData.Table.GetColumns("修理アイテム"), repairList)
        Else
            Dim identifyList As ArrayList = BuildIdentifyList() '識別一覧
            If identifyList.Count > 0 Then
                '識別モード
                mode = "識別"
                cCMD.Caption = "鑑定する"
                cList.SetItems(GameData.Table.GetColumns("識別アイテム"), identifyList)
            Else
                '売却モード
                mode = "売却"
                cCMD.Caption = "入手する"
                Dim acquireList As ArrayList = BuildAcquireList() '売却一覧
                If acquireList.Count > 0 Then
                    cList.SetItems(GameData.Table.GetColumns("入手アイテム"), acquireList)
                Else
                    ' No pass has rows, so the screen is never brought forward and Completed is
                    ' raised directly from this call.
                    showScreen = False
                End If
            End If
        End If

        If showScreen = True Then
            '一覧がある場合前面に

            '背景を書き込んで表示
            GameData.DrawVoyageReport(Disp)
            Using g As Graphics = Graphics.FromImage(Disp.Image)
                g.DrawImage(GameData.Images.GetImage("洞窟探検"), infoRect.Left, infoRect.Top, backSourceRect, GraphicsUnit.Pixel)
                Disp.Refresh()
            End Using

            With Disp
                .BringToFront()
                .Enabled = True
            End With

            '残りのコスト等
            DrawSummary()
        Else
            '何も売却するものなし
            RaiseEvent Completed()
        End If
    End Sub

    Private Sub SetRepairMode()
        mode = "修理"
        cCMD.Caption = "修理する"
    End Sub

    ''' <summary>
    ''' Applies the current pass: checked rows are processed and cost money, unchecked rows are sold
    ''' and leave the item collection, then the next pass is chosen or the screen closes.
    ''' </summary>
    Private Sub cCMD_Click() Handles cCMD.Clicked
        '決定された

        '処理のコスト/リソース/処理したID
        Dim cost As Integer = 0  '処理コスト
        Dim resource As Integer = 0  'リソース
        Dim showScreen As Boolean = True    '表示するか否か
        Dim processed As Integer = 0 '処理数
        ' A failure anywhere in a row, such as a missing key in items, ends that row's processing
        ' without affecting the others.
        For i As Integer = 0 To cList.LastIndex
            '処理
            Try
                'データ
                Dim id As Integer = cList.GetValue(i, "ID")
                Dim item As Combatant = items("ID" & id)
                Dim itemData As ShipRecord = GameData.Index.GetItem(item.ItemId)

                If cList.IsChecked(i) = True Then
                    '選択まま

                    Select Case mode
                        Case "識別"
                            ' Each fee is added to an Integer, so the Double sum is rounded per
                            ' item rather than once at the end.
                            cost += itemData.BasePrice * identifyRate
                            item.MarkIdentified()
                        Case "売却"
                            'リソースを得る
                            Dim entry As Integer = GameData.Player.AddItemEntry(item.ItemId)
                            For Each trait As CounterTrio In traits
                                With trait
                                    If .ItemSerial = item.Serial Then
                                        GameData.Player.AddAffix(entry, .Kind)
                                    End If
                                End With
                            Next
                        Case "修理"
                            ' Repair clears only one flag, broken taking precedence, which matches
                            ' the order BuildRepairList priced it by.
                            If item.IsBroken = True Then
                                cost += itemData.BasePrice * brokenRepairRate
                                item.ClearBroken()
                            Else
                                cost += itemData.BasePrice * cursedRepairRate
                                item.ClearCursed()
                            End If
                    End Select
                Else
                    '必要リソースと持ちリソース
                    Select Case mode
                        Case "識別"
                            ' An unidentified item is sold at full BasePrice regardless of its
                            ' traits, unlike in the acquire pass.
                            resource += itemData.BasePrice
                        Case "売却"
                            Dim bonus As Integer = GetTraitBonus(item.Serial, itemData.Category, EquipmentManager.StatKind.Price)
                            resource += GameData.Player.ComputeStatValue(itemData, EquipmentManager.StatKind.Price, bonus)
                        Case "修理"
                            If item.IsBroken = True Then
                                resource += itemData.BasePrice * brokenSellRate
                            Else
                                resource += itemData.BasePrice * cursedSellRate
                            End If
                    End Select
                    ' Only sold items leave the collection, so processed items stay available to
                    ' the later passes.
                    items.Remove("ID" & item.Serial)
                End If
            Catch ex As Exception
            End Try
        Next

        ' Sales are credited before costs are debited; the command was only active if money plus
        ' sales covered the cost, as checked in DrawSummary.
        GameData.Text.AddMoney(resource)
        GameData.Text.SubtractMoney(cost)
        GameData.DrawVoyageReport(Disp)

        '再表示
        Select Case mode
            ' After identifying, the acquire pass follows; it is skipped straight to closing if no
            ' items remain.
            Case "識別"
                mode = "売却"
                cCMD.Caption = "入手する"
                Dim acquireList As ArrayList = BuildAcquireList()
                If acquireList.Count > 0 Then
                    cList.SetItems(GameData.Table.GetColumns("入手アイテム"), acquireList)
                Else
                    showScreen = False
                End If
            ' The acquire pass is always the last, so it closes the screen whatever was checked.
            Case "売却"
                showScreen = False
            ' After repairing, the same fallback chain as Open is used: identify if any rows,
            ' otherwise acquire, otherwise close.
            Case "修理"
                Dim identifyList As ArrayList = BuildIdentifyList() '識別一覧
                If identifyList.Count > 0 Then
                    mode = "識別"
                    cCMD.Caption = "鑑定する"
                    cList.SetItems(GameData.Table.GetColumns("識別アイテム"), identifyList)
                Else
                    mode = "売却"
                    cCMD.Caption = "入手する"
                    Dim acquireList As ArrayList = BuildAcquireList() '売却一覧
                    If acquireList.Count > 0 Then
                        cList.SetItems(GameData.Table.GetColumns("入手アイテム"), acquireList)
                    Else
                        showScreen = False
                    End If
                End If
        End Select

        If showScreen = False Then
            Disp.Enabled = False
            RaiseEvent Completed()
        Else
            'コストの再表示
            DrawSummary()
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the same sums as cCMD_Click without changing any item or money, draws them into
    ''' the info panel and decides whether the command may run.
    ''' </summary>
    Private Sub DrawSummary()
        'お金の変換 次の動きを考慮しないのであくまで目安

        '処理のコスト/リソース/処理したID
        Dim cost As Integer = 0  '処理コスト
        Dim resource As Integer = 0  'リソース
        Dim showScreen As Boolean = True    '表示するか否か
        Dim processed As Integer = 0   '処理数
        Dim sellCount As Integer = 0
        For i As Integer = 0 To cList.LastIndex
            '処理
            Try
                'データ
                Dim id As Integer = cList.GetValue(i, "ID")
                Dim item As Combatant = items("ID" & id)
                Dim itemData As ShipRecord = GameData.Index.GetItem(item.ItemId)

                ' In the acquire pass checked rows cost nothing and are only counted, so the panel
                ' can show how many entries the player would hold.
                If cList.IsChecked(i) = True Then
                    '選択まま

                    Select Case mode
                        Case "識別"
                            cost += itemData.BasePrice * identifyRate
                        Case "売却"
                            sellCount += 1
                        Case "修理"
                            If item.IsBroken = True Then
                                cost += itemData.BasePrice * brokenRepairRate
                            Else
                                cost += itemData.BasePrice * cursedRepairRate
                            End If
                    End Select
                Else
                    '必要リソースと持ちリソース
                    Select Case mode
                        Case "識別"
                            resource += itemData.BasePrice
                        Case "売却"
                            Dim bonus As Integer = GetTraitBonus(item.Serial, itemData.Category, EquipmentManager.StatKind.Price)
                            resource += GameData.Player.ComputeStatValue(itemData, EquipmentManager.StatKind.Price, bonus)
                        Case "修理"
                            If item.IsBroken = True Then
                                resource += itemData.BasePrice * brokenSellRate
                            Else
                                resource += itemData.BasePrice * cursedSellRate
                            End If
                    End Select
                End If
            Catch ex As Exception
            End Try
        Next

        '描画
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            Dim drawFont As New Font("MS UI Gothic", 12)


            ' Repainting the panel from the cave image first keeps repeated redraws from stacking
            ' the shaded box and text.
            g.DrawImage(GameData.Images.GetImage("洞窟探検"), infoRect.Left, infoRect.Top, backSourceRect, GraphicsUnit.Pixel)

            Calc.FillShade(g, infoRect.Location, infoRect.Size, Color.Black, 50)
            Dim labelWidth As Integer = 100
            ' The top row always shows the sale proceeds from unchecked rows; only the middle
            ' row's label changes with the mode.
            Calc.DrawText(g, "売却金額", drawFont, New RectangleF(infoRect.Left, infoRect.Top + 0, labelWidth, 20), Color.White, StringAlignment.Center, StringAlignment.Near, False)
            Select Case mode
                Case "識別"
                    Calc.DrawText(g, "鑑定金額", drawFont, New RectangleF(infoRect.Left, infoRect.Top + 20, labelWidth, 20), Color.White, StringAlignment.Center, StringAlignment.Near, False)
                Case "売却"
                    Calc.DrawText(g, "所持数", drawFont, New RectangleF(infoRect.Left, infoRect.Top + 20, labelWidth, 20), Color.White, StringAlignment.Center, StringAlignment.Near, False)
                Case "修理"
                    Calc.DrawText(g, "修理金額", drawFont, New RectangleF(infoRect.Left, infoRect.Top + 20, labelWidth, 20), Color.White, StringAlignment.Center, StringAlignment.Near, False)
            End Select
            Calc.DrawText(g, "所持金", drawFont, New RectangleF(infoRect.Left, infoRect.Top + 40, labelWidth, 20), Color.White, StringAlignment.Center, StringAlignment.Near, False)

            Calc.DrawText(g, resource, drawFont, New RectangleF(infoRect.Left + labelWidth, infoRect.Top + 0, infoRect.Width - labelWidth, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
            If mode = "売却" Then
                ' The count turns red when current entries plus checked rows exceed the maximum,
                ' for example 18 held plus 3 checked against 20 shows 21/20 in red; it does not
                ' block the command.
                If sellCount + GameData.Player.GetEntryCount > GameData.Player.MaxEntryCount Then
                    Calc.DrawText(g, (sellCount + GameData.Player.GetEntryCount) & "/" & GameData.Player.MaxEntryCount, drawFont, New RectangleF(infoRect.Left + labelWidth, infoRect.Top + 20, infoRect.Width - labelWidth, 20), Color.Red, StringAlignment.Far, StringAlignment.Near, False)
                Else
                    Calc.DrawText(g, (sellCount + GameData.Player.GetEntryCount) & "/" & GameData.Player.MaxEntryCount, drawFont, New RectangleF(infoRect.Left + labelWidth, infoRect.Top + 20, infoRect.Width - labelWidth, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
                End If
            Else
                Calc.DrawText(g, cost, drawFont, New RectangleF(infoRect.Left + labelWidth, infoRect.Top + 20, infoRect.Width - labelWidth, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
            End If
            Calc.DrawText(g, GameData.Text.Money, drawFont, New RectangleF(infoRect.Left + labelWidth, infoRect.Top + 40, infoRect.Width - labelWidth, 20), Color.White, StringAlignment.Far, StringAlignment.Near, False)
            Disp.Refresh()
        End Using

        '実行可能かどうか
        cCMD.Active = GameData.Text.Money + resource >= cost
    End Sub

    ''' <summary>
    ''' Redraws the summary whenever a row's check or selection changes, since the sums depend on
    ''' which rows are checked.
    ''' </summary>
    Private Sub cList_Changed(ByVal index As Integer, ByVal column As Integer) Handles cList.SelectionChanged
        ' The static flag keeps the value between calls, so a change event raised again while
        ' DrawSummary is still running returns at once instead of redrawing recursively.
        Static busy As Boolean
        If busy Then
            Exit Sub
        End If
        busy = True
        DrawSummary()
        busy = False
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Sums the item's trait adjustments for one stat: for each trait linked to the serial, the
    ''' category group and stat pick one kind that adds 1 and one that subtracts 1, and other kinds
    ''' add nothing.
    ''' </summary>
    Private Function GetTraitBonus(ByVal serial As Integer, ByVal category As Integer, ByVal kind As EquipmentManager.StatKind) As Integer
        Dim bonus As Integer = 0

        For Each trait As CounterTrio In traits
            With trait
                If .ItemSerial = serial Then
                    Select Case category
                        ' Categories 1 to 8 form one group, 9, 10, 11, 13 and 14 another, and 12 a
                        ' third; any other category contributes no bonus.
                        Case 1, 2, 3, 4, 5, 6, 7, 8
                            '武器
                            If kind = EquipmentManager.StatKind.Attack Then
                                If .Kind = 1 Then
                                    bonus = bonus + 1
                                ElseIf .Kind = 5 Then
                                    bonus = bonus - 1
                                End If
                            ElseIf kind = EquipmentManager.StatKind.Weight Then
                                If .Kind = 2 Then
                                    bonus = bonus + 1
                                ElseIf .Kind = 4 Then
                                    bonus = bonus - 1
                                End If
                            ElseIf kind = EquipmentManager.StatKind.Price Then
                                ' For a weapon with traits 3, 3 and 6, the Price bonus is 1 + 1 -
                                ' 1 = 1.
                                If .Kind = 3 Then
                                    bonus = bonus + 1
                                ElseIf .Kind = 6 Then
                                    bonus = bonus - 1
                                End If
                            ElseIf kind = EquipmentManager.StatKind.Accuracy Then
                                If .Kind = 7 Then
                                    bonus = bonus + 1
                                ElseIf .Kind = 8 Then
                                    bonus = bonus - 1
                                End If
                            ElseIf kind = EquipmentManager.StatKind.FreeSlots Then
                                ' For FreeSlots every linked trait adds 1, whatever its kind, so
                                ' the result is simply the trait count.
                                bonus = bonus + 1
                            End If
                        Case 9, 10, 11, 13, 14
                            '盾
                            If kind = EquipmentManager.StatKind.Attack Then
                                If .Kind = 1 Then
                                    bonus = bonus + 1
                                ElseIf .Kind = 2 Then
                                    bonus = bonus - 1
                                End If
                            ElseIf kind = EquipmentManager.StatKind.Weight Then
                                If .Kind = 3 Then
                                    bonus = bonus + 1
                                ElseIf .Kind = 4 Then
                                    bonus = bonus - 1
                                End If
                            ElseIf kind = EquipmentManager.StatKind.Price Then
                                If .Kind = 5 Then
                                    bonus = bonus + 1
                                ElseIf .Kind = 6 Then
                                    bonus = bonus - 1
                                End If
                            ElseIf kind = EquipmentManager.StatKind.FreeSlots Then
                                bonus = bonus + 1
                            End If
                        Case 12
                            '指輪
                            If kind = EquipmentManager.StatKind.Attack Then
                                If .Kind = 5 Then
                                    bonus = bonus + 1
                                ElseIf .Kind = 6 Then
                                    bonus = bonus - 1
                                End If
                            ElseIf kind = EquipmentManager.StatKind.Weight Then
                                If .Kind = 1 Then
                                    bonus = bonus + 1
                                ElseIf .Kind = 2 Then
                                    bonus = bonus - 1
                                End If
                            ElseIf kind = EquipmentManager.StatKind.Price Then
                                If .Kind = 3 Then
                                    bonus = bonus + 1
                                ElseIf .Kind = 4 Then
                                    bonus = bonus - 1
                                End If
                            ElseIf kind = EquipmentManager.StatKind.FreeSlots Then
                                bonus = bonus + 1
                            End If

                    End Select
                End If
            End With
        Next

        ' Other stats are clamped to the range -4 to 4, so five matching +1 traits still give 4;
        ' FreeSlots is left unclamped.
        If kind <> EquipmentManager.StatKind.FreeSlots Then
            If bonus < -4 Then
                bonus = -4
            ElseIf bonus > 4 Then
                bonus = 4
            End If
        End If

        Return bonus
    End Function
    ''' <summary>
    ''' Builds a "[name][name]" string from the item's traits for weapons, armor, shields and
    ''' helmets, and returns an empty string for materials, key items and any other kind.
    ''' </summary>
    Private Function GetTraitText(ByVal serial As Integer) As String
        Dim result As String = ""

        ' The item must still be in the collection under "ID" & serial, so this is only called for
        ' items that are present.
        Dim item As Combatant = items("ID" & serial)
        Select Case item.Kind
            Case TimeSlot.SlotCategory.Material
            Case TimeSlot.SlotCategory.KeyItem
            Case TimeSlot.SlotCategory.Weapon, TimeSlot.SlotCategory.Armor, TimeSlot.SlotCategory.Shield, TimeSlot.SlotCategory.Helmet
                '性格
                Dim itemData As ShipRecord = GameData.Index.GetItem(item.ItemId)
                For Each trait As CounterTrio In traits
                    With trait
                        If .ItemSerial = serial Then
                            ' Names come from the item's category group, so the same trait kind
                            ' can read differently on a weapon and a shield; a kind with no name
                            ' yields "[]".
                            result = result & "[" & GetTraitName(itemData.Category, .Kind) & "]"
                        End If
                    End With
                Next
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Maps a trait kind to its display name per category group, returning an empty string for any
    ''' unmapped category or kind.
    ''' </summary>
    Private Function GetTraitName(ByVal category As Integer, ByVal trait As Integer) As String
        Dim name As String = ""

        Select Case category
            Case 1, 2, 3, 4, 5, 6, 7, 8
                '武器
                Select Case trait
                    Case 1
                        name = "鋭"
                    Case 2
                        name = "重"
                    Case 3
                        name = "美"
                    Case 4
                        name = "軽"
                    Case 5
                        name = "鈍"
                    Case 6
                        name = "汚"
                    Case 7
                        name = "上"
                    Case 8
                        name = "低"
                    Case 9
                        name = "安"
                    Case Else
                End Select
            Case 9, 10, 11, 13, 14
                '盾
                Select Case trait
                    Case 1
                        name = "頑"
                    Case 2
                        name = "脆"
                    Case 3
                        name = "重"
                    Case 4
                        name = "軽"
                    Case 5
                        name = "美"
                    Case 6
                        name = "汚"
                    Case 7
                        name = "火"
                    Case 8
                        name = "水"
                    Case 9
                        name = "風"
                    Case 10
                        name = "土"
                    Case Else
                End Select
            Case 12
                Select Case trait
                    Case 1
                        name = "重"
                    Case 2
                        name = "軽"
                    Case 3
                        name = "美"
                    Case 4
                        name = "汚"
                    Case 5
                        name = "大"
                    Case 6
                        name = "小"
                End Select
        End Select

        Return name
    End Function


    ''' <summary>
    ''' Checks every row, which in the sell-on-uncheck rule means nothing is sold, then refreshes
    ''' the summary because check changes made here are followed by an explicit redraw.
    ''' </summary>
    Private Sub cAllCheck_Click() Handles cAllCheck.Clicked
        '全てにチェック
        For i As Integer = 0 To cList.LastIndex
            cList.SetChecked(i, True)
        Next
        DrawSummary()
    End Sub


    ''' <summary>
    ''' Flips each row's check state and then redraws the summary once for the whole change.
    ''' </summary>
    Private Sub cReverse_Click() Handles cReverse.Clicked
        '反転にチェック
        For i As Integer = 0 To cList.LastIndex
            cList.SetChecked(i, Not cList.IsChecked(i))
        Next
        DrawSummary()
    End Sub

    ''' <summary>
    ''' Signature of Completed; it carries no arguments, so listeners read any results from the
    ''' shared item collection and game state.
    ''' </summary>
    Public Delegate Sub DoneHandler()
End Class
