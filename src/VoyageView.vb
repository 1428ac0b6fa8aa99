' Runs one voyage between two islands as a blocking loop that moves a ship sprite along route
' waypoints on a PictureBox and, each pass, simulates food, crew discontent, mutiny, healing,
' repairs, monster fights and random sea events. RunVoyage drives everything: it loads the ship's
' stats and type, builds the waypoint array, then calls Redraw after each step, and Redraw layers
' DrawSea, DrawMessages and DrawStatus onto the PictureBox bitmap. The stats, ship, food, foodMax
' and messages fields are shared state that RunVoyage must set up before the drawing methods read
' them. Monster fights go out through MonsterEncountered, and the loop pumps window messages until
' ResumeAfterCombat clears inBattle. When the loop ends, the stats are written back on arrival, or
' on a loss the crew, cargo and stats are reset and the player is placed at the island nearest the
' final position.
Partial Public Class VoyageView

    ''' <summary>
    ''' Created in New to cover the owner form. Its Image is the bitmap that RunVoyage draws into,
    ''' and its ClientSize sets the viewport width and height used by DrawSea and the clamping
    ''' against the 5000 by 3000 map.
    ''' </summary>
    Private mapBox As PictureBox
    Public Delegate Sub MonsterEncounterHandler(ByVal MonsterID As Integer)
    Public Delegate Sub PirateEncounterHandler(ByVal PirateID As Integer)
    Public Delegate Sub IslandReachedHandler(ByVal IslandID As Integer)
    Public Delegate Sub VoyageStartingHandler()
    Public Delegate Sub VoyageEndingHandler()
    Public Delegate Sub VoyageCompletedHandler()
    ''' <summary>
    ''' Raised with an ID from 1 to 29, picked from the band for the rolled rank. RunVoyage then
    ''' waits until ResumeAfterCombat is called.
    ''' </summary>
    Event MonsterEncountered As MonsterEncounterHandler
    Event PirateEncountered As PirateEncounterHandler
    Event IslandReached As IslandReachedHandler
    ''' <summary>
    ''' VoyageCompleted is raised last on both the arrival path and the ship-lost path. VoyageEnding
    ''' comes just before it, after the loop and before wages are paid.
    ''' </summary>
    Event VoyageCompleted As VoyageCompletedHandler
    Event VoyageStarting As VoyageStartingHandler
    Event VoyageEnding As VoyageEndingHandler
    Private labelFont As New Drawing.Font("MS UI Gothic", 14)
    ''' <summary>
    ''' Holds the ship type's Name. RunVoyage appends one of the four direction characters to it to
    ''' form the image key for the sprite.
    ''' </summary>
    Private shipImage As String = ""
    ''' <summary>
    ''' Measured from the east-facing sprite only, and used to size and centre all four direction
    ''' images.
    ''' </summary>
    Private shipSize As New Size
    ''' <summary>
    ''' Ten slots, 0 to 9. Slot 9 holds the newest line, and DrawMessages skips any slot holding an
    ''' empty string.
    ''' </summary>
    Private messages(9) As String
    ''' <summary>
    ''' Reset to 0 at the start of each voyage and raised by AddMessage, stopping at messages.Length
    ''' (10).
    ''' </summary>
    Private messageIndex As Integer

    ''' <summary>
    ''' Loaded by GetShipStats at voyage start and changed throughout the loop. It is passed back
    ''' through SetShipStats only on safe arrival. On a loss, ResetShipStats is called instead.
    ''' </summary>
    Private stats As PlayerStats
    Private ship As ProfileRecord
    ''' <summary>
    ''' foodMax is the capacity worked out at voyage start. food is the current store, which starts
    ''' full. Monster rewards are capped at foodMax, and daily use and rats stop food at 0.
    ''' </summary>
    Private foodMax As Integer
    Private food As Integer
    ''' <summary>
    ''' Counts fed, fully crewed days toward the experience step. Each SizeClass wraps it back to 0
    ''' at its own length.
    ''' </summary>
    Private levelCounter As Counter
    ''' <summary>
    ''' Set to True after MonsterEncountered is raised. RunVoyage polls this flag and resumes the
    ''' voyage once it turns False.
    ''' </summary>
    Private inBattle As Boolean = False '船上で使う
    ''' <summary>
    ''' Read after a fight. When True, RunVoyage grants food based on the monster's SizeClass.
    ''' </summary>
    Private battleWon As Boolean = False
    ''' <summary>
    ''' This is the only shown way the monster wait loop in RunVoyage ends. It stores the fight
    ''' result first so that battleWon is ready when the loop next checks inBattle.
    ''' </summary>
    Public Sub ResumeAfterCombat(ByVal won As Boolean)
        battleWon = won
        inBattle = False
    End Sub
    ''' <summary>
    ''' Cuts a viewport-sized piece of the sea image and paints it, then paints the ship sprite for
    ''' the heading. Away from the map edges, the view is centred on pos and the ship sits in the
    ''' middle. Within half a viewport of an edge, the view is clamped to that edge and the ship is
    ''' drawn at its offset inside the view.
    ''' </summary>
    Private Sub DrawSea(ByRef g As Drawing.Graphics, ByVal pos As Point, ByVal heading As Double)
        ' heading comes from Atan2 with screen Y pointing down, so positive angles face south. A
        ' boundary goes to the first matching case: exactly 45 is east, 135 is south and -135 is
        ' north.
        Dim degrees As Double = heading * 180 / Math.PI
        Dim src As Rectangle
        Dim shipRect As Rectangle
        Dim dir As String = ""
        ' sx and sy are never assigned, so they stay 0 and src starts at the map's top-left. The
        ' edge branches below move src.Location as needed.
        Dim sx, sy As Integer '切り抜き用変数
        Dim shipPos As Point
        ' src always keeps the viewport's size. Only its Location changes from case to case.
        src = New Rectangle(sx, sy, mapBox.ClientSize.Width, mapBox.ClientSize.Height)
        ' The whole sprite, cut from its own top-left, at the size measured in RunVoyage.
        shipRect = New Rectangle(New Point(0, 0), shipSize)
        Select Case degrees
            Case -45 To 45  '東
                dir = "東"
            Case 45 To 135  '南
                dir = "南"
            Case -135 To -45   '北
                dir = "北"
            ' Atan2 gives at most π, so degrees here lies above 135 or below -135, with exactly
            ' 180 included.
            Case Else '西-135度以下135度以上
                dir = "西"
        End Select
        ' This is the fast path, used when the ship is at least half a viewport from every edge.
        ' The bounds are inclusive. With an 800×600 viewport and pos (1000, 500), the view starts
        ' at (600, 200) and the ship is centred.
        If pos.X >= mapBox.ClientSize.Width \ 2 Then
            If pos.Y >= mapBox.ClientSize.Height \ 2 Then
                If pos.X <= 5000 - mapBox.ClientSize.Width \ 2 Then
                    If pos.Y <= 3000 - mapBox.ClientSize.Height \ 2 Then
                        ' This DrawImage overload copies the given source rectangle of the sea
                        ' image to the top-left of g.
                        g.DrawImage(GameData.Images.GetImage("海"), 0, 0, New Rectangle(pos.X - mapBox.ClientSize.Width \ 2, pos.Y - mapBox.ClientSize.Height \ 2, mapBox.ClientSize.Width, mapBox.ClientSize.Height), GraphicsUnit.Pixel)
                        g.DrawImage(GameData.Images.GetImage(shipImage & dir), (mapBox.ClientSize.Width - shipSize.Width) \ 2, (mapBox.ClientSize.Height - shipSize.Height) \ 2, New Rectangle(0, 0, shipSize.Width, shipSize.Height), GraphicsUnit.Pixel)
                        Exit Sub
                    End If
                End If
            End If
        End If
        ' Only edge cases reach this point. Left (X below half the width) is tested first, then
        ' right (X beyond 5000 minus half the width), then the middle columns.
        If pos.X < mapBox.ClientSize.Width \ 2 Then
            ' Top-left corner. src stays at (0, 0), so the ship is drawn at its map position less
            ' half the sprite size.
            If pos.Y < mapBox.ClientSize.Height \ 2 Then
                shipPos = New Point(pos.X - shipSize.Width \ 2, pos.Y - shipSize.Height \ 2)
                g.DrawImage(GameData.Images.GetImage("海"), 0, 0, src, GraphicsUnit.Pixel)
                g.DrawImage(GameData.Images.GetImage(shipImage & dir), shipPos.X, shipPos.Y, shipRect, GraphicsUnit.Pixel)
            Else
                ' Bottom-left. The view is pinned to the bottom of the map. With a height of 600
                ' and pos.Y = 2900, src.Y is 2400 and the ship's centre lands at 500 in the view.
                If pos.Y > 3000 - mapBox.ClientSize.Height \ 2 Then
                    src.Location = New Point(0, 3000 - mapBox.ClientSize.Height)
                    shipPos = New Point(pos.X - shipSize.Width \ 2, pos.Y - (3000 - mapBox.ClientSize.Height) - shipSize.Height \ 2)
                    g.DrawImage(GameData.Images.GetImage("海"), 0, 0, src, GraphicsUnit.Pixel)
                    g.DrawImage(GameData.Images.GetImage(shipImage & dir), shipPos.X, shipPos.Y, shipRect, GraphicsUnit.Pixel)
                Else
                    ' Left edge in the middle rows. The view follows the ship vertically, so the
                    ' ship is centred in Y but not in X.
                    src.Location = New Point(0, pos.Y - mapBox.ClientSize.Height \ 2)
                    shipPos = New Point(pos.X - shipSize.Width \ 2, (mapBox.ClientSize.Height - shipSize.Height) \ 2)
                    g.DrawImage(GameData.Images.GetImage("海"), 0, 0, src, GraphicsUnit.Pixel)
                    g.DrawImage(GameData.Images.GetImage(shipImage & dir), shipPos.X, shipPos.Y, shipRect, GraphicsUnit.Pixel)
                End If
            End If
        Else
            ' Right edge. The view is pinned to X = 5000 − width, and the ship's X is shifted by
            ' that amount.
            If pos.X > 5000 - mapBox.ClientSize.Width \ 2 Then
                If pos.Y < mapBox.ClientSize.Height \ 2 Then
                    ' Top-right corner. The view is pinned to both the top and the right, so the
                    ' ship is shifted in X only.
                    src.Location = New Point(5000 - mapBox.ClientSize.Width, 0)
                    shipPos = New Point(pos.X - (5000 - mapBox.ClientSize.Width) - shipSize.Width \ 2, pos.Y - shipSize.Height \ 2)
                    g.DrawImage(GameData.Images.GetImage("海"), 0, 0, src, GraphicsUnit.Pixel)
                    g.DrawImage(GameData.Images.GetImage(shipImage & dir), shipPos.X, shipPos.Y, shipRect, GraphicsUnit.Pixel)
                Else
                    If pos.Y > 3000 - mapBox.ClientSize.Height \ 2 Then
                        ' Bottom-right corner. The view is pinned to both far edges, so the ship
                        ' is shifted by both offsets.
                        src.Location = New Point(5000 - mapBox.ClientSize.Width, 3000 - mapBox.ClientSize.Height)
                        shipPos = New Point(pos.X - (5000 - mapBox.ClientSize.Width) - shipSize.Width \ 2, pos.Y - (3000 - mapBox.ClientSize.Height) - shipSize.Height \ 2)
                        g.DrawImage(GameData.Images.GetImage("海"), 0, 0, src, GraphicsUnit.Pixel)
                        g.DrawImage(GameData.Images.GetImage(shipImage & dir), shipPos.X, shipPos.Y, shipRect, GraphicsUnit.Pixel)
                    Else
                        ' Right edge in the middle rows. The ship is centred vertically, and only
                        ' its X is off-centre.
                        src.Location = New Point(5000 - mapBox.ClientSize.Width, pos.Y - mapBox.ClientSize.Height \ 2)
                        shipPos = New Point(pos.X - (5000 - mapBox.ClientSize.Width) - shipSize.Width \ 2, (mapBox.ClientSize.Height - shipSize.Height) \ 2)
                        g.DrawImage(GameData.Images.GetImage("海"), 0, 0, src, GraphicsUnit.Pixel)
                        g.DrawImage(GameData.Images.GetImage(shipImage & dir), shipPos.X, shipPos.Y, shipRect, GraphicsUnit.Pixel)
                    End If
                End If
            Else '両端以外
                ' Middle columns. The fast path took the middle rows, so pos.Y here is either near
                ' the top or near the bottom.
                If pos.Y < mapBox.ClientSize.Height \ 2 Then
                    ' Top strip. The view follows the ship horizontally, so the ship is centred in
                    ' X and drawn at its map Y.
                    src.Location = New Point(pos.X - mapBox.ClientSize.Width \ 2, 0)
                    shipPos = New Point((mapBox.ClientSize.Width - shipSize.Width) \ 2, pos.Y - shipSize.Height \ 2)
                    g.DrawImage(GameData.Images.GetImage("海"), 0, 0, src, GraphicsUnit.Pixel)
                    g.DrawImage(GameData.Images.GetImage(shipImage & dir), shipPos.X, shipPos.Y, shipRect, GraphicsUnit.Pixel)
                Else
                    ' The Else can only mean the bottom strip, because any Y between the two
                    ' bounds was handled by the fast path.
                    src.Location = New Point(pos.X - mapBox.ClientSize.Width \ 2, 3000 - mapBox.ClientSize.Height)
                    shipPos = New Point((mapBox.ClientSize.Width - shipSize.Width) \ 2, pos.Y - (3000 - mapBox.ClientSize.Height) - shipSize.Height \ 2)
                    g.DrawImage(GameData.Images.GetImage("海"), 0, 0, src, GraphicsUnit.Pixel)
                    g.DrawImage(GameData.Images.GetImage(shipImage & dir), shipPos.X, shipPos.Y, shipRect, GraphicsUnit.Pixel)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Pushes a line into the log. Older lines move up one slot, and the newest goes into the last
    ''' slot, which DrawMessages draws opaque at the bottom.
    ''' </summary>
    Private Sub AddMessage(ByVal text As String)
        ' Each slot c takes the line from slot c + 1, so the line in slot 0 is dropped and slot 9
        ' is then free for the new text.
        For c = 0 To messages.Length - 2
            messages(c) = messages(c + 1)
        Next
        messages(messages.Length - 1) = text
        If messageIndex < messages.Length Then messageIndex += 1
    End Sub
    ''' <summary>
    ''' Draws the log from the bottom up. Slot 9 is drawn at y = 610 at full opacity. Each older
    ''' slot sits 20 pixels higher and 20 alpha lower, so slot 0 is drawn at y = 430 with alpha 75.
    ''' </summary>
    Private Sub DrawMessages(ByRef g As Drawing.Graphics)
        ' With ten slots, the lowest alpha is 255 − 9 × 20 = 75, so FromArgb always gets a value
        ' in range.
        Dim alphaStep As Integer = 20
        Dim fmt As New Drawing.StringFormat
        fmt.Alignment = Drawing.StringAlignment.Near
        fmt.LineAlignment = Drawing.StringAlignment.Center
        ' NoWrap together with NoClip keeps each message on one line, even past the
        ' 1000-pixel-wide rectangle.
        fmt.FormatFlags = Drawing.StringFormatFlags.NoWrap Or Drawing.StringFormatFlags.NoClip
        For c = 0 To messages.Length - 1
            ' Slots cleared by RunVoyage hold empty strings and draw nothing, so a fresh log shows
            ' only as many lines as have been added.
            If messages(c) <> "" Then
                Dim brush As New Drawing.SolidBrush(Drawing.Color.FromArgb(255 - (messages.Length - 1 - c) * alphaStep, Drawing.Color.White))
                Dim textFont As New Drawing.Font("MS UI Gothic", 16)
                ' The rectangle is 20 pixels tall, and Center line alignment centres the text
                ' vertically inside it.
                Dim rect As New Drawing.RectangleF(30, 610 - (messages.Length - 1 - c) * 20, 1000, 20)
                g.DrawString(messages(c), textFont, brush, rect, fmt)
                brush.Dispose()
                textFont.Dispose()
            End If
        Next
        fmt.Dispose()
    End Sub
    ''' <summary>
    ''' Draws the day counter and the status icons in a column at x = 10, with right-aligned values
    ''' beside them. It reads stats, ship, food and foodMax, so it must only run after RunVoyage has
    ''' loaded them, which it does before its first Redraw.
    ''' </summary>
    Private Sub DrawStatus(ByRef g As Drawing.Graphics)
        Dim textFont As New Drawing.Font("MS UI Gothic", 16)
        ' The turn count advances by one for each simulated day in RunVoyage, so the number shown
        ' rises during the voyage.
        Calc.DrawText(g, CStr(GameData.Text.Turn) & "日", textFont, New RectangleF(10, 10, 120, 20), Color.White, Drawing.StringAlignment.Far, Drawing.StringAlignment.Near, False)
        ' Each icon is cut from the top-left of its image, 30×25 for the crew icons and 20×20 or
        ' 25×25 for the others.
        g.DrawImage(GameData.Images.GetImage("船員"), 10, 30, New Rectangle(0, 0, 30, 25), GraphicsUnit.Pixel)
        g.DrawImage(GameData.Images.GetImage("船員不満"), 10, 60, New Rectangle(0, 0, 30, 25), GraphicsUnit.Pixel)
        g.DrawImage(GameData.Images.GetImage("船員怪我"), 10, 90, New Rectangle(0, 0, 30, 25), GraphicsUnit.Pixel)
        g.DrawImage(GameData.Images.GetImage("肉"), 10, 125, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        g.DrawImage(GameData.Images.GetImage("砲弾"), 10, 155, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
        g.DrawImage(GameData.Images.GetImage("船耐久"), 10, 180, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)
        Calc.DrawText(g, stats.Crew, textFont, New RectangleF(40, 30, 60, 25), Color.White, Drawing.StringAlignment.Far, Drawing.StringAlignment.Far, False)
        Calc.DrawText(g, stats.Discontent, textFont, New RectangleF(40, 60, 60, 25), Color.White, Drawing.StringAlignment.Far, Drawing.StringAlignment.Far, False)
        Calc.DrawText(g, stats.InjuredCrew, textFont, New RectangleF(40, 90, 60, 25), Color.White, Drawing.StringAlignment.Far, Drawing.StringAlignment.Far, False)
        ' Food is drawn from the fields rather than from stats. Food is not stored in stats, so
        ' each voyage shows a fresh full store.
        Calc.DrawText(g, CStr(food) & "/" & CStr(foodMax), textFont, New RectangleF(30, 120, 100, 25), Color.White, Drawing.StringAlignment.Far, Drawing.StringAlignment.Far, False)
        ' Shot capacity is shown as ShotRooms × ship.ShotsPerRoom.
        Calc.DrawText(g, CStr(stats.Shots) & "/" & CStr(stats.ShotRooms * ship.ShotsPerRoom), textFont, New RectangleF(30, 150, 100, 25), Color.White, Drawing.StringAlignment.Far, Drawing.StringAlignment.Far, False)
        ' Durability is shown against the ship type's MaxDurability, which also caps repairs in
        ' RunVoyage.
        Calc.DrawText(g, CStr(stats.Durability) & "/" & CStr(ship.MaxDurability), textFont, New RectangleF(30, 180, 100, 25), Color.White, Drawing.StringAlignment.Far, Drawing.StringAlignment.Far, False)
        textFont.Dispose()
    End Sub

    ''' <summary>
    ''' Blocks until the voyage ends. Each pass of the Do loop re-aims at the current waypoint, sets
    ''' a speed, handles the end of a day when enough passes have gone by, and then either fishes or
    ''' goes through morale, monster, movement and random events before redrawing. After the loop,
    ''' either the arrival path or the loss path runs.
    ''' </summary>
    Public Sub RunVoyage(ByVal ToIslandID As Integer)
        ' Raised before any state is read or the map is shown.
        RaiseEvent VoyageStarting()

        '現在いる島をスタートにする
        Dim pos As Point
        ' The ship starts at the current island's map coordinates.
        Dim startIsland As ExtendedRecord = GameData.Index.GetIsland(GameData.Text.CurrentIsland)
        pos = New Point(startIsland.MapX, startIsland.MapY)

        '航路探す
        Dim routeCount As Integer = 0
        ' Holds the entries for every route. Each entry names a lower and a higher island ID and
        ' one map point, and one route's points are taken in collection order.
        Dim routeList As Collection = GameData.Index.GetRouteWaypoints()
        Dim reversed As Boolean = False
        Dim stepDir As Integer = 1
        Dim shipLost As Boolean = False
        ' All stat changes during the voyage are made on this value. They are written back through
        ' SetShipStats only when the ship arrives safely.
        stats = GameData.CurrentVoyage.GetShipStats()
        ship = GameData.Index.GetShipType(stats.ShipTypeId)
        ' The voyage starts with full stores of FoodRooms × ship.FoodPerRoom.
        foodMax = stats.FoodRooms * ship.FoodPerRoom
        ' Food is not read from storage, so every voyage begins with full stores.
        food = foodMax
        shipImage = ship.Name
        shipSize = GameData.Images.GetImageSize(shipImage & "東")
        ' Reset here so that the experience step counts days from this voyage only.
        levelCounter.SetValue(0)
        messageIndex = 0
        ' The same key is played again after each fight, so the voyage audio resumes.
        GameData.Books.Play("航海")
        Dim fromId As Integer = GameData.Text.CurrentIsland
        Dim toId As Integer = ToIslandID
        ' Route entries store the lower island ID first. Sailing from 7 to 3 swaps the IDs to 3
        ' and 7 and marks the route as reversed.
        If fromId > toId Then
            reversed = True
            toId = GameData.Text.CurrentIsland
            fromId = ToIslandID
        End If
        ' The first pass only counts the matching entries, so the array can be sized before it is
        ' filled.
        For Each route As MetricSet In routeList
            With route
                If route.LowerIslandId = fromId AndAlso route.HigherIslandId = toId Then
                    routeCount += 1
                End If
            End With
        Next
        ' With no matching route entries the array is empty, and waypoints(1) below is out of range.
        Dim waypoints(routeCount - 1) As Point
        ' A forward route fills the array from index 0 upward. A reversed route starts at the last
        ' index and steps down. With 4 entries, they land at 3, 2, 1 and 0, so the ship sails the
        ' points in reverse order.
        If Not reversed Then
            routeCount = 0
        Else
            routeCount -= 1
            stepDir = -1
        End If
        ' This must use the same test as the counting pass, or the fill index would leave the
        ' array's bounds.
        For Each route As MetricSet In routeList
            With route
                If route.LowerIslandId = fromId AndAlso route.HigherIslandId = toId Then
                    waypoints(routeCount).X = route.MapX
                    waypoints(routeCount).Y = route.MapY
                    routeCount += stepDir
                End If
            End With
        Next

        ' monsterSteps counts passes since the last fight, and eventSteps counts passes since the
        ' last sea event. Each one gates its own roll.
        Dim monsterSteps As Integer = 0
        Dim eventSteps As Integer = 0
        ' The map is shown in front and enabled only while the voyage runs. It is disabled again
        ' after the loop.
        mapBox.BringToFront()
        mapBox.Enabled = True

        'メッセージを消去
        For i = 0 To messages.Length - 1
            messages(i) = ""
        Next

        ' Every draw goes into the PictureBox's bitmap, and Refresh in Redraw shows it. The
        ' Finally block disposes this Graphics, whether the loop ends normally or with an
        ' exception.
        Dim gfx As Drawing.Graphics = Drawing.Graphics.FromImage(mapBox.Image)
        Try
            ' Set on reaching the last waypoint or when Durability falls to 0 or below. A mutiny
            ' that takes the ship leaves the loop with Exit Do instead.
            Dim voyageOver As Boolean = False '航海終了判断変数
            ' The first target is waypoints(1). When routeIndex reaches waypoints.Length, the
            ' voyage has arrived.
            Dim routeIndex As Integer = 1 '到着判断変数
            Dim speed As Integer = ship.Speed
            ' A day boundary comes every dayLength + 1 passes, because dayTicks must exceed
            ' dayLength. With dayLength 5, the first day ends on pass 7 and the next ones every 6
            ' passes.
            Dim dayLength As Integer = 0
            Dim dayTicks As Integer = 0
            Dim totalTicks As Integer = 0
            ' A higher 整備士 bonus relative to ship.RequiredSkill gives longer days, so food is eaten less
            ' often. With RequiredSkill = 10: a bonus of 40 or more gives 15, 30-39 gives 12, 20-29
            ' gives 10, 10-19 gives 8, and under 10 gives 5.
            If ship.RequiredSkill * 4 <= GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Surveyor) Then
                dayLength = 15
            Else
                If ship.RequiredSkill * 3 <= GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Surveyor) Then
                    dayLength = 12
                Else
                    If ship.RequiredSkill > GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Surveyor) Then
                        dayLength = 5
                    Else
                        If ship.RequiredSkill * 2 > GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Surveyor) Then
                            dayLength = 8
                        Else
                            dayLength = 10
                        End If
                    End If
                End If
            End If

            ' Sets the heading for the departure frame, which is drawn before the loop starts.
            Dim heading As Double = Math.Atan2(waypoints(routeIndex).Y - pos.Y, waypoints(routeIndex).X - pos.X)
            AddMessage(startIsland.Name & "を出航しました")
            Redraw(gfx, pos, heading)

            Do
                ' Math.Sqrt returns a Double, and assigning it to the Integer dist rounds it. dx 3
                ' and dy 4 give 5, and a true distance of 4.6 also gives 5.
                Dim dx As Integer = Math.Abs(pos.X - waypoints(routeIndex).X)
                Dim dy As Integer = Math.Abs(pos.Y - waypoints(routeIndex).Y)
                Dim dist As Integer = Math.Sqrt(dx ^ 2 + dy ^ 2)
                ' The heading is recomputed on every pass, so the rounding of pos to whole pixels
                ' is corrected on the next step.
                heading = Math.Atan2(waypoints(routeIndex).Y - pos.Y, waypoints(routeIndex).X - pos.X)
                totalTicks += 1
                ' Counts injured as well as healthy crew, and is used for food use and grumbling.
                ' Speed and levelling look at stats.Crew alone.
                Dim crew As Integer = stats.Crew + stats.InjuredCrew
                ' Below the crew count in ship.RequiredCrew, the ship sails at half speed with no
                ' captain modifier. Otherwise the 船長 bonus against RequiredSkill scales speed by 1.25,
                ' 1.1, 1, 0.9 or 0.75, using the same tiers as dayLength.
                If stats.Crew >= ship.RequiredCrew Then
                    If ship.RequiredSkill * 4 <= GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) Then
                        ' Assigning a Double to an Integer rounds to even: Speed = 10 gives 12.5,
                        ' which is stored as 12.
                        speed = ship.Speed * 1.25
                    Else
                        If ship.RequiredSkill * 3 <= GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) Then
                            speed = ship.Speed * 1.1
                        Else
                            If ship.RequiredSkill > GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) Then
                                speed = ship.Speed * 0.75
                            Else
                                If ship.RequiredSkill * 2 > GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) Then
                                    speed = ship.Speed * 0.9
                                Else
                                    speed = ship.Speed
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Integer division, so Speed = 5 gives 2.
                    speed = ship.Speed \ 2
                End If
                ' Daily block. It handles food use, turn advance, experience, discontent and
                ' mutiny, healing and repairs, in that order.
                If dayTicks > dayLength Then
                    ' Crew counts healthy plus injured. With crew 45, HasGalley set gives 3 a day when
                    ' the 支配人 bonus is at least 45, otherwise 4; without HasGalley it is 5. Every day
                    ' costs at least 1.
                    If stats.HasGalley Then
                        If crew <= GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Cook) Then
                            food -= crew \ 20 + 1 '食料消費
                        Else
                            food -= crew \ 12 + 1 '食料消費
                        End If
                    Else
                        food -= crew \ 10 + 1 '食料消費
                    End If
                    ' Starving days raise Discontent by 7; fed days lower it by 1.
                    If food <= 0 Then
                        ' Food is held at exactly 0, which triggers fishing below on the same
                        ' pass.
                        food = 0
                        stats.Discontent += 7
                    Else
                        stats.Discontent -= 1
                    End If

                    ' Resets the day counter, which is then raised to 1 at the end of this pass.
                    dayTicks = 0
                    GameData.Text.AdvanceTurns(1)
                    ' Only days with food left and enough healthy crew count toward experience.
                    If food > 0 AndAlso stats.Crew >= ship.RequiredCrew Then
                        'レベルアップ
                        levelCounter.AddValue(1)
                        ' SizeClass of 1, 2 or 3 wraps the counter every 9, 6 or 3 counted days. The
                        ' experience step below fires on the wrap day.
                        Select Case ship.SizeClass
                            Case 1
                                If levelCounter.GetValue() >= 9 Then
                                    levelCounter.SetValue(0)
                                End If
                            Case 2
                                If levelCounter.GetValue() >= 6 Then
                                    levelCounter.SetValue(0)
                                End If
                            Case 3
                                If levelCounter.GetValue() >= 3 Then
                                    levelCounter.SetValue(0)
                                End If
                        End Select
                        ' 0% is an Integer literal. The experience text is fetched only on the day
                        ' the counter has just wrapped to 0.
                        If levelCounter.GetValue() = 0% Then
                            Dim levelText As String = GameData.Progress.GetExperienceText()
                            If levelText <> "" Then
                                ' CRLF pairs become single CRs, so splitting on CR leaves no stray
                                ' line feeds. Each line is posted with a 500 ms pause.
                                Dim lines() As String = levelText.Replace(vbCrLf, vbCr).Split(vbCr)
                                For i = 0 To lines.Length - 1
                                    If i Mod 2 = 0 Then
                                        GameData.Books.Play("レベルアップ")
                                    End If
                                    AddMessage(lines(i))
                                    Redraw(gfx, pos, heading, 500)
                                Next
                            End If
                        End If
                    End If
                    ' A successful persuasion only halves Discontent; the mutiny roll below still
                    ' happens.
                    If stats.Discontent >= 30 Then
                        AddMessage("船員の不満が高まっています")
                        Redraw(gfx, pos, heading, 0)
                        ' Persuasion is tried only when the role holder name is not "なし". It
                        ' succeeds when Crew does not exceed a roll between 0.75 and 1.25 times
                        ' that role's bonus.
                        If GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Deputy) <> "なし" Then
                            If stats.Crew <= Calc.RandomBetween(GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Deputy) * 0.75, GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Deputy) * 1.25) Then
                                stats.Discontent /= 2
                                AddMessage(GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Deputy) & "が説得に成功しました")
                                Redraw(gfx, pos, heading, 500)
                            Else
                                AddMessage(GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Deputy) & "は説得に失敗しました")
                                Redraw(gfx, pos, heading, 500)
                            End If
                        End If
                        Dim mutiny As Boolean = False
                        ' A mutiny fires when the roll comes in under Discontent minus 20, 15 or 10,
                        ' chosen by ship.SizeClass. With Discontent at 40 and SizeClass = 1, only rolls below
                        ' 20 out of up to 250 count.
                        If ship.SizeClass = 1 Then
                            If Calc.RandomBetween(1, 250) < stats.Discontent - 20 Then mutiny = True
                        ElseIf ship.SizeClass = 2 Then
                            If Calc.RandomBetween(1, 175) < stats.Discontent - 15 Then mutiny = True
                        Else
                            If Calc.RandomBetween(1, 100) < stats.Discontent - 10 Then mutiny = True
                        End If

                        If mutiny Then
                            ' A mutiny can still be put down when the 交友係 bonus meets a roll whose
                            ' ceiling grows with SizeClass: 150, 300 or 700.
                            Select Case ship.SizeClass
                                Case 1
                                    If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Deputy) >= Calc.RandomBetween(1, 150) Then
                                        mutiny = False
                                    End If
                                Case 2
                                    If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Deputy) >= Calc.RandomBetween(1, 300) Then
                                        mutiny = False
                                    End If
                                Case 3
                                    If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Deputy) >= Calc.RandomBetween(1, 700) Then
                                        mutiny = False
                                    End If
                            End Select
                            ' A mutiny that was put down cuts Discontent by a factor of 1.5, so 45
                            ' drops to 30.
                            If Not mutiny Then
                                stats.Discontent /= 1.5
                                AddMessage("船員の反乱が発生しましたが、鎮めました")
                                Redraw(gfx, pos, heading, 500)
                            Else
                                Dim bonus As Integer
                                ' The payoff is per head, injured included: 40 crew on a SizeClass =
                                ' 2 ship cost 12000.
                                If ship.SizeClass = 1 Then
                                    bonus = (stats.Crew + stats.InjuredCrew) * 100
                                ElseIf ship.SizeClass = 2 Then
                                    bonus = (stats.Crew + stats.InjuredCrew) * 300
                                Else
                                    bonus = (stats.Crew + stats.InjuredCrew) * 1500
                                End If
                                AddMessage("船員の反乱が発生しました")
                                Redraw(gfx, pos, heading, 500)
                                ' If the money covers the payoff, it is deducted and Discontent is
                                ' cut to a third. Otherwise the ship is taken.
                                If GameData.Text.Money >= bonus Then
                                    GameData.Text.SubtractMoney(bonus)
                                    stats.Discontent /= 3
                                    AddMessage(CStr(bonus) & "エニスのボーナスを支払うことで落ち着きました")
                                    Redraw(gfx, pos, heading, 500)
                                Else
                                    AddMessage("船員に船を奪われました。" & GameData.Text.PlayerName & "たちは救命ボードで脱出しました")
                                    Redraw(gfx, pos, heading, 1000)
                                    shipLost = True
                                    ' Exit Do skips the voyageOver check and goes straight to the
                                    ' Finally block. Because shipLost is True, the loss path runs
                                    ' after the loop.
                                    Exit Do
                                End If

                            End If
                        End If
                    End If
                    ' At most one injured crew member recovers per day, and only when the Doctor
                    ' bonus meets a roll from 1 to 250.
                    If stats.InjuredCrew > 0 AndAlso GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Doctor) >= Calc.RandomBetween(1, 250) Then
                        stats.Crew += 1
                        stats.InjuredCrew -= 1
                        AddMessage("怪我人が回復しました")
                        Redraw(gfx, pos, heading, 0)
                    End If
                    ' Repairs need HasMaterialRoom, missing durability and a named 鍛冶師.
                    If stats.Durability < ship.MaxDurability AndAlso stats.HasMaterialRoom Then
                        If GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Shipwright) <> "なし" Then
                            ' The bonus must meet a roll between half and all of RequiredSkill ×
                            ' 3. With RequiredSkill 10, the roll runs from 15 to 30.
                            Dim repairBase As Integer = ship.RequiredSkill * 3
                            If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Shipwright) >= Calc.RandomBetween(repairBase \ 2, repairBase) Then
                                ' Repairs are capped at 5 points a day: MaxDurability = 50 with Durability =
                                ' 47 gives a random 1 to 3. The outer check keeps this at 1 or
                                ' more, so the range is never empty.
                                Dim repair As Integer = ship.MaxDurability - stats.Durability
                                If repair > 5 Then repair = 5
                                repair = Calc.RandomBetween(1, repair)
                                stats.Durability += repair
                                AddMessage("船の耐久が回復+" & CStr(repair))
                                Redraw(gfx, pos, heading, 0)
                            End If
                        End If
                    End If

                End If
                ' The ship fishes while food is 0. The morale, monster, movement and event branch
                ' is skipped, so the ship does not move on this pass. Fishing adds 2 to 4 food, so
                ' the next pass sails again.
                If food = 0 Then
                    Dim caught As Integer = Calc.RandomBetween(2, 4)
                    food += caught
                    totalTicks += 5
                    AddMessage("食料がないので釣りをしました(食料+" & caught & ")")
                    Redraw(gfx, pos, heading, 0)
                Else
                    ' Larger crews grumble more often: crew 50 gives sqrt(100) = 10, so only rolls
                    ' under 10 raise Discontent.
                    If Math.Sqrt((crew * 2)) > Calc.RandomBetween(1, 100) Then
                        stats.Discontent += Calc.RandomBetween(1, 5)
                    End If
                    ' A recreation room lowers Discontent by 1 or 2 on every sailing pass, and
                    ' never below 0.
                    If stats.HasRecreationRoom Then
                        stats.Discontent -= Calc.RandomBetween(1, 2)
                        If stats.Discontent < 0 Then
                            stats.Discontent = 0
                        End If
                    End If
                    Dim monster As Boolean = False
                    monsterSteps += 1
                    If ship.SizeClass = 1 Then
                        ' Each pass, 3 rolls in 250, 175 or 100 start a fight, but only once at
                        ' least 20, 15 or 10 passes have gone by. A SizeClass outside 1 to 3 never
                        ' meets a monster.
                        If Calc.RandomBetween(1, 250) <= 3 AndAlso monsterSteps >= 20 Then
                            monster = True
                            ' The Lookout bonus can dodge the fight, with roll ceilings of 250,
                            ' 500 and 1000 for SizeClass 1, 2 and 3. monsterSteps is not reset on
                            ' a dodge, so the next pass may roll for a monster again.
                            If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Lookout) >= Calc.RandomBetween(1, 250) Then
                                monster = False
                                AddMessage("モンスターを回避した")
                                Redraw(gfx, pos, heading, 0)
                            End If
                        End If
                    ElseIf ship.SizeClass = 2 Then
                        If Calc.RandomBetween(1, 175) <= 3 AndAlso monsterSteps >= 15 Then
                            monster = True
                            If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Lookout) >= Calc.RandomBetween(1, 500) Then
                                monster = False
                                AddMessage("モンスターを回避した")
                                Redraw(gfx, pos, heading, 0)
                            End If
                        End If
                    ElseIf ship.SizeClass = 3 Then
                        If Calc.RandomBetween(1, 100) <= 3 AndAlso monsterSteps >= 10 Then
                            monster = True
                            If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Lookout) >= Calc.RandomBetween(1, 1000) Then
                                monster = False
                                AddMessage("モンスターを回避した")
                                Redraw(gfx, pos, heading, 0)
                            End If
                        End If
                    End If
                    If monster Then
                        monsterSteps = 0
                        Dim rank As Integer
                        ' SizeClass = 1 gives rank 1 or 2. SizeClass = 2 gives ranks 1 to 4, with cut
                        ' points at 20, 50 and 85. Any other value gives ranks 3 to 5, with cut
                        ' points at 25 and 60.
                        If ship.SizeClass = 1 Then
                            If Calc.RandomBetween(1, 100) < 80 Then
                                rank = 1
                            Else
                                rank = 2
                            End If
                        ElseIf ship.SizeClass = 2 Then
                            Dim roll As Integer = Calc.RandomBetween(1, 100)
                            If roll <= 20 Then
                                rank = 1
                            ElseIf roll <= 50 Then
                                rank = 2
                            ElseIf roll <= 85 Then
                                rank = 3
                            Else
                                rank = 4
                            End If
                        Else
                            Dim roll As Integer = Calc.RandomBetween(1, 100)
                            If roll <= 25 Then
                                rank = 3
                            ElseIf roll <= 60 Then
                                rank = 4
                            Else
                                rank = 5
                            End If
                        End If
                        Dim monsterId As Integer
                        ' Each rank maps to its own band of monster IDs. The chosen ID's SizeClass
                        ' later sets the food reward.
                        Select Case rank
                            Case 1
                                monsterId = Calc.RandomBetween(1, 5) '難易度決める
                            Case 2
                                monsterId = Calc.RandomBetween(6, 11)
                            Case 3
                                monsterId = Calc.RandomBetween(12, 17)
                            Case 4
                                monsterId = Calc.RandomBetween(18, 23)
                            Case Else
                                monsterId = Calc.RandomBetween(24, 29)
                        End Select
                        ' The alarm sounds and the message is held for a second before control
                        ' passes to the fight.
                        GameData.Books.Play("警報")
                        AddMessage("モンスターと遭遇しました")
                        Redraw(gfx, pos, heading, 1000)
                        RaiseEvent MonsterEncountered(monsterId)
                        ' inBattle is set only after the event returns. A ResumeAfterCombat call
                        ' made inside the handler itself would be overwritten, so that call must
                        ' come from later UI events handled by DoEvents in the loop below.
                        inBattle = True
                        ' Sleeping 10 ms and then pumping messages keeps the form responsive while
                        ' the loop waits for the fight to end.
                        While inBattle = True '戦闘終了すればおしまい
                            System.Threading.Thread.Sleep(10)
                            System.Windows.Forms.Application.DoEvents()
                        End While
                        mapBox.BringToFront()
                        GameData.Books.Play("航海")
                        ' If a fight leaves Durability at 0 or below, the voyage ends as a loss
                        ' and no reward is checked.
                        If stats.Durability <= 0 Then
                            voyageOver = True
                            shipLost = True
                            AddMessage("船を失いました")
                            Redraw(gfx, pos, heading, 1000)
                        Else
                            If battleWon Then
                                Dim monsterData As RecordLine = GameData.Index.GetSeaMonster(monsterId)
                                Dim gained As Integer = Calc.RandomBetween(monsterData.SizeClass * 2, monsterData.SizeClass * 4)
                                ' The reward is capped so food never passes foodMax. SizeClass 5 yields
                                ' 10 to 20, but with 95 of 100 food only 5 is added.
                                If food + gained > foodMax Then gained = foodMax - food
                                food += gained
                                AddMessage("モンスターを倒しました(食料+" & CStr(gained) & ")")
                                Redraw(gfx, pos, heading, 0)
                            End If
                        End If
                    Else
                        ' A fight pass does not move the ship. Otherwise, when the waypoint is
                        ' closer than one step, the ship snaps onto it and the next waypoint
                        ' becomes the target.
                        If dist < speed Then
                            pos.X = waypoints(routeIndex).X
                            pos.Y = waypoints(routeIndex).Y
                            routeIndex += 1
                            If waypoints.Length <= routeIndex Then
                                voyageOver = True
                            End If
                        Else
                            ' pos holds Integer coordinates, so each step is rounded. At speed 10
                            ' and a 45° heading, each axis moves 7.07, which becomes 7.
                            pos.X += speed * Math.Cos(heading)
                            pos.Y += speed * Math.Sin(heading)
                        End If

                        eventSteps += 1
                        ' After 20 quiet passes, each pass has a small chance of an event, and
                        ' eventSteps restarts from 0 whenever one fires. All four event kinds
                        ' share one roll from 1 to 4.
                        If Calc.RandomBetween(1, 100) < 3 AndAlso eventSteps >= 20 Then
                            eventSteps = 0
                            Dim happened As Boolean = False
                            Select Case Calc.RandomBetween(1, 4)
                                Case 1
                                    ' The wave hits unless the 測量士 bonus reaches a roll from 10 to
                                    ' RequiredSkill × 25. With no cargo picked, nothing is lost.
                                    If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Lookout) < Calc.RandomBetween(10, ship.RequiredSkill * 25) Then
                                        Dim itemId As Integer
                                        Dim itemCount As Integer
                                        If GameData.CurrentVoyage.TryPickRandomCargo(itemId, itemCount) Then
                                            GameData.CurrentVoyage.RemoveCargo(itemId, itemCount)
                                            AddMessage("大波で" & GameData.Master.GetGoodName(itemId) & "を" & itemCount & "個失いました")
                                            happened = True
                                        End If
                                    Else
                                        AddMessage("大波を回避した")
                                        Redraw(gfx, pos, heading, 0)
                                    End If
                                Case 2
                                    ' Rats can only appear while there is food. A roll divisible
                                    ' by 4, 8 or 16, or the Deputy bonus meeting a roll up to 150,
                                    ' 300 or 750, keeps them away.
                                    If food > 0 Then
                                        Dim ratsCome As Boolean = True
                                        Select Case ship.SizeClass
                                            Case 1
                                                If Calc.RandomBetween(1, 100) Mod 4 = 0 OrElse GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Deputy) >= Calc.RandomBetween(1, 150) Then
                                                    ratsCome = False
                                                End If
                                            Case 2
                                                If Calc.RandomBetween(1, 100) Mod 8 = 0 OrElse GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Deputy) >= Calc.RandomBetween(1, 300) Then
                                                    ratsCome = False
                                                End If
                                            Case 3
                                                If Calc.RandomBetween(1, 100) Mod 16 = 0 OrElse GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Deputy) >= Calc.RandomBetween(1, 750) Then
                                                    ratsCome = False
                                                End If
                                        End Select

                                        If ratsCome Then

                                            Dim lost As Integer
                                            Select Case ship.SizeClass
                                                Case 1
                                                    lost = 1
                                                Case 2
                                                    lost = Calc.RandomBetween(3, 8)
                                                Case 3
                                                    lost = Calc.RandomBetween(6, 15)
                                            End Select

                                            ' The loss is capped at the food on hand, so the store
                                            ' bottoms out at 0 and fishing starts on the next
                                            ' pass.
                                            If food < lost Then lost = food

                                            food -= lost
                                            If food < 0 Then food = 0
                                            AddMessage("鼠が発生しました(食料-" & CStr(lost) & ")")
                                            happened = True
                                        End If
                                    End If
                                Case 3
                                    '怪我人の発生
                                    If stats.Crew > 0 Then
                                        Dim hurt As Boolean = True
                                        Select Case ship.SizeClass
                                            Case 1
                                                If Calc.RandomBetween(1, 100) Mod 3 = 0 Then hurt = False
                                            Case 2
                                                If Calc.RandomBetween(1, 100) Mod 7 = 0 Then hurt = False
                                            Case 3
                                                If Calc.RandomBetween(1, 100) Mod 12 = 0 Then hurt = False
                                        End Select
                                        If hurt Then
                                            Dim hurtCount As Integer
                                            Select Case ship.SizeClass
                                                Case 1
                                                    If stats.Crew >= 10 Then
                                                        hurtCount = Calc.RandomBetween(1, 2)
                                                    Else
                                                        hurtCount = 1
                                                    End If
                                                Case 2
                                                    hurtCount = Calc.RandomBetween(2, 6)
                                                Case 3
                                                    hurtCount = Calc.RandomBetween(3, 10)
                                            End Select
                                            ' The number hurt can never exceed the healthy crew,
                                            ' so Crew cannot go negative here.
                                            If hurtCount > stats.Crew Then hurtCount = stats.Crew
                                            If hurtCount > 0 Then
                                                stats.Crew -= hurtCount
                                                stats.InjuredCrew += hurtCount
                                                AddMessage("怪我人が" & CStr(hurtCount) & "人出ています")
                                                happened = True
                                            End If
                                        End If
                                    End If
                                Case 4
                                    '岩礁との衝突
                                    Dim safety As Integer = Fix(GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) / 15 * ship.Handling)
                                    Dim damage As Integer = 0
                                    Select Case ship.SizeClass
                                        Case 1
                                            If safety <= Calc.RandomBetween(1, 200) Then
                                                damage = 1
                                            End If
                                        Case 2
                                            If safety <= Calc.RandomBetween(1, 400) Then
                                                damage = Calc.RandomBetween(3, 6)
                                            End If
                                        Case 3
                                            If safety <= Calc.RandomBetween(1, 800) Then
                                                damage = Calc.RandomBetween(5, 10)
                                            End If
                                    End Select
                                    If damage > 0 Then
                                        stats.Durability -= damage
                                        AddMessage("岩礁にぶつかり、船体に" & CStr(damage) & "のダメージ")
                                        If stats.Durability <= 0 Then
                                            AddMessage("船が沈没しています")
                                        End If
                                        happened = True
                                    End If
                            End Select

                            ' Events that changed something are redrawn here. A sinking ship is
                            ' held for a second, and then the voyage ends as a loss.
                            If happened Then
                                If stats.Durability > 0 Then
                                    Redraw(gfx, pos, heading, 0)
                                Else
                                    Redraw(gfx, pos, heading, 1000)
                                End If
                                If stats.Durability <= 0 Then
                                    voyageOver = True
                                    shipLost = True
                                End If

                            End If
                        End If
                    End If
                End If

                ' Regular per-pass frame with Redraw's default 10 ms wait, which sets the pace of
                ' the animation.
                Redraw(gfx, pos, heading)
                dayTicks += 1
            Loop Until voyageOver
        Finally
            '後始末
            If gfx IsNot Nothing Then gfx.Dispose()
        End Try

        ' The map stops taking input once the loop has ended.
        mapBox.Enabled = False
        RaiseEvent VoyageEnding()
        ' When money falls short of the SumJoinedWages total, the crew mission ends before the
        ' payment is taken.
        If Not shipLost Then '船無事着
            ' The wage total is compared with the player's money before anything is deducted.
            Dim wages As Integer = GameData.Progress.SumJoinedWages()
            If GameData.Text.Money < wages Then
                GameData.Progress.EndCrewMission()
            End If
            GameData.Text.SubtractMoney(GameData.Progress.SumJoinedWages())
            ' The player is moved to the destination only on safe arrival.
            GameData.Text.CurrentIsland = ToIslandID

            ' On arrival Discontent and InjuredCrew are zeroed, and the stats are written back before
            ' RefillShots.
            stats.Discontent = 0
            stats.InjuredCrew = 0

            ' SetShipStats runs before RefillShots, so the refill acts on the stats saved here.
            GameData.CurrentVoyage.SetShipStats(stats)
            GameData.CurrentVoyage.RefillShots()
            RaiseEvent VoyageCompleted()
        Else
            '乗組員、船がなくなってしまったときの処理
            GameData.Progress.EndCrewMission()

            '帰りの航路を策定する
            GameData.CurrentVoyage.ClearCargo()
            ' pos is wherever the loop stopped, which on a mutiny or sinking is somewhere between
            ' waypoints.
            GameData.Text.CurrentIsland = FindNearestIsland(pos)
            GameData.CurrentVoyage.ResetShipStats()

            '港についた通知を出す
            RaiseEvent VoyageCompleted()
        End If

    End Sub
    ''' <summary>
    ''' Scans every island and returns the ID with the smallest distance, rounded to an Integer. The
    ''' comparison is strict, so on a tie the earlier island in the collection wins. With no
    ''' islands, it returns 0.
    ''' </summary>
    Private Function FindNearestIsland(ByVal pos As Point) As Integer
        '一番近い島を求める
        Dim nearestId As Integer = 0
        Dim islands As Collection = GameData.Index.GetIslands()
        Dim nearestDist As Integer = Integer.MaxValue
        For Each island As ExtendedRecord In islands
            Dim dist As Integer = Math.Sqrt(Math.Abs(pos.X - island.MapX) ^ 2 + Math.Abs(pos.Y - island.MapY) ^ 2)
            If dist < nearestDist Then
                nearestId = island.Id
                nearestDist = dist
            End If
        Next
        Return nearestId
    End Function
    ''' <summary>
    ''' Paints the sea and the ship first, then the log and the status panel on top. Refresh shows
    ''' the bitmap and DoEvents lets the form repaint. wait is a pause in milliseconds: 10 paces
    ''' normal frames, 0 skips the sleep, and 500 or 1000 hold important messages.
    ''' </summary>
    Private Sub Redraw(ByVal g As Graphics, ByVal pos As Point, ByVal heading As Double, Optional ByVal wait As Integer = 10)
        Call DrawSea(g, pos, heading)
        Call DrawMessages(g)
        Call DrawStatus(g)
        mapBox.Refresh()
        Application.DoEvents()
        If wait > 0 Then System.Threading.Thread.Sleep(wait)
    End Sub

    ''' <summary>
    ''' The bitmap and the PictureBox take the owner's outer Width and Height and start disabled
    ''' until RunVoyage enables them. The counter is created here with a starting value of 0.
    ''' </summary>
    Public Sub New(ByRef owner As Form)
        Dim canvas As New Bitmap(owner.Width, owner.Height)
        mapBox = New PictureBox With {.Location = New Point(0, 0), .Size = New Size(owner.Width, owner.Height), .Image = canvas, .Enabled = False, .Visible = True}
        owner.Controls.Add(mapBox)
        levelCounter = New Counter("王国見聞録", 0, "")
    End Sub

End Class
