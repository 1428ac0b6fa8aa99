' Runs a sea-voyage screen laid over an owner form. A full-size picture box (Disp) holds a
' port-return button, two menu buttons, a chart box (cMap), a request list, and command and cancel
' buttons. Disp's image is the shared canvas for the report, cargo and island panels. The menu
' buttons go through Port_Clicked to ShowCommand, which opens either the chart for picking a
' destination or the guild request list. Chart hovering finds islands by pixel colour and draws
' the route, travel days, food and island details, and a click raises IslandChosen. Choosing a
' request raises a monster or pirate encounter, and ResumeAfterCombat later applies the outcome,
' advances a turn and redraws. ResetView is the common reset every return path uses, and it clears
' selectedRequestId.
Partial Public Class SeaMapPanel

    ''' <summary>
    ''' Raised after the port-return button disables Disp.
    ''' </summary>
    Public Event Dismissed As DismissedHandler
    ''' <summary>
    ''' Raised from cMap_Click with the hovered island's id. It is never raised for the current
    ''' island.
    ''' </summary>
    Public Event IslandChosen As IslandChosenHandler
    ''' <summary>
    ''' Raised from cCMD_Pressed with the enemy id of the selected request, for both MonsterHunt and
    ''' GuildMonsterHunt kinds.
    ''' </summary>
    Public Event MonsterEncountered As MonsterEncounteredHandler
    Public Event PirateEncountered As PirateEncounteredHandler
    ''' <summary>
    ''' Raised from ResumeAfterCombat when the "autosave1" flag is set, the player owns a ship, and
    ''' the continue condition holds.
    ''' </summary>
    Public Event AutoSaveRequested As AutoSaveHandler
    ''' <summary>
    ''' Raised after the TrialEndForm dialog closes and has been disposed.
    ''' </summary>
    Public Event DialogClosed As DialogClosedHandler

    ''' <summary>
    ''' Parent of every other control. Its image is drawn on directly and then refreshed. It is
    ''' disabled while another screen takes over input and re-enabled when the map returns.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    Private WithEvents cPort As ActionButton
    Private WithEvents cMap As PictureBox
    ''' <summary>
    ''' Copy of the chart image used only for hit testing by colour. The bounds check in
    ''' cMap_MouseMove uses this bitmap's size.
    ''' </summary>
    Private islandColorMap As Bitmap
    Private WithEvents cList As ItemListBox
    Private WithEvents cCMD As ActionButton
    Private WithEvents cCancel As ActionButton

    ''' <summary>
    ''' Id of the island under the cursor, 0 when none. cMap_MouseMove sets it, MouseLeave and a
    ''' black pixel clear it, and cMap_Click and the info panel read it.
    ''' </summary>
    Private hoveredIslandId As Integer
    ''' <summary>
    ''' Two buttons. Each button's Value equals its index, which Port_Clicked passes on as the
    ''' MapMode.
    ''' </summary>
    Private menuButtons() As ActionButton

    ''' <summary>
    ''' Sub-view last opened by ShowCommand. cCMD does anything only in Request mode.
    ''' </summary>
    Private Phase As MapMode

    ''' <summary>
    ''' Id of the checked request row, 0 when none.
    ''' </summary>
    Private selectedRequestId As Integer
    Private ShowItemList As Boolean
    ''' <summary>
    ''' Set False before an encounter starts and set to the reported outcome in ResumeAfterCombat.
    ''' </summary>
    Private battleWon As Boolean
    ''' <summary>
    ''' Area on Disp for the island technology grid, fixed in the constructor at (310,470), 240×40.
    ''' </summary>
    Private islandTechRect As Rectangle

    ''' <summary>
    ''' Applies an encounter's outcome. A win completes the request, zeroes InjuredCrew and refills
    ''' shots. A loss with Durability 0 resets ship stats and clears cargo. Any other loss also
    ''' zeroes InjuredCrew and refills shots.
    ''' </summary>
    Public Sub ResumeAfterCombat(ByVal won As Boolean)
        Dim data As PlayerStats

        battleWon = won

        ' data is read once, before the branches. The win and survive branches write it back with
        ' InjuredCrew cleared.
        data = GameData.CurrentVoyage.GetShipStats()
        If battleWon Then
            ' selectedRequestId still holds the request chosen in cCMD_Pressed. ResetView zeroes it, so
            ' this must run before ResetView.
            GameData.Text.CompleteEntry(selectedRequestId)
            data.InjuredCrew = 0
            GameData.CurrentVoyage.SetShipStats(data)
            GameData.CurrentVoyage.RefillShots()
        ElseIf data.Durability = 0 Then
            GameData.CurrentVoyage.ResetShipStats()
            GameData.CurrentVoyage.ClearCargo()
        Else
            data.InjuredCrew = 0
            GameData.CurrentVoyage.SetShipStats(data)
            GameData.CurrentVoyage.RefillShots()
        End If
        ' One turn passes whatever the outcome, before either condition below is tested against
        ' Turn.
        GameData.Text.AdvanceTurns(1)

        ' The inner test repeats the continue condition below, so an autosave is requested only
        ' when the map screen will resume.
        If CBool(GameData.Sound("autosave1")) AndAlso data.ShipTypeId > 0 Then
            If GameData.Save.GetValue() = GameData.Index.GetStoredCount() AndAlso GameData.Text.Turn <= GameData.Save.GetValue() AndAlso GameData.Text.Turn <= GameData.Index.GetStoredCount() Then
                RaiseEvent AutoSaveRequested()
            End If
        End If

        ' When the save value equals the stored count and Turn is within both, the screen resumes
        ' with a fresh view. Otherwise the report is drawn and TrialEndForm is shown modally.
        If GameData.Save.GetValue() = GameData.Index.GetStoredCount() AndAlso GameData.Text.Turn <= GameData.Save.GetValue() AndAlso GameData.Text.Turn <= GameData.Index.GetStoredCount() Then
            Disp.Enabled = True
            GameData.Books.Play("島")
            Call ResetView(True)

            ' Runs after ResetView, because ResetView makes the buttons visible and this sets
            ' their Active state from the stats just written.
            Call UpdateMenuButtons()

            GameData.DrawVoyageReport(Disp)
            Disp.BringToFront()
        Else
            GameData.DrawVoyageReport(Disp)
            Disp.BringToFront()
            Dim carrier As New TrialEndForm
            carrier.ShowDialog()
            ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
            carrier.Dispose()
            RaiseEvent DialogClosed()
        End If
    End Sub
    ''' <summary>
    ''' Sets only the Active state of the two menu buttons, from ship type, crew, money and
    ''' requests. Visibility comes from ResetView. Example: Crew 8 with RequiredCrew 10 makes both
    ''' buttons inactive, whatever the money.
    ''' </summary>
    Private Sub UpdateMenuButtons()
        Dim data As PlayerStats
        data = GameData.CurrentVoyage.GetShipStats()
        ' With no ship (ShipTypeId = 0), both port commands are disabled.
        If data.ShipTypeId = 0 Then
            menuButtons(0).Active = False
            menuButtons(1).Active = False
            Exit Sub
        End If
        Dim shipType As ProfileRecord
        shipType = GameData.Index.GetShipType(data.ShipTypeId)
        ' Both commands need Crew of at least the shipType's RequiredCrew. menuButtons(0) also needs Money of at
        ' least SumJoinedWages, and menuButtons(1) needs at least one guild request.
        If data.Crew < shipType.RequiredCrew Then
            menuButtons(0).Active = False
            menuButtons(1).Active = False
        Else
            ' Equal amounts pass. Wages of 500 against Money of 500 keep the button active, while
            ' 501 disables it.
            If GameData.Progress.SumJoinedWages() > GameData.Text.Money Then
                menuButtons(0).Active = False
            Else
                menuButtons(0).Active = True
            End If
            Dim requests As Collections.ArrayList
            ' The request list is rebuilt on every call, the same way ShowCommand builds it for
            ' the Request view.
            requests = GameData.Text.BuildGuildReport(GameData.Text.CurrentIsland)
            If requests.Count > 0 Then
                menuButtons(1).Active = True
            Else
                menuButtons(1).Active = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' With showMenu True it returns to the top menu. With False it hides the menu so ShowCommand
    ''' can show a sub-view. In both cases the list, chart, command and cancel controls are hidden
    ''' and leftover drawings are erased.
    ''' </summary>
    Private Sub ResetView(ByVal showMenu As Boolean)
        Dim i As Integer

        For i = 0 To menuButtons.Length - 1
            menuButtons(i).Visible = showMenu
        Next
        cList.Visible = False
        cMap.Visible = False
        cCMD.Visible = False
        cCancel.Visible = False

        ' The crop source (310,160, 500×300) matches cMap's location and size, so the chart sits
        ' seamlessly on the background. Redrawing it removes any earlier route lines.
        Using g As Graphics = Graphics.FromImage(cMap.Image)
            With g
                .DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(310, 160, 500, 300), GraphicsUnit.Pixel)
                .DrawImage(GameData.Images.GetImage("海図"), 0, 0, New Rectangle(0, 0, 500, 300), GraphicsUnit.Pixel)
            End With
        End Using
        cMap.Refresh()
        ' Repaints the lower info band (800×120 at 310,470) and the cargo column (200×250 at
        ' 820,160) from the background image.
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            With g
                .DrawImage(GameData.Images.GetImage("出航"), 310, 470, New Rectangle(310, 470, 800, 120), GraphicsUnit.Pixel)
                .DrawImage(GameData.Images.GetImage("出航"), 820, 160, New Rectangle(820, 160, 200, 250), GraphicsUnit.Pixel)
            End With
        End Using
        Disp.Refresh()

        selectedRequestId = 0
    End Sub
    Public Sub ShowMap()
        Call ResetView(True)
        Call UpdateMenuButtons()

        GameData.DrawVoyageReport(Disp)
        With Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub
    Private Sub cPort_Pressed() Handles cPort.Clicked
        Disp.Enabled = False
        RaiseEvent Dismissed()
    End Sub

    ''' <summary>
    ''' mode is a menu button's Value: 0 opens the island chart and 1 opens the request list.
    ''' ResetView(False) first hides the menu and clears any selected request.
    ''' </summary>
    Private Sub ShowCommand(ByVal mode As Integer)
        Phase = CType(mode, MapMode)
        Call ResetView(False)

        Dim cargoRows As Collections.ArrayList
        Select Case Phase
            Case MapMode.Island
                '出航
                Using g As Graphics = Graphics.FromImage(Disp.Image)
                    ' Clears the cargo column before drawing the current cargo.
                    g.DrawImage(GameData.Images.GetImage("出航"), 820, 160, New Rectangle(820, 160, 200, 250), GraphicsUnit.Pixel)

                    cargoRows = GameData.CurrentVoyage.GetCargoRows(True)
                    If cargoRows.Count > 0 Then
                        Dim i As Integer
                        Dim fnt As Font
                        Dim card As Row
                        Dim good As ItemRecord2

                        i = 0
                        fnt = New Font("MS UI Gothic", 14)
                        ' Cargo fills columns of five. i \ 5 picks a 100-pixel column and i Mod 5
                        ' picks a 50-pixel row. Example: i = 7 puts the icon at (920,260) and
                        ' Cell(1)'s text at (970,260).
                        For Each card In cargoRows
                            With card
                                good = GameData.Index.GetTradeGood(CInt(.Cell(0)))
                                g.DrawImage(GameData.Images.GetImage(good.Name), 820 + (i \ 5) * 100, 160 + (i Mod 5) * 50, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                                Calc.DrawText(g, .Cell(1), fnt, New RectangleF(870 + (i \ 5) * 100, 160 + (i Mod 5) * 50, 50, 50), Color.White, StringAlignment.Near, StringAlignment.Far, False)
                            End With
                            i += 1
                        Next
                        fnt.Dispose()
                    End If
                End Using

                ' Only the chart and cancel button appear here. The route and island panel are
                ' drawn later, as the mouse moves.
                cMap.Visible = True
                cMap.BringToFront()

                cCancel.Visible = True

            Case MapMode.Request
                Dim requests As Collections.ArrayList
                requests = GameData.Text.BuildGuildReport(GameData.Text.CurrentIsland)
                ' With an empty list, none of the list, command or cancel controls is made
                ' visible.
                If requests.Count > 0 Then
                    cList.SetItems(GameData.Table.GetColumns("討伐依頼"), requests)
                    cList.Visible = True

                    cCMD.Visible = True
                    ' cCMD stays inactive until cList_SelectionChanged reports a checked row.
                    cCMD.Active = False

                    cCancel.Visible = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Acts only on a hovered island other than the current one. Disp is disabled and mouse capture
    ''' released before the host is told.
    ''' </summary>
    Private Sub cMap_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cMap.Click
        If hoveredIslandId > 0 Then
            If hoveredIslandId <> GameData.Text.CurrentIsland Then
                Disp.Enabled = False
                cMap.Capture = False
                RaiseEvent IslandChosen(hoveredIslandId)
            End If
        End If
    End Sub
    Private Sub cMap_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles cMap.MouseEnter
        cMap.Focus()
    End Sub
    Private Sub cMap_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles cMap.MouseLeave
        ' After the cursor leaves, a click does nothing, although the last route stays drawn.
        hoveredIslandId = 0
    End Sub

    ''' <summary>
    ''' Maps the cursor to an island by colour. For a newly hovered island it redraws the route and
    ''' fills the info panel. Over a black pixel it clears both.
    ''' </summary>
    Private Sub cMap_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cMap.MouseMove
        Dim pixel As Color
        ' GetPixel throws for coordinates outside the bitmap, so those moves are ignored.
        If e.X < 0 OrElse e.Y < 0 OrElse e.X >= islandColorMap.Width OrElse e.Y >= islandColorMap.Height Then Exit Sub
        pixel = islandColorMap.GetPixel(e.X, e.Y)

        Dim islandRecords As Collection
        islandRecords = GameData.Index.GetIslands()

        Dim key As String
        ' The island is found by pixel colour. islandColorMap's colour at the cursor, as six hex
        ' digits, must equal a port's MapColor.
        key = String.Format("{0:X2}{1:X2}{2:X2}", pixel.R, pixel.G, pixel.B)

        Dim islandChanged As Boolean
        islandChanged = False
        Dim record As ExtendedRecord
        For Each record In islandRecords
            With record
                If .MapColor = key Then
                    ' Re-hovering the selected island or hovering the current one leaves islandChanged
                    ' False, so the route already drawn is not redrawn.
                    If hoveredIslandId = .Id OrElse .Id = GameData.Text.CurrentIsland Then Exit For

                    hoveredIslandId = .Id
                    islandChanged = True
                    Exit For
                End If
            End With
        Next
        If islandChanged Then
            Dim lowerId As Integer
            Dim higherId As Integer
            lowerId = hoveredIslandId
            higherId = GameData.Text.CurrentIsland
            ' Link records match only as LowerIslandId = smaller id and HigherIslandId = larger id. The pair is
            ' sorted so the route is found in either direction.
            If lowerId > higherId Then
                lowerId = GameData.Text.CurrentIsland
                higherId = hoveredIslandId
            End If

            ' Links for the pair are used in collection order. The first point starts the polyline
            ' and each later point adds a segment.
            Dim routeLinks As Collection
            routeLinks = GameData.Index.GetRouteWaypoints()
            Dim p1 As Point
            ' An X of -1 marks that no start point has been taken yet.
            p1 = New Point(-1, -1)
            Dim p2 As Point
            p2 = New Point(0, 0)
            Dim distance As Integer
            distance = 0
            Dim lastPoint As Point
            Dim link As MetricSet
            Using g As Graphics = Graphics.FromImage(cMap.Image)
                With g
                    ' Clears the previous route before drawing the new one.
                    .DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(310, 160, 500, 300), GraphicsUnit.Pixel)
                    .DrawImage(GameData.Images.GetImage("海図"), 0, 0, New Rectangle(0, 0, 500, 300), GraphicsUnit.Pixel)

                    For Each link In routeLinks
                        With link
                            If .LowerIslandId = lowerId AndAlso .HigherIslandId = higherId Then
                                ' Waypoints are in map units ten times the chart's pixels, and \
                                ' 10 scales them to cMap. Example: from (1000,500) to (1300,900)
                                ' adds 500 to distance and draws a line from (100,50) to (130,90).
                                If p1.X >= 0 Then
                                    ' distance is an Integer, so the running total is rounded
                                    ' after each segment is added.
                                    distance += Math.Sqrt((Math.Pow(Math.Abs(lastPoint.X - (.MapX)), 2)) + (Math.Pow(Math.Abs(lastPoint.Y - (.MapY)), 2)))

                                    lastPoint.X = .MapX
                                    lastPoint.Y = .MapY
                                    p2.X = .MapX \ 10
                                    p2.Y = .MapY \ 10

                                    g.DrawLine(Pens.Red, p1, p2)

                                    ' The next segment starts where this one ended.
                                    p1 = p2
                                Else
                                    p1.X = .MapX \ 10
                                    p1.Y = .MapY \ 10

                                    lastPoint.X = .MapX
                                    lastPoint.Y = .MapY
                                End If
                            End If
                        End With
                    Next
                End With
            End Using


            Using g As Graphics = Graphics.FromImage(Disp.Image)
                Dim fnt As Font
                fnt = New Font("MS UI Gothic", 14)

                Dim stats As PlayerStats
                stats = GameData.CurrentVoyage.GetShipStats()

                '速度計算
                Dim speed As Integer
                Dim shipType As ProfileRecord
                ' Speed and crew factors come from the player's ship type (ShipTypeId), not the hovered
                ' island.
                shipType = GameData.Index.GetShipType(stats.ShipTypeId)
                ' The tests run from the highest tier down, so their order matters. With bonus B
                ' and threshold V = RequiredSkill: B >= 4V gives x1.25, B >= 3V gives x1.1, B < V gives
                ' x0.75, B < 2V gives x0.9, and otherwise x1. The result is rounded into an
                ' Integer: Speed 10 gives 12.5, which rounds to 12.
                If shipType.RequiredSkill * 4 <= GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) Then
                    speed = shipType.Speed * 1.25
                ElseIf shipType.RequiredSkill * 3 <= GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) Then
                    speed = shipType.Speed * 1.1
                ElseIf shipType.RequiredSkill > GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) Then
                    speed = shipType.Speed * 0.75
                ElseIf shipType.RequiredSkill * 2 > GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) Then
                    speed = shipType.Speed * 0.9
                Else
                    speed = shipType.Speed
                End If
                Dim days As Integer

                ' Same tier tests as speed, applied to the Surveyor bonus, giving 15, 12, 5, 8 or
                ' 10. Example: RequiredSkill 10 and bonus 25 fail all four tests, giving 10.
                Dim dayLength As Integer
                If shipType.RequiredSkill * 4 <= GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Surveyor) Then
                    dayLength = 15
                ElseIf shipType.RequiredSkill * 3 <= GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Surveyor) Then
                    dayLength = 12
                ElseIf shipType.RequiredSkill > GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Surveyor) Then
                    dayLength = 5
                ElseIf shipType.RequiredSkill * 2 > GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Surveyor) Then
                    dayLength = 8
                Else
                    dayLength = 10
                End If
                ' Days at sea are the distance divided by the crew factor times speed, plus one,
                ' so even a zero-length route takes 1 day. Integer division truncates: 250 \ (10 *
                ' 5) + 1 = 6. speed must not be 0, or this throws DivideByZeroException.
                days = distance \ (dayLength * speed) + 1

                Dim food As Integer
                Dim crew As Integer
                Dim hoveredIsland As ExtendedRecord

                crew = stats.Crew
                ' Food is days at sea times a per-day ration that grows with Crew. For Crew = 25
                ' and 6 days: 25 \ 20 gives (1+1)*6 = 12 with HasGalley set and a cook bonus of at
                ' least 25. It gives (2+1)*6 = 18 with HasGalley and a smaller bonus, and (2+1)*6 = 18
                ' without HasGalley.
                If stats.HasGalley Then
                    If crew <= GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Cook) Then
                        food = (crew \ 20 + 1) * days
                    Else
                        food = (crew \ 12 + 1) * days
                    End If
                Else
                    food = (crew \ 10 + 1) * days
                End If

                ' The Index record supplies the name. The Master record supplies friendship,
                ' technology levels and port level.
                hoveredIsland = GameData.Index.GetIsland(hoveredIslandId)
                Dim islandStats As StatBlock2
                islandStats = GameData.Master.GetIsland(hoveredIslandId)

                Calc.DrawText(g, hoveredIsland.Name & " 友好度 = " & islandStats.Friendship & " 距離 = " & distance, fnt, New RectangleF(550, 470, 560, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)
                ' The bracketed value is food capacity, FoodRooms × FoodPerRoom, shown next to the
                ' required food. Example: 3 rooms × 20 = 60.
                Calc.DrawText(g, "予想航海日数 = " & days & " 必要食料 = " & food & "(" & (stats.FoodRooms * shipType.FoodPerRoom) & ")", fnt, New RectangleF(550, 490, 500, 20), Color.White, StringAlignment.Near, StringAlignment.Near, False)

                ' Three columns at offsets 20, 100 and 180, and two 20-pixel rows. The last cell
                ' shows the warehouse capacity for the island's PortLevel.
                g.DrawImage(GameData.Images.GetImage("島技術"), islandTechRect.Left, islandTechRect.Top, New Rectangle(0, 0, 240, 40), GraphicsUnit.Pixel)
                Calc.DrawText(g, islandStats.FloraFaunaTechnology, fnt, New RectangleF(islandTechRect.Left + 20, islandTechRect.Top, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                Calc.DrawText(g, islandStats.FoodProcessingTechnology, fnt, New RectangleF(islandTechRect.Left + 100, islandTechRect.Top, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                Calc.DrawText(g, islandStats.MineralTechnology, fnt, New RectangleF(islandTechRect.Left + 180, islandTechRect.Top, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                Calc.DrawText(g, islandStats.JewelryTechnology, fnt, New RectangleF(islandTechRect.Left + 20, islandTechRect.Top + 20, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                Calc.DrawText(g, islandStats.MetalworkingTechnology, fnt, New RectangleF(islandTechRect.Left + 100, islandTechRect.Top + 20, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                Calc.DrawText(g, CStr(GameData.Master.GetWarehouseCapacity(islandStats.PortLevel)), fnt, New RectangleF(islandTechRect.Left + 180, islandTechRect.Top + 20, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)

                Dim item As Row
                Dim good As ItemRecord2
                Dim i As Integer
                Dim goods As Collections.ArrayList
                ' The island's goods run along the bottom from x=310 in 60-pixel steps, with
                ' Cell(1) under each icon.
                goods = GameData.Master.GetIslandGoodRows(hoveredIslandId)

                i = 0
                For Each item In goods
                    good = GameData.Index.GetTradeGood(CInt(item.Cell(0)))
                    g.DrawImage(GameData.Images.GetImage(good.Name), 310 + i * 60, 520, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)

                    Calc.DrawText(g, item.Cell(1), fnt, New RectangleF(310 + i * 60, 570, 48, 18), Color.White, StringAlignment.Center, StringAlignment.Far, False)
                    i += 1
                Next
                Disp.Refresh()
                fnt.Dispose()
            End Using
            cMap.Refresh()
        ElseIf Not islandChanged AndAlso key = "000000" Then
            Using g As Graphics = Graphics.FromImage(cMap.Image)
                g.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(310, 160, 500, 300), GraphicsUnit.Pixel)
                g.DrawImage(GameData.Images.GetImage("海図"), 0, 0, New Rectangle(0, 0, 500, 300), GraphicsUnit.Pixel)
            End Using
            Using g As Graphics = Graphics.FromImage(Disp.Image)
                g.DrawImage(GameData.Images.GetImage("出航"), 310, 470, New Rectangle(310, 470, 800, 120), GraphicsUnit.Pixel)
            End Using
            Disp.Refresh()

            hoveredIslandId = 0

            cMap.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Only the Request view acts. Disp is disabled and shots are refilled before the encounter
    ''' event goes out.
    ''' </summary>
    Private Sub cCMD_Pressed() Handles cCMD.Clicked
        If Phase = MapMode.Request Then
            Disp.Enabled = False
            Dim questKind As GameState.QuestKind
            Dim battleStarted As Boolean

            ' selectedRequestId is set by cList_SelectionChanged. cCMD is only active when a row with an ID was
            ' selected.
            questKind = GameData.Text.GetEntryKind(selectedRequestId)
            battleStarted = True
            battleWon = False
            GameData.CurrentVoyage.RefillShots()

            ' A quest kind other than these four raises no event.
            Select Case questKind
                Case GameState.QuestKind.MonsterHunt
                    RaiseEvent MonsterEncountered(GameData.Text.GetEntryEnemyId(selectedRequestId))
                Case GameState.QuestKind.PirateHunt
                    RaiseEvent PirateEncountered(GameData.Text.GetEntryEnemyId(selectedRequestId))
                Case GameState.QuestKind.GuildMonsterHunt
                    RaiseEvent MonsterEncountered(GameData.Text.GetEntryEnemyId(selectedRequestId))
                Case GameState.QuestKind.GuildPirateHunt
                    RaiseEvent PirateEncountered(GameData.Text.GetEntryEnemyId(selectedRequestId))
            End Select
            If battleStarted Then Exit Sub
            GameData.Text.CompleteEntry(selectedRequestId)
            Call ResetView(True)
            Call UpdateMenuButtons()
            GameData.DrawVoyageReport(Disp)
            Disp.BringToFront()
            Disp.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' row is the list row whose check changed. The ID column of a checked row becomes the selected
    ''' request.
    ''' </summary>
    Private Sub cList_SelectionChanged(ByVal row As Integer, ByVal column As Integer) Handles cList.SelectionChanged
        ' Without a selected row, selectedRequestId is cleared and the command stays inactive.
        If cList.IsChecked(row) Then
            cCMD.Active = True
            selectedRequestId = CInt(cList.GetValue(row, "ID"))
        Else
            cCMD.Active = False
            selectedRequestId = 0
        End If
    End Sub

    ''' <summary>
    ''' mode is the clicked button's Value, which the constructor sets to the button's index.
    ''' </summary>
    Private Sub Port_Clicked(ByVal mode As Integer)
        ' menuButtons(0) は出航(島を選ぶ)、menuButtons(1) は討伐依頼の一覧
        Call ShowCommand(mode)
    End Sub

    Private Sub cCancel_Pressed() Handles cCancel.Clicked
        ' 島選び・依頼選びをやめて出航画面に戻る
        Call ResetView(True)
        ' Unlike ShowMap, Disp's enabled state and z-order are left unchanged.
        Call UpdateMenuButtons()

        GameData.DrawVoyageReport(Disp)
    End Sub

    ''' <summary>
    ''' Builds every control once. Disp starts visible but disabled until ShowMap enables it. Each
    ''' button and the list get Disp.Image as their background.
    ''' </summary>
    Public Sub New(ByRef owner As Form)
        Dim back As Bitmap
        Dim captions() As String
        Dim i As Integer

        Disp = New PictureBox

        '背景("出航")
        back = New Bitmap(owner.Width, owner.Height)
        Using g As Graphics = Graphics.FromImage(back)
            g.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Rectangle(0, 0, back.Width, back.Height), GraphicsUnit.Pixel)
        End Using
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = back
            .Enabled = False
            .Visible = True
        End With
        owner.Controls.Add(Disp)

        cPort = New ActionButton(New Point(965, 602), New Size(150, 25))
        With cPort
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "港に戻る"
        End With
        Disp.Controls.Add(cPort)

        '出航・討伐依頼
        ReDim menuButtons(1)
        captions = New String() {"出航", "討伐依頼"}
        For i = 0 To menuButtons.Length - 1
            ' The buttons stack at x=345, at y=25 and y=65.
            menuButtons(i) = New ActionButton(New Point(345, 25 + i * 40), New Size(150, 25))
            With menuButtons(i)
                .FontSize = 14
                .SetBackground(Disp.Image)
                .Caption = captions(i)
                .Value = i
                ' Array elements cannot be WithEvents fields, which Handles needs, so the handler
                ' is attached with AddHandler.
                AddHandler .Clicked, AddressOf Port_Clicked
            End With
            Disp.Controls.Add(menuButtons(i))
        Next i

        '海図(「出航」の 310,160 から 500×300 を切り抜いた上に描く)
        cMap = New PictureBox
        With cMap
            .Location = New Point(310, 160)
            .Size = New Size(500, 300)
            ' cMap gets its own 500×300 bitmap, which ResetView paints.
            .Image = New Bitmap(500, 300)
            .Visible = False
        End With
        Disp.Controls.Add(cMap)
        ' 島の判定用。海図の島の画素の色が港の MapColor("RRGGBB")、海は透明(000000)
        islandColorMap = New Bitmap(GameData.Images.GetImage("海図"))

        ' 島技術(240×40)は海図の下、友好度・距離の左に描く
        islandTechRect = New Rectangle(310, 470, 240, 40)

        ' The list shares the menu's position at (345,25). This works because ResetView(False)
        ' hides the menu before the list is shown.
        cList = New ItemListBox(New Point(345, 25), Disp.Image, False)
        With cList
            .FlickEnabled = False
            .VisibleRows = 21
            .SetScrollImage(GameData.Images.GetImage("スクロール"))
            .Visible = False
        End With
        Disp.Controls.Add(cList)

        ' cCancel and cCMD share the row at y=562, above cPort at y=602.
        cCMD = New ActionButton(New Point(965, 562), New Size(150, 25))
        With cCMD
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "決定"
            .Visible = False
        End With
        Disp.Controls.Add(cCMD)

        cCancel = New ActionButton(New Point(795, 562), New Size(150, 25))
        With cCancel
            .FontSize = 14
            .SetBackground(Disp.Image)
            .Caption = "戻る"
            .Visible = False
        End With
        Disp.Controls.Add(cCancel)
    End Sub

    Public Delegate Sub DismissedHandler()
    Public Delegate Sub IslandChosenHandler(ByVal IslandID As Integer)
    Public Delegate Sub MonsterEncounteredHandler(ByVal MonsterID As Integer)
    Public Delegate Sub AutoSaveHandler()
    Public Delegate Sub DialogClosedHandler()
    Public Delegate Sub PirateEncounteredHandler(ByVal PirateID As Integer)

    ''' <summary>
    ''' The values match the menu button indices, which ShowCommand casts to this enum.
    ''' </summary>
    Private Enum MapMode As Integer
        Island = 0
        Request = 1
    End Enum
End Class
