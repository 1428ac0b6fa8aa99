' Runs the guild screen for the current island. It draws a full-window picture, stacks eight menu
' buttons, a hidden row list and hidden confirm/back buttons on it, and reports to the host
' through events. A menu click goes to cLi_Clicked, which dispatches on the button's value as a
' MenuAction. Port investment, donation and the three request kinds act at once through the
' blocking confirm dialog in コマンド問合せ. Commerce investment and specialty development switch to list
' mode, where a checked row sets selectedGoodId and the confirm button applies it. selectedAction,
' selectedGoodId and waitingForDialog carry state between these handlers, and UpdateMenuButtons
' recomputes which actions are available after every change.
Partial Public Class GuildMenu
    ''' <summary>
    ''' Raised from the port button after Disp is disabled, so the host takes over before any
    ''' further menu click can arrive.
    ''' </summary>
    Public Event Closed As ClosedHandler
    ''' <summary>
    ''' DialogOpening and DialogClosed bracket every confirmation shown by コマンド問合せ, in that order.
    ''' </summary>
    Public Event DialogOpening As DialogOpeningHandler
    Public Event DialogClosed As DialogClosedHandler
    ''' <summary>
    ''' Raised only after GameData.Text.EndingFlag has been set and Disp disabled, from either a
    ''' menu action or the confirm button.
    ''' </summary>
    Public Event TradeCompleted As TradeCompletedHandler

    ''' <summary>
    ''' Owner-sized picture that holds the composed background and parents every button and the
    ''' list; it is disabled while work or a dialog is in progress.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    Private WithEvents cPort As ActionButton
    Private WithEvents cList As ItemListBox
    ''' <summary>
    ''' Eight buttons, indices 0 to 7, whose Value is index + 1 so that it matches MenuAction.
    ''' </summary>
    Private menuButtons() As ActionButton
    Private WithEvents cCMD As ActionButton
    Private WithEvents cCancel As ActionButton
    ''' <summary>
    ''' Set by cLi_Clicked and read later by cCMD_Clicked and cList_SelectionChanged, so those
    ''' handlers know which list is open.
    ''' </summary>
    Private selectedAction As MenuAction
    Private WithEvents cMSG As Overlays.ConfirmDialog
    ''' <summary>
    ''' True while a confirmation dialog is open; only cMSG_Closed clears it, and the wait loop in
    ''' コマンド問合せ spins on it.
    ''' </summary>
    Private waitingForDialog As Boolean
    ''' <summary>
    ''' ID from the checked list row, or 0 when no row is checked.
    ''' </summary>
    Private selectedGoodId As Integer

    ''' <summary>
    ''' Recomputes each button's Active state from island data, with Disp disabled during the
    ''' lookups. Port investment is active below level 4 (level 3 active, level 4 not), commerce
    ''' when rows exist, specialty below two specialties and only if development is allowed,
    ''' donation below 8 donations, each request kind when its level is above 0, and the trade log
    ''' always.
    ''' </summary>
    Private Sub UpdateMenuButtons()
        Dim rows As ArrayList
        Dim timesDone As Integer

        Disp.Enabled = False

        Dim requestLevel As Integer
        Dim accepted As Boolean

        '港湾投資が可能かチェック
        timesDone = GameData.Master.GetPortLevel(GameData.Text.CurrentIsland)
        If timesDone < 4 Then
            menuButtons(0).Active = True
        Else
            menuButtons(0).Active = False
        End If

        rows = GameData.Master.GetCommerceInvestmentRows(GameData.Text.CurrentIsland)
        If rows.Count > 0 Then
            menuButtons(1).Active = True
        Else
            menuButtons(1).Active = False
        End If

        '新しい特産品が登録可能かチェック
        If GameData.Master.CountSpecialties(GameData.Text.CurrentIsland) < 2 Then
            menuButtons(2).Active = GameData.Master.CanDevelopSpecialty(GameData.Text.CurrentIsland)
        Else
            menuButtons(2).Active = False
        End If

        timesDone = GameData.Master.GetDonationCount(GameData.Text.CurrentIsland)
        If timesDone < 8 Then
            menuButtons(3).Active = True
        Else
            menuButtons(3).Active = False
        End If

        accepted = False
        requestLevel = 0

        ' Only the returned level decides availability here; accepted is not read afterwards in
        ' this method.
        requestLevel = GameData.Master.GetMonsterHuntLevel(GameData.Text.CurrentIsland, accepted)
        If requestLevel > 0 Then
            menuButtons(4).Active = True
        Else
            menuButtons(4).Active = False
        End If

        requestLevel = GameData.Master.GetPirateHuntLevel(GameData.Text.CurrentIsland, accepted)
        If requestLevel > 0 Then
            menuButtons(5).Active = True
        Else
            menuButtons(5).Active = False
        End If

        requestLevel = GameData.Master.GetItemSearchLevel(GameData.Text.CurrentIsland, accepted)
        If requestLevel > 0 Then
            menuButtons(6).Active = True
        Else
            menuButtons(6).Active = False
        End If

        menuButtons(7).Active = True
        Disp.Enabled = True

        ' Lets pending repaints of the toggled buttons run before control returns.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Resets to menu mode (list and confirm/back hidden), refreshes availability, redraws the
    ''' voyage report, then enables Disp, which the constructor left disabled.
    ''' </summary>
    Public Sub Show()
        SetMenuVisible(True)
        UpdateMenuButtons()
        GameData.DrawVoyageReport(Disp)
        With Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub

    ''' <summary>
    ''' Composes the screen bitmap and creates every control up front; Show must be called before
    ''' the screen accepts input, because Disp starts disabled.
    ''' </summary>
    Public Sub New(ByRef owner As Form)
        Dim canvas As System.Drawing.Bitmap
        Dim captions() As String
        Dim I As Integer

        ' Upper bound 7 gives eight slots, one per caption below.
        ReDim menuButtons(7)

        Disp = New PictureBox

        'ウィンドウのイメージ作る
        canvas = New System.Drawing.Bitmap(owner.Width, owner.Height)

        Using Gr As Graphics = Graphics.FromImage(canvas)
            ' The first image fills the whole canvas; the guild image's 800x600 region is drawn at
            ' x = 320, and the dialog position in コマンド問合せ assumes this area.
            Gr.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, canvas.Width, canvas.Height), GraphicsUnit.Pixel)
            Gr.DrawImage(GameData.Images.GetImage("ギルド"), 320, 0, New Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using

        With Disp
            .Location = New System.Drawing.Point(0, 0)
            .Size = New System.Drawing.Size(owner.Width, owner.Height)
            .Image = canvas
            .Enabled = False
            .Visible = True
        End With
        owner.Controls.Add(Disp)

        Dim buttonLocation = New Point(965, 602)
        Dim buttonSize = New System.Drawing.Size(150, 25)
        cPort = New ActionButton(buttonLocation, buttonSize)

        With cPort
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "港に戻る"
        End With
        Disp.Controls.Add(cPort)

        buttonLocation = New Point(345, 25)
        With Disp
            ' The list starts at the same point as the first menu button, so it shares that space
            ' with the menu and stays hidden until a list action shows it.
            cList = New ItemListBox(buttonLocation, .Image, False)

            With cList
                .FlickEnabled = False
                .VisibleRows = 21

                .SetScrollImage(GameData.Images.GetImage("スクロール"))

                .Visible = False

            End With
        End With

        Disp.Controls.Add(cList)
        captions = New String() {"港湾投資", "商業投資", "新しい特産品", "寄付", "モンスター討伐", "海賊討伐", "アイテム捜索", "交易ログ"}

        For I = 0 To menuButtons.Length - 1
            menuButtons(I) = New ActionButton(New Point(345, 25 + (I * 40)), New System.Drawing.Size(150, 25))
            With menuButtons(I)
                .FontSize = 14
                .SetBackground(Disp.Image)
                .Caption = captions(I)
                ' The value reaches cLi_Clicked as its action argument. For example, index 3 gives
                ' 4, which is Donation, so captions and MenuAction must stay in the same order.
                .Value = I + 1
                AddHandler .Clicked, AddressOf cLi_Clicked
            End With
            Disp.Controls.Add(menuButtons(I))
        Next I

        ' The confirm and back buttons start hidden; SetMenuVisible(False) shows them in list
        ' mode.
        cCMD = New ActionButton(New Point(965, 562), New System.Drawing.Size(150, 25))
        With cCMD
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "決定"
            .Visible = False
        End With
        Disp.Controls.Add(cCMD)

        cCancel = New ActionButton(New Point(795, 562), New System.Drawing.Size(150, 25))
        With cCancel
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "戻る"
            .Visible = False
        End With
        Disp.Controls.Add(cCancel)

    End Sub

    Private Sub cPort_Clicked() Handles cPort.Clicked
        ' Disabling first keeps further clicks out while the host handles Closed.
        Disp.Enabled = False
        RaiseEvent Closed()
    End Sub

    ' 戻る：リストを閉じてメニューに戻す
    Private Sub cCancel_Clicked() Handles cCancel.Clicked
        ' Clearing the selection keeps a stale ID from carrying into the next list opened.
        selectedGoodId = 0
        cCancel.ResetState()

        Call SetMenuVisible(True)
        Call UpdateMenuButtons()
    End Sub

    ''' <summary>
    ''' Switches between menu mode (True) and list mode (False). The confirm button always ends
    ''' inactive, so a row must be checked again to enable it. The list is always hidden here, and
    ''' callers fill and show it afterwards.
    ''' </summary>
    Private Sub SetMenuVisible(visible As Boolean)
        Dim I As Integer

        For I = 0 To menuButtons.Length - 1
            menuButtons(I).Visible = visible
        Next I

        cCMD.Visible = Not visible
        cCMD.Active = False
        cCancel.Visible = Not visible
        cList.Visible = False
    End Sub

    ''' <summary>
    ''' Handles all eight menu buttons. Immediate actions confirm through コマンド問合せ and then refresh
    ''' availability. Commerce, specialty and a non-empty trade log switch to list mode and leave
    ''' the work to the confirm button. An ending check from a donation or request completion is
    ''' handled after the Select.
    ''' </summary>
    Private Sub cLi_Clicked(action As Integer)
        selectedAction = CType(action, MenuAction)

        Dim rows As ArrayList
        Dim canAfford As Boolean
        Dim endingReady As Boolean
        Dim requestLevel As Integer
        Dim Accepted As Boolean = False
        Dim targetId As Integer = 0
        Dim 依頼地 As String = ""

        canAfford = False
        endingReady = False

        Select Case selectedAction
            Case MenuAction.PortInvestment
                Dim 投資済み数 As Integer
                Dim 次の投資費用 As Integer
                Dim Msg As String
                Dim 次の倉庫数 As Integer
                Dim 現在の倉庫数 As Integer

                投資済み数 = GameData.Master.GetPortLevel(GameData.Text.CurrentIsland)
                次の投資費用 = GameData.Master.GetPortInvestmentCost(投資済み数)
                現在の倉庫数 = GameData.Master.GetWarehouseCapacity(投資済み数)
                次の倉庫数 = GameData.Master.GetWarehouseCapacity(投資済み数 + 1)

                ' Shows the warehouse capacity at the current and next port level, plus the cost
                ' of the next step.
                Msg = "倉庫の数量を" & 現在の倉庫数 & "から" & 次の倉庫数 & "にします" & vbCrLf &
                      "費用は" & 次の投資費用 & "エニスです" & vbCrLf

                ' When money is short, the dialog is shown with askYesNo False as a notice only.
                ' canAfford is checked again after it returns, so nothing is charged: a cost of
                ' 5000 with 4000 in hand changes nothing.
                If 次の投資費用 > GameData.Text.Money Then
                    Msg &= "お金がありません(所持金" & GameData.Text.Money & "エニス)"
                Else
                    canAfford = True
                    Msg &= "実行しますか？(所持金" & GameData.Text.Money & "エニス)"
                End If

                If コマンド問合せ(Msg, canAfford) = True Then
                    If canAfford = True Then
                        ' Money is deducted before the level rises, and the report is redrawn to
                        ' show both.
                        GameData.Text.SubtractMoney(次の投資費用)
                        GameData.Master.InvestPort(GameData.Text.CurrentIsland)

                        GameData.DrawVoyageReport(Disp)
                    End If
                End If

                Call UpdateMenuButtons()

            Case MenuAction.CommerceInvestment
                SetMenuVisible(False)

                rows = GameData.Master.GetCommerceInvestmentRows(GameData.Text.CurrentIsland)
                ' Fills the list with the columns of the named table; the confirm button stays
                ' inactive until a row is checked.
                cList.SetItems(GameData.Table.GetColumns("商業投資"), rows)
                cList.Visible = True

            Case MenuAction.SpecialtyDevelopment
                SetMenuVisible(False)

                rows = GameData.Master.GetSpecialtyCandidateRows(GameData.Text.CurrentIsland)
                cList.SetItems(GameData.Table.GetColumns("新特産品"), rows)
                cList.Visible = True

            Case MenuAction.Donation
                Dim FriendshipLevel As Integer
                Dim friendshipGain As Integer = 0
                Dim cost As Integer
                Dim Msg As String

                ' The donation count so far selects the cost and friendship gain of the next
                ' donation.
                FriendshipLevel = GameData.Master.GetDonationCount(GameData.Text.CurrentIsland)
                cost = GameData.Master.GetDonationCost(FriendshipLevel, friendshipGain)

                Msg = GameData.Master.GetIslandName(GameData.Text.CurrentIsland) & "に" & cost & "エニスを寄付します(友好度+" & friendshipGain & ")" & vbCrLf
                If cost > GameData.Text.Money Then
                    Msg &= "お金がありません(所持金" & GameData.Text.Money & "エニス)"
                Else
                    canAfford = True
                    Msg &= "実行しますか？(所持金" & GameData.Text.Money & "エニス)"
                End If

                If コマンド問合せ(Msg, canAfford) = True Then
                    If canAfford = True Then
                        GameData.Text.SubtractMoney(cost)
                        GameData.Master.Donate(GameData.Text.CurrentIsland, friendshipGain)
                        GameData.DrawVoyageReport(Disp)
                        endingReady = GameData.Master.IsEndingConditionMet()
                    End If
                End If

                Call UpdateMenuButtons()

            Case MenuAction.ItemSearch
                Dim ItemID As Integer = 0
                Dim itemRecord As ShipRecord

                ' Accepted reports whether this island's request is already taken. The reward is
                ' level × 3 friendship, so level 2 gives +6.
                requestLevel = GameData.Master.GetItemSearchLevel(GameData.Text.CurrentIsland, Accepted)
                依頼地 = GameData.Master.GetItemSearchTarget(GameData.Text.CurrentIsland, requestLevel, targetId, ItemID)

                ' There are three outcomes. Accepted with the item held: the item is handed over
                ' and removed, friendship is added, and the request is completed. Accepted without
                ' the item: a reminder only. Not accepted: the request is offered, and a yes
                ' records a quest entry and marks it accepted.
                If Accepted = True Then
                    If GameData.Player.HasItemEntry(ItemID) = True Then
                        itemRecord = GameData.Index.GetItem(ItemID)
                        コマンド問合せ(itemRecord.Name & "を渡しました(友好度+" & requestLevel * 3 & ")", False)
                        GameData.Player.RemoveEntryByItem(ItemID)
                        GameData.Master.AddFriendship(GameData.Text.CurrentIsland, requestLevel * 3)
                        GameData.Master.CompleteItemSearch(targetId)
                        GameData.Text.CompleteEntry(GameState.QuestKind.GuildExploration, targetId, 0)
                        GameData.DrawVoyageReport(Disp)
                        endingReady = GameData.Master.IsEndingConditionMet()
                    Else
                        コマンド問合せ(依頼地 & "の捜索依頼を請けています", False)
                    End If
                ElseIf コマンド問合せ(依頼地 & "の捜索をして欲しいそうです" & vbCrLf & "依頼を請けますか？(友好度+" & requestLevel * 3 & ")", True) = True Then
                    GameData.Text.AddEntry(GameState.QuestKind.GuildExploration, targetId, 0)
                    GameData.Master.AcceptItemSearch(targetId)
                End If

                Call UpdateMenuButtons()

            Case MenuAction.MonsterHunt
                ' Monster hunts reward level × 2 friendship, against level × 3 for pirate hunts,
                ' so level 3 gives +6 here and +9 there.
                requestLevel = GameData.Master.GetMonsterHuntLevel(GameData.Text.CurrentIsland, Accepted)
                依頼地 = GameData.Master.GetMonsterHuntTarget(GameData.Text.CurrentIsland, requestLevel, targetId)

                If Accepted = True Then
                    ' A report is accepted only once the quest entry for this target is recorded
                    ' as completed in GameData.Text.
                    If GameData.Text.HasCompletedEntry(GameState.QuestKind.GuildMonsterHunt, targetId, 0) = True Then
                        コマンド問合せ(依頼地 & "の討伐を報告しました(友好度+" & requestLevel * 2 & ")", False)
                        GameData.Master.CompleteMonsterHunt(targetId)
                        GameData.Master.AddFriendship(GameData.Text.CurrentIsland, requestLevel * 2)
                        GameData.DrawVoyageReport(Disp)
                        endingReady = GameData.Master.IsEndingConditionMet()
                    Else
                        コマンド問合せ(依頼地 & "の討伐依頼を請けています", False)
                    End If
                ElseIf コマンド問合せ(依頼地 & "の討伐をして欲しいそうです" & vbCrLf & "依頼を請けますか？(友好度+" & requestLevel * 2 & ")", True) = True Then
                    GameData.Text.AddEntry(GameState.QuestKind.GuildMonsterHunt, targetId, 0)
                    GameData.Master.AcceptMonsterHunt(targetId)
                End If

                Call UpdateMenuButtons()

            Case MenuAction.PirateHunt
                requestLevel = GameData.Master.GetPirateHuntLevel(GameData.Text.CurrentIsland, Accepted)
                依頼地 = GameData.Master.GetPirateHuntTarget(GameData.Text.CurrentIsland, requestLevel, targetId)

                If Accepted = True Then
                    If GameData.Text.HasCompletedEntry(GameState.QuestKind.GuildPirateHunt, targetId, 0) = True Then
                        コマンド問合せ(依頼地 & "の討伐を報告しました(友好度+" & requestLevel * 3 & ")", False)
                        GameData.Master.CompletePirateHunt(targetId)
                        GameData.Master.AddFriendship(GameData.Text.CurrentIsland, requestLevel * 3)
                        GameData.DrawVoyageReport(Disp)
                        endingReady = GameData.Master.IsEndingConditionMet()
                    Else
                        コマンド問合せ(依頼地 & "の討伐依頼を請けています", False)
                    End If
                ElseIf コマンド問合せ(依頼地 & "の討伐をして欲しいそうです" & vbCrLf & "依頼を請けますか？(友好度+" & requestLevel * 3 & ")", True) = True Then
                    GameData.Text.AddEntry(GameState.QuestKind.GuildPirateHunt, targetId, 0)
                    GameData.Master.AcceptPirateHunt(targetId)
                End If

                Call UpdateMenuButtons()

            Case MenuAction.TradeLog
                ' The list opens only when log rows exist; otherwise a notice is shown and the
                ' menu stays in place.
                rows = GameData.Master.GetTradeLogRows(GameData.Text.CurrentIsland)
                If rows.Count > 0 Then
                    SetMenuVisible(False)
                    cList.SetItems(GameData.Table.GetColumns("交易ログ"), rows)
                    cList.Visible = True
                Else
                    コマンド問合せ("", False)
                    Call UpdateMenuButtons()
                End If

        End Select

        ' Reached after any case; only donation and request completions can set endingReady here.
        If endingReady = True Then
            GameData.Text.EndingFlag = True
            Disp.Enabled = False

            RaiseEvent TradeCompleted()
        End If
    End Sub

    ''' <summary>
    ''' Applies the list action to selectedGoodId. It runs only when cList_SelectionChanged has
    ''' activated the button, which requires enough money and, for specialties, the technology
    ''' requirement. It then returns to menu mode and redraws, and only specialty development checks
    ''' for the ending here.
    ''' </summary>
    Private Sub cCMD_Clicked() Handles cCMD.Clicked
        Dim endingReached As Boolean = False

        Select Case selectedAction
            Case MenuAction.PortInvestment

            Case MenuAction.CommerceInvestment
                Dim cost As Integer
                ' The cost is looked up again at click time with the same ID that enabled the
                ' button.
                cost = GameData.Master.GetCommerceInvestmentCost(selectedGoodId)
                GameData.Text.SubtractMoney(cost)

                GameData.Master.InvestCommerce(selectedGoodId)

            Case MenuAction.SpecialtyDevelopment
                Dim cost As Integer
                cost = GameData.Master.GetDevelopmentCost(selectedGoodId)
                GameData.Text.SubtractMoney(cost)

                ' Makes the current island the producer of the chosen good, which can satisfy the
                ' ending condition checked next.
                GameData.Master.SetProducingIsland(selectedGoodId, GameData.Text.CurrentIsland)
                endingReached = GameData.Master.IsEndingConditionMet()

            Case MenuAction.Donation

            Case MenuAction.ItemSearch

        End Select

        ' Reset before the mode switch hides the button.
        cCMD.ResetState()

        Call SetMenuVisible(True)
        Call UpdateMenuButtons()

        GameData.DrawVoyageReport(Disp)

        If endingReached = True Then
            GameData.Text.EndingFlag = True
            Disp.Enabled = False

            RaiseEvent TradeCompleted()
        End If
    End Sub

    ''' <summary>
    ''' The only place the wait loop in コマンド問合せ is released.
    ''' </summary>
    Private Sub cMSG_Closed() Handles cMSG.Closed
        waitingForDialog = False
    End Sub

    ''' <summary>
    ''' Shows a confirmation over a captured, shaded copy of the screen and blocks the caller by
    ''' pumping messages until the dialog closes, then returns IsAccepted. With askYesNo False the
    ''' dialog serves as a notice. Disp stays disabled throughout, so menu clicks cannot re-enter
    ''' while it waits.
    ''' </summary>
    Private Function コマンド問合せ(Msg As String, askYesNo As Boolean) As Boolean
        Disp.Enabled = False

        Dim BackImage As System.Drawing.Bitmap
        Dim dialogPos As System.Drawing.Point
        Dim dialogSize As System.Drawing.Size
        Dim Result As Boolean

        RaiseEvent DialogOpening()

        dialogSize = New System.Drawing.Size(480, 360)
        ' Centers the dialog in the guild area: x = 320 + (800 − 480) \ 2 = 480 and y = (600 −
        ' 360) \ 2 = 120.
        dialogPos = New System.Drawing.Point(320 + (800 - dialogSize.Width) \ 2, 0 + (600 - dialogSize.Height) \ 2)

        BackImage = Overlays.CaptureImage(Disp)
        Calc.FillShade(BackImage, dialogPos, dialogSize, Color.Black, 50)
        Calc.DrawFrame(BackImage, dialogPos, dialogSize, Color.Gold, 1)

        ' Set before the dialog is created so the flag is already true when its Closed event
        ' arrives.
        waitingForDialog = True
        cMSG = New Overlays.ConfirmDialog(GameData.MainForm, dialogPos, dialogSize, BackImage, "はい", "いいえ")
        cMSG.ShowMessage(Msg, askYesNo, False, 10)

        Application.DoEvents()
        ' Sleeping 100 ms and then pumping keeps the caller on the stack while UI events run;
        ' cMSG_Closed is delivered during this pumping.
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While waitingForDialog
        Application.DoEvents()

        ' The result is read before CloseDialog and before the reference is released.
        Result = cMSG.IsAccepted()

        BackImage.Dispose()
        Disp.BringToFront()

        cMSG.CloseDialog()
        cMSG = Nothing

        RaiseEvent DialogClosed()

        Disp.Enabled = True

        Return Result
    End Function

    ''' <summary>
    ''' When a row is checked, records its ID column and prices it for the current action. Commerce
    ''' is always runnable, while a specialty also needs the island to meet the technology
    ''' requirement. The confirm button is active only if money ≥ cost, so cost 3000 with 3000 in
    ''' hand enables it. For other actions canRun stays False.
    ''' </summary>
    Private Sub cList_SelectionChanged(index As Integer, column As Integer) Handles cList.SelectionChanged
        Dim cost As Integer = 0

        If cList.IsChecked(index) = True Then
            selectedGoodId = CInt(cList.GetValue(index, "ID"))

            Dim canRun As Boolean = False

            Select Case selectedAction
                Case MenuAction.CommerceInvestment
                    cost = GameData.Master.GetCommerceInvestmentCost(selectedGoodId)
                    canRun = True
                Case MenuAction.SpecialtyDevelopment
                    cost = GameData.Master.GetDevelopmentCost(selectedGoodId)
                    canRun = GameData.Master.MeetsTechnologyRequirement(GameData.Text.CurrentIsland, selectedGoodId)

            End Select

            If GameData.Text.Money >= cost AndAlso canRun = True Then
                cCMD.Active = True
            Else
                cCMD.Active = False
            End If

        Else
            ' Unchecking clears the selection and disables the confirm button for the two list
            ' actions that use it.
            selectedGoodId = 0
            Select Case selectedAction
                Case MenuAction.SpecialtyDevelopment
                    cCMD.Active = False
                Case MenuAction.CommerceInvestment
                    cCMD.Active = False
            End Select
        End If

    End Sub

    Public Delegate Sub ClosedHandler()
    Public Delegate Sub DialogOpeningHandler()
    Public Delegate Sub DialogClosedHandler()

    ''' <summary>
    ''' Values 1 to 8 equal each menu button's index + 1 and arrive in cLi_Clicked as its action.
    ''' </summary>
    Public Enum MenuAction As Integer
        PortInvestment = 1
        CommerceInvestment = 2
        SpecialtyDevelopment = 3
        Donation = 4
        MonsterHunt = 5
        PirateHunt = 6
        ItemSearch = 7
        TradeLog = 8
    End Enum

    Public Delegate Sub TradeCompletedHandler()
End Class
