' Runs the port menus. It builds each sub-screen on one owner form, sends town-menu selections to
' the matching screen, and reopens the town menu when a sub-screen closes. It also re-raises the
' screens' events as its own, so outer code never handles the screens directly. CreateScreens must
' run first, because the screen fields are Nothing until then and the other methods and handlers
' use them. Both cave-return methods advance the turn by days taken from the cave's rank, then
' either reopen the port or show the trial-end dialog, depending on one three-part turn check.
Partial Public Class PortController
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach when CreateScreens assigns each
    ''' field. Assigning a new object to a field moves its handlers to the new object and away from
    ''' the old one.
    ''' </summary>
    Private WithEvents cShop As ShopView
    Private WithEvents cDock As ShipyardPanel
    Private WithEvents cPort As TownMenu
    Private WithEvents cGuild As GuildMenu
    Private WithEvents cTrade As PortMarketScreen
    Private WithEvents cPub As TavernScreen
    Private WithEvents cShipyard As ShipyardPanel2
    Private WithEvents cPurchase As SellWindow
    Private WithEvents cFormation As FormationScreen
    Private WithEvents cCharge As AlchemyScreen
    Private WithEvents cEstablish As OptionsScreen
    Private WithEvents cAdventure As CaveScreen2
    Private WithEvents cInfomation As MapDetailPanel
    Private WithEvents cVoyage As SeaMapPanel
    Private WithEvents cReturnCave As ItemTradeScreen

    ''' <summary>
    ''' All the parameterless delegates have the same shape. BusyStarted uses ReturnHandler and
    ''' BusyEnded uses SeaDepartedHandler, with no difference in how they are raised or handled.
    ''' </summary>
    Public Delegate Sub EndingHandler()
    Public Delegate Sub CommandHandler(cmd As String)
    Public Delegate Sub ScreenHandler(cmd As String)
    Public Delegate Sub SeaDepartedHandler()
    Public Delegate Sub MonsterHandler(pMonsterID As Integer)
    Public Delegate Sub AutosaveHandler()
    Public Delegate Sub IslandHandler(IslandID As Integer)
    Public Delegate Sub DialogClosedHandler()
    Public Delegate Sub ReturnHandler()
    ''' <summary>
    ''' CaveHandler takes the cave id first, while the cave screen's own event passes the members
    ''' first, so cAdventure_ExpeditionRequested reorders them.
    ''' </summary>
    Public Delegate Sub CaveHandler(CaveID As Integer, clMember As Collection, HavingItem As Row)
    Public Delegate Sub PirateHandler(pPirateID As Integer)

    Public Event EndingReached As EndingHandler
    Public Event CommandRequested As CommandHandler
    Public Event ScreenEntered As ScreenHandler

    Public Event BusyStarted As ReturnHandler
    Public Event BusyEnded As SeaDepartedHandler
    Public Event IslandVisited As IslandHandler

    Public Event ExpeditionRequested As CaveHandler
    Public Event PirateEncountered As PirateHandler
    Public Event MonsterEncountered As MonsterHandler
    Public Event AutosaveRequested As AutosaveHandler
    Public Event DialogClosed As DialogClosedHandler

    ''' <summary>
    ''' Raises ScreenEntered with a label just before each screen is built, so a listener can report
    ''' load progress. The item trade screen is built last with no label. If a constructor throws,
    ''' that field and every later one stay Nothing. owner is passed ByRef but never reassigned
    ''' here.
    ''' </summary>
    Public Sub CreateScreens(ByRef owner As Form)
        RaiseEvent ScreenEntered("港")
        cPort = New TownMenu(owner)
        RaiseEvent ScreenEntered("ドック")
        cDock = New ShipyardPanel(owner)
        RaiseEvent ScreenEntered("武器屋")
        cShop = New ShopView(owner)

        RaiseEvent ScreenEntered("ギルド")
        cGuild = New GuildMenu(owner)
        RaiseEvent ScreenEntered("交易所")
        cTrade = New PortMarketScreen(owner)
        RaiseEvent ScreenEntered("酒場")
        cPub = New TavernScreen(owner)
        RaiseEvent ScreenEntered("造船所")
        cShipyard = New ShipyardPanel2(owner)
        RaiseEvent ScreenEntered("買い取り屋")
        cPurchase = New SellWindow(owner)
        RaiseEvent ScreenEntered("編成")
        cFormation = New FormationScreen(owner)
        RaiseEvent ScreenEntered("錬金")
        cCharge = New AlchemyScreen(owner)
        RaiseEvent ScreenEntered("システム")
        cEstablish = New OptionsScreen(owner)
        RaiseEvent ScreenEntered("洞窟探索")
        cAdventure = New CaveScreen2(owner)
        RaiseEvent ScreenEntered("情報")
        cInfomation = New MapDetailPanel(owner)
        RaiseEvent ScreenEntered("出航")
        cVoyage = New SeaMapPanel(owner)
        cReturnCave = New ItemTradeScreen(owner)
    End Sub

    Public Sub StartAdventure()
        cAdventure.ClearSlots()
    End Sub

    Public Sub ResumeAfterCombat(won As Boolean)
        cVoyage.ResumeAfterCombat(won)
    End Sub

    ''' <summary>
    ''' The turn advances by the cave's rank-based day count before the check, so a long cave can
    ''' push the turn past the limit and end in the trial dialog. foundItems must not be Nothing,
    ''' because its Count is read. With items, the trade screen opens, and its Completed handler
    ''' later does the autosave and port reopen; with none, both happen here.
    ''' </summary>
    Public Sub ReturnFromClearedCave(caveId As Integer, foundItems As Collection, itemTraits As Collection)
        Dim cave As CaveDefinition = GameData.Index.GetCave(caveId)
        Dim caveDays As Integer = GameData.Master.GetCaveDays(cave.Rank)
        GameData.Text.AdvanceTurns(caveDays)

        ' Passes only when GameData.Save.GetValue is at least the stored count and the turn is no
        ' more than either. For example, saved 30, stored 30 and turn 28 passes, but turn 31 or a
        ' saved value of 29 fails.
        If GameData.Save.GetValue >= GameData.Index.GetStoredCount AndAlso GameData.Text.Turn <= GameData.Save.GetValue AndAlso GameData.Text.Turn <= GameData.Index.GetStoredCount Then
            GameData.Books.Play("島")

            If foundItems.Count > 0 Then
                cReturnCave.Open(caveId, foundItems, itemTraits)
            Else
                If GameData.Sound("autosave2") Then
                    RaiseEvent AutosaveRequested()
                End If
                cPort.Open()
            End If
        Else
            ' ShowDialog blocks until the form closes, and Dispose then frees it. DialogClosed is
            ' raised and the port is not reopened on this path.
            Dim trialForm As New TrialEndForm
            trialForm.ShowDialog()
            trialForm.Dispose()
            RaiseEvent DialogClosed()
        End If
    End Sub

    ''' <summary>
    ''' This uses the same check as ReturnFromClearedCave but has no party step. Autosave, if enabled, fires
    ''' before the port opens, and "島" is announced after cPort.Open rather than before it.
    ''' </summary>
    Public Sub ReturnFromWipedCave(caveId As Integer)
        Dim cave As CaveDefinition = GameData.Index.GetCave(caveId)
        Dim caveDays As Integer = GameData.Master.GetCaveDays(cave.Rank)
        GameData.Text.AdvanceTurns(caveDays)

        If GameData.Sound("autosave2") Then
            ' This check runs first so autosave happens only when the port will open. The check is
            ' evaluated again below, after the autosave handlers have run.
            If GameData.Save.GetValue >= GameData.Index.GetStoredCount AndAlso GameData.Text.Turn <= GameData.Save.GetValue AndAlso GameData.Text.Turn <= GameData.Index.GetStoredCount Then
                RaiseEvent AutosaveRequested()
            End If
        End If


        If GameData.Save.GetValue >= GameData.Index.GetStoredCount AndAlso GameData.Text.Turn <= GameData.Save.GetValue AndAlso GameData.Text.Turn <= GameData.Index.GetStoredCount Then
            cPort.Open()
            GameData.Books.Play("島")
        Else
            Dim trialForm As New TrialEndForm
            trialForm.ShowDialog()
            trialForm.Dispose()
            RaiseEvent DialogClosed()
        End If
    End Sub

    ''' <summary>
    ''' Calls GameData.Books.Play with "島" before opening the town menu, unless announce is False.
    ''' </summary>
    Public Sub ShowIsland(Optional announce As Boolean = True)
        If announce Then GameData.Books.Play("島")
        cPort.Open()
    End Sub

    ''' <summary>
    ''' Each command is compared with the labels exactly, and a command that matches none does
    ''' nothing. Each screen is opened through its own entry method, and the close handlers below
    ''' return to the town menu.
    ''' </summary>
    Private Sub cPort_ShopSelected(command As String) Handles cPort.ShopSelected
        Select Case command
            Case "武器屋"
                cShop.Show()
            Case "ドック"
                cDock.Open()
            Case "ギルド"
                cGuild.Show()
            Case "交易所"
                cTrade.Show()
            Case "酒場"
                cPub.Show()
            Case "造船所"
                cShipyard.Show()
            Case "買い取り屋"
                cPurchase.Show()
            Case "編成"
                cFormation.ReturnToMenu()
            Case "錬金"
                cCharge.Show()
            Case "システム"
                cEstablish.LoadSettings()
            Case "洞窟探検"
                cAdventure.Show()
            Case "出航"
                cVoyage.ShowMap()
            Case "情報"
                cInfomation.ClearSelection()
        End Select
    End Sub

    ''' <summary>
    ''' This handler and each other close handler below reopen the town menu, so closing any of
    ''' these sub-screens returns there.
    ''' </summary>
    Private Sub cShop_Dismissed() Handles cShop.Dismissed
        cPort.Open()
    End Sub

    Private Sub cDock_Closed() Handles cDock.Closed
        cPort.Open()
    End Sub

    ''' <summary>
    ''' Town-menu commands other than shop selections are not handled here; they are passed outward
    ''' unchanged.
    ''' </summary>
    Private Sub cPort_CommandInvoked(command As String) Handles cPort.CommandInvoked
        RaiseEvent CommandRequested(command)
    End Sub

    Private Sub cCharge_Closed() Handles cCharge.Closed
        cPort.Open()
    End Sub

    Private Sub cEstablish_BackPressed() Handles cEstablish.BackPressed
        cPort.Open()
    End Sub

    Private Sub cFormation_Closed() Handles cFormation.Closed
        cPort.Open()
    End Sub

    Private Sub cGuild_Closed() Handles cGuild.Closed
        cPort.Open()
    End Sub

    Private Sub cPub_Closed() Handles cPub.Closed
        cPort.Open()
    End Sub

    Private Sub cPurchase_Closed() Handles cPurchase.Closed
        cPort.Open()
    End Sub

    Private Sub cShipyard_Closed() Handles cShipyard.Closed
        cPort.Open()
    End Sub

    Private Sub cTrade_CloseRequested() Handles cTrade.CloseRequested
        cPort.Open()
    End Sub

    Private Sub cInfomation_Closed() Handles cInfomation.Closed
        cPort.Open()
    End Sub

    ''' <summary>
    ''' For the alchemy, tavern, guild, trade and formation screens, the opening event maps to
    ''' BusyStarted and the closing one to BusyEnded.
    ''' </summary>
    Private Sub cCharge_DialogOpening() Handles cCharge.DialogOpening
        RaiseEvent BusyStarted()
    End Sub

    Private Sub cCharge_DialogClosed() Handles cCharge.DialogClosed
        RaiseEvent BusyEnded()
    End Sub

    Private Sub cPub_DialogOpening() Handles cPub.DialogOpening
        RaiseEvent BusyStarted()
    End Sub

    Private Sub cPub_DialogClosed() Handles cPub.DialogClosed
        RaiseEvent BusyEnded()
    End Sub

    ''' <summary>
    ''' Calls GameData.Books.Play with "エンディング", then raises EndingReached. It does not reopen the
    ''' port, so the listener decides what follows.
    ''' </summary>
    Private Sub cGuild_TradeCompleted() Handles cGuild.TradeCompleted
        GameData.Books.Play("エンディング")
        RaiseEvent EndingReached()
    End Sub

    Private Sub cGuild_DialogOpening() Handles cGuild.DialogOpening
        RaiseEvent BusyStarted()
    End Sub

    Private Sub cGuild_DialogClosed() Handles cGuild.DialogClosed
        RaiseEvent BusyEnded()
    End Sub

    ''' <summary>
    ''' Voyage events are passed outward unchanged.
    ''' </summary>
    Private Sub cVoyage_AutoSaveRequested() Handles cVoyage.AutoSaveRequested
        RaiseEvent AutosaveRequested()
    End Sub


    Private Sub cVoyage_Dismissed() Handles cVoyage.Dismissed
        cPort.Open()
    End Sub

    Private Sub cVoyage_MonsterEncountered(monsterId As Integer) Handles cVoyage.MonsterEncountered
        RaiseEvent MonsterEncountered(monsterId)
    End Sub

    Private Sub cVoyage_PirateEncountered(pirateId As Integer) Handles cVoyage.PirateEncountered
        RaiseEvent PirateEncountered(pirateId)
    End Sub

    Private Sub cVoyage_IslandChosen(islandId As Integer) Handles cVoyage.IslandChosen
        RaiseEvent IslandVisited(islandId)
    End Sub

    Private Sub cAdventure_ReturnRequested() Handles cAdventure.ReturnRequested
        cPort.Open()
    End Sub

    ''' <summary>
    ''' Swaps the first two arguments to match the CaveHandler order of cave id, members, then item.
    ''' </summary>
    Private Sub cAdventure_ExpeditionRequested(members As Collection, caveId As Integer, havingItem As Row) Handles cAdventure.ExpeditionRequested
        RaiseEvent ExpeditionRequested(caveId, members, havingItem)
    End Sub

    ''' <summary>
    ''' Autosave is raised before the port reopens, the same order as ReturnFromClearedCave uses when there
    ''' are no members.
    ''' </summary>
    Private Sub cReturnCave_Completed() Handles cReturnCave.Completed
        ' GameData.Sound("autosave2") is read when the trade screen completes, not when it was
        ' opened.
        If GameData.Sound("autosave2") Then
            RaiseEvent AutosaveRequested()
        End If

        cPort.Open()
    End Sub

    Private Sub cTrade_DialogOpened() Handles cTrade.DialogOpened
        RaiseEvent BusyStarted()
    End Sub

    Private Sub cTrade_DialogClosed() Handles cTrade.DialogClosed
        RaiseEvent BusyEnded()
    End Sub

    Private Sub cFormation_DialogOpening() Handles cFormation.DialogOpening
        RaiseEvent BusyStarted()
    End Sub

    Private Sub cFormation_DialogClosed() Handles cFormation.DialogClosed
        RaiseEvent BusyEnded()
    End Sub

    ''' <summary>
    ''' Closing the town menu or the voyage map surfaces as DialogClosed, the same event the
    ''' trial-end path raises.
    ''' </summary>
    Private Sub cPort_Closed() Handles cPort.Closed
        RaiseEvent DialogClosed()
    End Sub

    Private Sub cVoyage_DialogClosed() Handles cVoyage.DialogClosed
        RaiseEvent DialogClosed()
    End Sub
End Class
