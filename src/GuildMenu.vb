Partial Public Class GuildMenu
    Public Event Closed As ClosedHandler
    Public Event DialogOpening As DialogOpeningHandler
    Public Event DialogClosed As DialogClosedHandler
    Public Event TradeCompleted As TradeCompletedHandler

    Private WithEvents Disp As PictureBox
    Private WithEvents cPort As ActionButton
    Private WithEvents cList As ItemListBox
    Private cLi() As ActionButton
    Private WithEvents cCMD As ActionButton
    Private WithEvents cCancel As ActionButton
    Private cClicked_Kind As MenuAction
    Private WithEvents cMSG As Overlays.ConfirmDialog
    Private cMSG_Active As Boolean
    Private cClickedCur As Integer

    Private Sub ShowGuildDispValue()
        Dim Lst As ArrayList
        Dim TotalValue As Integer

        Disp.Enabled = False

        Dim BtlValue As Integer
        Dim BtlKnd As Boolean

        '港湾投資が可能かチェック
        TotalValue = GameData.Master.GetPortLevel(GameData.Text.CurrentIsland)
        If TotalValue < 4 Then
            cLi(0).Active = True
        Else
            cLi(0).Active = False
        End If

        Lst = GameData.Master.GetCommerceInvestmentRows(GameData.Text.CurrentIsland)
        If Lst.Count > 0 Then
            cLi(1).Active = True
        Else
            cLi(1).Active = False
        End If

        '新しい特産品が登録可能かチェック
        If GameData.Master.CountSpecialties(GameData.Text.CurrentIsland) < 2 Then
            cLi(2).Active = GameData.Master.CanDevelopSpecialty(GameData.Text.CurrentIsland)
        Else
            cLi(2).Active = False
        End If

        TotalValue = GameData.Master.GetDonationCount(GameData.Text.CurrentIsland)
        If TotalValue < 8 Then
            cLi(3).Active = True
        Else
            cLi(3).Active = False
        End If

        BtlKnd = False
        BtlValue = 0

        BtlValue = GameData.Master.GetMonsterHuntLevel(GameData.Text.CurrentIsland, BtlKnd)
        If BtlValue > 0 Then
            cLi(4).Active = True
        Else
            cLi(4).Active = False
        End If

        BtlValue = GameData.Master.GetPirateHuntLevel(GameData.Text.CurrentIsland, BtlKnd)
        If BtlValue > 0 Then
            cLi(5).Active = True
        Else
            cLi(5).Active = False
        End If

        BtlValue = GameData.Master.GetItemSearchLevel(GameData.Text.CurrentIsland, BtlKnd)
        If BtlValue > 0 Then
            cLi(6).Active = True
        Else
            cLi(6).Active = False
        End If

        cLi(7).Active = True
        Disp.Enabled = True

        Application.DoEvents()
    End Sub

    Public Sub Show()
        cLi_SetVisible(True)
        ShowGuildDispValue()
        GameData.DrawVoyageReport(Disp)
        With Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub

    Public Sub New(ByRef P As Form)
        Dim NI As System.Drawing.Bitmap
        Dim LI() As String
        Dim I As Integer

        ReDim cLi(7)

        Disp = New PictureBox

        'ウィンドウのイメージ作る
        NI = New System.Drawing.Bitmap(P.Width, P.Height)

        Using Gr As Graphics = Graphics.FromImage(NI)
            Gr.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, NI.Width, NI.Height), GraphicsUnit.Pixel)
            Gr.DrawImage(GameData.Images.GetImage("ギルド"), 320, 0, New Rectangle(0, 0, 800, 600), GraphicsUnit.Pixel)
        End Using

        With Disp
            .Location = New System.Drawing.Point(0, 0)
            .Size = New System.Drawing.Size(P.Width, P.Height)
            .Image = NI
            .Enabled = False
            .Visible = True
        End With
        P.Controls.Add(Disp)

        Dim LP = New Point(965, 602)
        Dim LS = New System.Drawing.Size(150, 25)
        cPort = New ActionButton(LP, LS)

        With cPort
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "港に戻る"
        End With
        Disp.Controls.Add(cPort)

        LP = New Point(345, 25)
        With Disp
            cList = New ItemListBox(LP, .Image, False)

            With cList
                .FlickEnabled = False
                .VisibleRows = 21

                .SetScrollImage(GameData.Images.GetImage("スクロール"))

                .Visible = False

            End With
        End With

        Disp.Controls.Add(cList)
        LI = New String() {"港湾投資", "商業投資", "新しい特産品", "寄付", "モンスター討伐", "海賊討伐", "アイテム捜索", "交易ログ"}

        For I = 0 To cLi.Length - 1
            cLi(I) = New ActionButton(New Point(345, 25 + (I * 40)), New System.Drawing.Size(150, 25))
            With cLi(I)
                .FontSize = 14
                .SetBackground(Disp.Image)
                .Caption = LI(I)
                .Value = I + 1
                AddHandler .Clicked, AddressOf cLi_Clicked
            End With
            Disp.Controls.Add(cLi(I))
        Next I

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
        Disp.Enabled = False
        RaiseEvent Closed()
    End Sub

    ' 戻る：リストを閉じてメニューに戻す
    Private Sub cCancel_Clicked() Handles cCancel.Clicked
        cClickedCur = 0
        cCancel.ResetState()

        Call cLi_SetVisible(True)
        Call ShowGuildDispValue()
    End Sub

    Private Sub cLi_SetVisible(Flg As Boolean)
        Dim I As Integer

        For I = 0 To cLi.Length - 1
            cLi(I).Visible = Flg
        Next I

        cCMD.Visible = Not Flg
        cCMD.Active = False
        cCancel.Visible = Not Flg
        cList.Visible = False
    End Sub

    Private Sub cLi_Clicked(idx As Integer)
        cClicked_Kind = CType(idx, MenuAction)

        Dim Lst As ArrayList
        Dim Flg As Boolean
        Dim Flg2 As Boolean
        Dim Level As Integer
        Dim Accepted As Boolean = False
        Dim KindKind As Integer = 0
        Dim 依頼地 As String = ""

        Flg = False
        Flg2 = False

        Select Case cClicked_Kind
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

                Msg = "倉庫の数量を" & 現在の倉庫数 & "から" & 次の倉庫数 & "にします" & vbCrLf &
                      "費用は" & 次の投資費用 & "エニスです" & vbCrLf

                If 次の投資費用 > GameData.Text.Money Then
                    Msg &= "お金がありません(所持金" & GameData.Text.Money & "エニス)"
                Else
                    Flg = True
                    Msg &= "実行しますか？(所持金" & GameData.Text.Money & "エニス)"
                End If

                If コマンド問合せ(Msg, Flg) = True Then
                    If Flg = True Then
                        GameData.Text.SubtractMoney(次の投資費用)
                        GameData.Master.InvestPort(GameData.Text.CurrentIsland)

                        GameData.DrawVoyageReport(Disp)
                    End If
                End If

                Call ShowGuildDispValue()

            Case MenuAction.CommerceInvestment
                cLi_SetVisible(False)

                Lst = GameData.Master.GetCommerceInvestmentRows(GameData.Text.CurrentIsland)
                cList.SetItems(GameData.Table.GetColumns("商業投資"), Lst)
                cList.Visible = True

            Case MenuAction.SpecialtyDevelopment
                cLi_SetVisible(False)

                Lst = GameData.Master.GetSpecialtyCandidateRows(GameData.Text.CurrentIsland)
                cList.SetItems(GameData.Table.GetColumns("新特産品"), Lst)
                cList.Visible = True

            Case MenuAction.Donation
                Dim FriendshipLevel As Integer
                Dim kind As Integer = 0
                Dim Value As Integer
                Dim Msg As String

                FriendshipLevel = GameData.Master.GetDonationCount(GameData.Text.CurrentIsland)
                Value = GameData.Master.GetDonationCost(FriendshipLevel, kind)

                Msg = GameData.Master.GetIslandName(GameData.Text.CurrentIsland) & "に" & Value & "エニスを寄付します(友好度+" & kind & ")" & vbCrLf
                If Value > GameData.Text.Money Then
                    Msg &= "お金がありません(所持金" & GameData.Text.Money & "エニス)"
                Else
                    Flg = True
                    Msg &= "実行しますか？(所持金" & GameData.Text.Money & "エニス)"
                End If

                If コマンド問合せ(Msg, Flg) = True Then
                    If Flg = True Then
                        GameData.Text.SubtractMoney(Value)
                        GameData.Master.Donate(GameData.Text.CurrentIsland, kind)
                        GameData.DrawVoyageReport(Disp)
                        Flg2 = GameData.Master.IsEndingConditionMet()
                    End If
                End If

                Call ShowGuildDispValue()

            Case MenuAction.ItemSearch
                Dim ItemID As Integer = 0
                Dim Item As ShipRecord

                Level = GameData.Master.GetItemSearchLevel(GameData.Text.CurrentIsland, Accepted)
                依頼地 = GameData.Master.GetItemSearchTarget(GameData.Text.CurrentIsland, Level, KindKind, ItemID)

                If Accepted = True Then
                    If GameData.Player.HasItemEntry(ItemID) = True Then
                        Item = GameData.Index.GetItem(ItemID)
                        コマンド問合せ(Item.Name & "を渡しました(友好度+" & Level * 3 & ")", False)
                        GameData.Player.RemoveEntryByItem(ItemID)
                        GameData.Master.AddFriendship(GameData.Text.CurrentIsland, Level * 3)
                        GameData.Master.CompleteItemSearch(KindKind)
                        GameData.Text.CompleteEntry(GameState.QuestKind.GuildExploration, KindKind, 0)
                        GameData.DrawVoyageReport(Disp)
                        Flg2 = GameData.Master.IsEndingConditionMet()
                    Else
                        コマンド問合せ(依頼地 & "の捜索依頼を請けています", False)
                    End If
                ElseIf コマンド問合せ(依頼地 & "の捜索をして欲しいそうです" & vbCrLf & "依頼を請けますか？(友好度+" & Level * 3 & ")", True) = True Then
                    GameData.Text.AddEntry(GameState.QuestKind.GuildExploration, KindKind, 0)
                    GameData.Master.AcceptItemSearch(KindKind)
                End If

                Call ShowGuildDispValue()

            Case MenuAction.MonsterHunt
                Level = GameData.Master.GetMonsterHuntLevel(GameData.Text.CurrentIsland, Accepted)
                依頼地 = GameData.Master.GetMonsterHuntTarget(GameData.Text.CurrentIsland, Level, KindKind)

                If Accepted = True Then
                    If GameData.Text.HasCompletedEntry(GameState.QuestKind.GuildMonsterHunt, KindKind, 0) = True Then
                        コマンド問合せ(依頼地 & "の討伐を報告しました(友好度+" & Level * 2 & ")", False)
                        GameData.Master.CompleteMonsterHunt(KindKind)
                        GameData.Master.AddFriendship(GameData.Text.CurrentIsland, Level * 2)
                        GameData.DrawVoyageReport(Disp)
                        Flg2 = GameData.Master.IsEndingConditionMet()
                    Else
                        コマンド問合せ(依頼地 & "の討伐依頼を請けています", False)
                    End If
                ElseIf コマンド問合せ(依頼地 & "の討伐をして欲しいそうです" & vbCrLf & "依頼を請けますか？(友好度+" & Level * 2 & ")", True) = True Then
                    GameData.Text.AddEntry(GameState.QuestKind.GuildMonsterHunt, KindKind, 0)
                    GameData.Master.AcceptMonsterHunt(KindKind)
                End If

                Call ShowGuildDispValue()

            Case MenuAction.PirateHunt
                Level = GameData.Master.GetPirateHuntLevel(GameData.Text.CurrentIsland, Accepted)
                依頼地 = GameData.Master.GetPirateHuntTarget(GameData.Text.CurrentIsland, Level, KindKind)

                If Accepted = True Then
                    If GameData.Text.HasCompletedEntry(GameState.QuestKind.GuildPirateHunt, KindKind, 0) = True Then
                        コマンド問合せ(依頼地 & "の討伐を報告しました(友好度+" & Level * 3 & ")", False)
                        GameData.Master.CompletePirateHunt(KindKind)
                        GameData.Master.AddFriendship(GameData.Text.CurrentIsland, Level * 3)
                        GameData.DrawVoyageReport(Disp)
                        Flg2 = GameData.Master.IsEndingConditionMet()
                    Else
                        コマンド問合せ(依頼地 & "の討伐依頼を請けています", False)
                    End If
                ElseIf コマンド問合せ(依頼地 & "の討伐をして欲しいそうです" & vbCrLf & "依頼を請けますか？(友好度+" & Level * 3 & ")", True) = True Then
                    GameData.Text.AddEntry(GameState.QuestKind.GuildPirateHunt, KindKind, 0)
                    GameData.Master.AcceptPirateHunt(KindKind)
                End If

                Call ShowGuildDispValue()

            Case MenuAction.TradeLog
                Lst = GameData.Master.GetTradeLogRows(GameData.Text.CurrentIsland)
                If Lst.Count > 0 Then
                    cLi_SetVisible(False)
                    cList.SetItems(GameData.Table.GetColumns("交易ログ"), Lst)
                    cList.Visible = True
                Else
                    コマンド問合せ("", False)
                    Call ShowGuildDispValue()
                End If

        End Select

    End Sub

    Private Sub cCMD_Clicked() Handles cCMD.Clicked
        Dim Flg As Boolean = False

        Select Case cClicked_Kind
            Case MenuAction.PortInvestment

            Case MenuAction.CommerceInvestment
                Dim KND As Integer
                KND = GameData.Master.GetCommerceInvestmentCost(cClickedCur)
                GameData.Text.SubtractMoney(KND)

                GameData.Master.InvestCommerce(cClickedCur)

            Case MenuAction.SpecialtyDevelopment
                Dim KND As Integer
                KND = GameData.Master.GetDevelopmentCost(cClickedCur)
                GameData.Text.SubtractMoney(KND)

                GameData.Master.SetProducingIsland(cClickedCur, GameData.Text.CurrentIsland)
                Flg = GameData.Master.IsEndingConditionMet()

            Case MenuAction.Donation

            Case MenuAction.ItemSearch

        End Select

        cCMD.ResetState()

        Call cLi_SetVisible(True)
        Call ShowGuildDispValue()

        GameData.DrawVoyageReport(Disp)

        If Flg = True Then
            GameData.Text.EndingFlag = True
            Disp.Enabled = False

            RaiseEvent TradeCompleted()
        End If
    End Sub

    Private Sub cMSG_Closed() Handles cMSG.Closed
        cMSG_Active = False
    End Sub

    Private Function コマンド問合せ(Msg As String, Flg As Boolean) As Boolean
        Disp.Enabled = False

        Dim BackImage As System.Drawing.Bitmap
        Dim Pos As System.Drawing.Point
        Dim Sz As System.Drawing.Size
        Dim Result As Boolean

        RaiseEvent DialogOpening()

        Sz = New System.Drawing.Size(480, 360)
        Pos = New System.Drawing.Point(320 + (800 - Sz.Width) \ 2, 0 + (600 - Sz.Height) \ 2)

        BackImage = Overlays.CaptureImage(Disp)
        Calc.FillShade(BackImage, Pos, Sz, Color.Black, 50)
        Calc.DrawFrame(BackImage, Pos, Sz, Color.Gold, 1)

        cMSG_Active = True
        cMSG = New Overlays.ConfirmDialog(GameData.MainForm, Pos, Sz, BackImage, "はい", "いいえ")
        cMSG.ShowMessage(Msg, Flg, False, 10)

        Application.DoEvents()
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While cMSG_Active
        Application.DoEvents()

        Result = cMSG.IsAccepted()

        BackImage.Dispose()
        Disp.BringToFront()

        cMSG.CloseDialog()
        cMSG = Nothing

        RaiseEvent DialogClosed()

        Disp.Enabled = True

        Return Result
    End Function

    Private Sub cLi_ItemClicked(idx As Integer, IDX2 As Integer) Handles cList.SelectionChanged
        Dim KND As Integer = 0

        If cList.IsChecked(idx) = True Then
            cClickedCur = CInt(cList.GetValue(idx, "ID"))

            Dim ReadyFlg As Boolean = False

            Select Case cClicked_Kind
                Case MenuAction.CommerceInvestment
                    KND = GameData.Master.GetCommerceInvestmentCost(cClickedCur)
                    ReadyFlg = True
                Case MenuAction.SpecialtyDevelopment
                    KND = GameData.Master.GetDevelopmentCost(cClickedCur)
                    ReadyFlg = GameData.Master.MeetsTechnologyRequirement(GameData.Text.CurrentIsland, cClickedCur)

            End Select

            If GameData.Text.Money >= KND AndAlso ReadyFlg = True Then
                cCMD.Active = True
            Else
                cCMD.Active = False
            End If

        Else
            cClickedCur = 0
            Select Case cClicked_Kind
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
