''' <summary>
''' Runs a turn-based battle between a party and an enemy group in a picture box added to the
''' constructor's form, with six slots per side: 0 to 2 front, 3 to 5 back. StartBattle fills the
''' slot arrays, gives each combatant a turn entry and loops: NextActor raises initiative until an
''' entry reaches 100, that entry acts, then loses 100 initiative or, if it is a pending cast, is
''' removed. Player turns show arrow buttons and spin on DoEvents until the mouse handlers store a
''' target and skill. The loop ends, raising BattleEnded, once either side has nobody left standing.
''' </summary>
Public Class BattleScreen
    ''' <summary>
    ''' Raised once, after StartBattle's turn loop exits. StartBattle runs the whole battle before
    ''' it returns, so handlers of this event run before that call comes back to its caller.
    ''' </summary>
    Public Delegate Sub BattleEndedHandler()
    Public Event BattleEnded As BattleEndedHandler

    ''' <summary>
    ''' Holds the whole battle picture: every Draw method paints into its Image bitmap and Refresh
    ''' then shows it. The 36 arrow boxes are its child controls. Its MouseMove handler drives
    ''' target selection, but only while a player turn waits for input.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    ''' <summary>
    ''' Replaced by the caller's collection in StartBattle. Members are fetched with the key "ID"
    ''' followed by their CrewId, which is also the value kept in playerSlots and in the ActorId of
    ''' player turn entries.
    ''' </summary>
    Private partyMembers As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Replaced by the caller's collection in StartBattle and fetched with "ID" followed by Serial,
    ''' the value kept in enemySlots and in enemy turn entries.
    ''' </summary>
    Private enemies As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Set by ArrangePlayerSlots when no living member has a Position below 3. The back row is then
    ''' drawn in the front slot indices, but member Positions are left as they are, so PickTarget
    ''' subtracts 3 from Positions while this is True.
    ''' </summary>
    Private playerFrontEmpty As Boolean
    ''' <summary>
    ''' Six CrewIds by slot index, with 0 for an empty slot. Rebuilt by ArrangePlayerSlots, and used
    ''' by drawing, hit testing and targeting, so after any death it must be rebuilt before the next
    ''' read.
    ''' </summary>
    Private playerSlots() As Integer
    ''' <summary>
    ''' Six enemy Serials by slot index, with 0 for an empty slot. Rebuilt by ArrangeEnemySlots
    ''' after each player action and each cast.
    ''' </summary>
    Private enemySlots() As Integer
    ''' <summary>
    ''' One TurnEntry per combatant plus one per pending cast, stored under "ID" followed by its Id.
    ''' Ids come from NextTurnId, so the key always matches the Id field, and RemoveTurn and the
    ''' turn-order list can find an entry from its Id alone.
    ''' </summary>
    Private turnQueue As Microsoft.VisualBasic.Collection
    Private queueArea As Rectangle
    ''' <summary>
    ''' Timed stat modifiers on party members, each stored under "ID" followed by its own Id.
    ''' ActorId holds a CrewId, Kind an EffectKind value, and Amount a signed percentage.
    ''' </summary>
    Private playerEffects As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Same layout as playerEffects, but ActorId holds an enemy Serial.
    ''' </summary>
    Private enemyEffects As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Eighteen arrow buttons: index slot*3+column, where column 0 is the plain action and columns
    ''' 1 and 2 are the actor's two skills. Tags equal the index for ally arrows and 18 plus the
    ''' index for enemy arrows, so Tag\3 gives 0 to 5 for allies and 6 to 11 for enemies.
    ''' </summary>
    Private allyArrows() As PictureBox
    Private enemyArrows() As PictureBox
    ''' <summary>
    ''' CrewId of the party member whose input is awaited. Also read by the damage code and by
    ''' MouseMove, which looks up the member's SP.
    ''' </summary>
    Private currentActor As Integer
    ''' <summary>
    ''' Set by Arrow_MouseClick: 0 to 5 means an ally slot and 6 to 11 an enemy slot. Enemy-side
    ''' code subtracts 6 to get the slot index.
    ''' </summary>
    Private selectedTarget As Integer
    ''' <summary>
    ''' The skill id behind the clicked arrow's column. It is 0 for column 0, which means waiting on
    ''' one's own slot or a normal attack on an enemy.
    ''' </summary>
    Private selectedSkill As Integer
    ''' <summary>
    ''' Indexes 1 and 2 get the actor's skill ids at the start of each player turn. Index 0 is never
    ''' assigned after ReDim and stays 0, so column 0 maps to skill 0.
    ''' </summary>
    Private actorSkills() As Integer
    ''' <summary>
    ''' True when the actor's current slot index is below 3. MouseMove requires it for normal
    ''' attacks and for Reach 0 skills on front-row enemies.
    ''' </summary>
    Private actorInFront As Boolean
    ''' <summary>
    ''' True for races 2, 11 and 12. Lets the normal-attack arrow appear over any enemy slot, back
    ''' row included.
    ''' </summary>
    Private actorRanged As Boolean
    ''' <summary>
    ''' Set True just before the player's spin loop and cleared only by Arrow_MouseClick. MouseMove
    ''' ignores movement while it is False, so no arrows appear during enemy turns or animations.
    ''' </summary>
    Private waitingForInput As Boolean
    ''' <summary>
    ''' The panel index 0 to 11 last handled by MouseMove, or -1. Arrows and stages are redrawn only
    ''' when the hovered panel changes, not on every pixel of movement.
    ''' </summary>
    Private hoveredSlot As Integer
    Private ambushed As Boolean

    '全システム共通　フォント
    Private statusFont, labelFont, messageFont As Font

    Private Const EnemyStageX As Integer = 820
    Private Const RowSpacing As Integer = 260
    Private Const StageBottom As Integer = 600

    ''' <summary>
    ''' One flag per slot index, not per member; 1 means the occupant cannot act. StartBattle sets
    ''' all six from the ambush argument, an enemy hit on a slot clears that slot's flag, and
    ''' ArrangePlayerSlots copies back-row flags forward when it shifts rows.
    ''' </summary>
    Private sleepFlags() As Counter
    ''' <summary>
    ''' 1 when any living member has learned skill 36. DrawEnemySlots shows enemy health only then
    ''' and a placeholder text otherwise.
    ''' </summary>
    Private analysisFlag As Counter
    ''' <summary>
    ''' The regeneration text of the current player turn. It is kept so that hover redraws in
    ''' MouseMove keep showing it in the message box.
    ''' </summary>
    Private turnMessage As String

    ''' <summary>
    ''' Values kept in effect Kind fields. Totals per kind are read as percentages, mostly as a
    ''' multiplier of 1 + total/100.
    ''' </summary>
    Public Enum EffectKind
        Attack = 1
        Defense = 2
        Speed = 3
        Accuracy = 4
        Evasion = 5
        MagicDefense = 6
        Critical = 7
        Resistance = 8
    End Enum

    ''' <summary>
    ''' Chooses the branch of GetStat. The numbering differs from EffectKind, so the two must not be
    ''' mixed.
    ''' </summary>
    Public Enum StatKind
        Power = 1
        Guard = 2

        ShieldEvasion = 3
        MagicPower = 4

        MagicDefense = 5
        Accuracy = 6
        Evasion = 7
        Critical = 8
    End Enum

    ''' <summary>洞窟戦闘画面を作成する</summary>
    ''' <param name="frmBase">表示を行うフォーム</param>
    Public Sub New(ByVal frmBase As Form)
        MyBase.New()

        ' Copies the background into a fresh 1120x630 bitmap that becomes Disp.Image. Later
        ' drawing goes into this copy. Each Draw method erases its region by repainting that
        ' rectangle from the background image, which is only read.
        Dim ImgBG As New Bitmap(1120, 630)
        Using gBG As Graphics = Graphics.FromImage(ImgBG)
            gBG.DrawImage(GameData.Images.GetImage("洞窟戦闘"), 0, 0, New Rectangle(0, 0, 1120, 630), GraphicsUnit.Pixel)
        End Using

        Disp = New PictureBox
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(1120, 630)
            .Image = ImgBG
            ' Left disabled until StartBattle enables it, so no mouse events reach the handlers
            ' before a battle has slots and actors.
            .Enabled = False
        End With
        frmBase.Controls.Add(Disp)

        partyMembers = New Microsoft.VisualBasic.Collection
        enemies = New Microsoft.VisualBasic.Collection
        turnQueue = New Microsoft.VisualBasic.Collection
        playerEffects = New Microsoft.VisualBasic.Collection
        enemyEffects = New Microsoft.VisualBasic.Collection
        ' ReDim with 5 gives six elements, indexes 0 to 5, all 0, so every slot starts empty.
        ReDim playerSlots(5)
        ReDim enemySlots(5)
        ReDim actorSkills(2)
        '行動順の表示範囲
        queueArea = New Rectangle(280, 250, 830, 45)

        statusFont = New Font("MS UI Gothic", 14)
        labelFont = New Font("MS UI Gothic", 12)
        messageFont = New Font("MS UI Gothic", 16)

        ' Each slot index gets its own Counter, starting at 0. StartBattle overwrites all six at
        ' the start of each battle.
        ReDim sleepFlags(5)
        For IDX As Integer = 0 To 5
            sleepFlags(IDX) = New Counter("王国見聞録", 0)
        Next
        analysisFlag = New Counter("王国見聞録", 0)

        '矢印（スロットごとに 待機/通常攻撃, 技1, 技2）
        ReDim allyArrows(17)
        ReDim enemyArrows(17)
        ' Arrows sit inside the slot panels, 80 px from the panel's left edge, one 22 px row per
        ' column. For IDX 7, slot is 2 and column 1; the ally arrow lands at x 300+80 = 380, y
        ' 2*80+20+22 = 202, and the enemy arrow at x 580+80 = 660 with Tag 25, and 25\3 = 8 = 6+2.
        For IDX As Integer = 0 To 17
            Dim slot As Integer = IDX \ 3
            Dim column As Integer = IDX Mod 3
            allyArrows(IDX) = MakeArrow(New Point(300 - (slot \ 3) * 260 + 80, (slot Mod 3) * 80 + 20 + column * 22), IDX)
            enemyArrows(IDX) = MakeArrow(New Point(580 + (slot \ 3) * 260 + 80, (slot Mod 3) * 80 + 20 + column * 22), 18 + IDX)
        Next
    End Sub

    ''' <summary>矢印ピクチャーを作成する</summary>
    Private Function MakeArrow(ByVal pos As Point, ByVal tagValue As Integer) As PictureBox
        ' Each arrow owns a blank 160x22 bitmap that DrawArrowLabels repaints every player turn.
        ' It starts hidden; only MouseMove and Arrow_MouseEnter make arrows visible. All three
        ' mouse handlers are shared and tell arrows apart by Tag.
        Dim arrow As New PictureBox
        With arrow
            .Location = pos
            .Size = New Size(160, 22)
            .Image = New Bitmap(160, 22)
            .Tag = tagValue
            .Visible = False
            AddHandler .MouseClick, AddressOf Arrow_MouseClick
            AddHandler .MouseEnter, AddressOf Arrow_MouseEnter
            AddHandler .MouseLeave, AddressOf Arrow_MouseLeave
        End With
        Disp.Controls.Add(arrow)
        Return arrow
    End Function

    ''' <summary>
    ''' Adds up Amount over every effect on this actor of this kind and returns 0 when there are
    ''' none. For example, an Attack +50 and an Attack -20 give 30, which callers turn into a factor
    ''' of 1.3.
    ''' </summary>
    Private Function GetPlayerEffectTotal(ByVal actorId As Integer, ByVal kind As EffectKind) As Integer
        Dim total As Integer = 0
        Dim effect As Attributes
        For Each effect In playerEffects
            With effect
                If .ActorId = actorId AndAlso .Kind = kind Then
                    total = total + .Amount
                End If
            End With
        Next
        Return total
    End Function

    ''' <summary>
    ''' Mirror of GetPlayerEffectTotal over enemyEffects, with actorId being an enemy Serial.
    ''' </summary>
    Private Function GetEnemyEffectTotal(ByVal actorId As Integer, ByVal kind As EffectKind) As Integer
        Dim total As Integer = 0
        Dim effect As Attributes
        For Each effect In enemyEffects
            With effect
                If .ActorId = actorId AndAlso .Kind = kind Then
                    total = total + .Amount
                End If
            End With
        Next
        Return total
    End Function

    ''' <summary>
    ''' Adds a timed effect under the lowest Id not already in use, starting at 1. Ids are reused
    ''' after effects expire, which keeps the "ID" key unique, since Collection.Add throws on a
    ''' duplicate key.
    ''' </summary>
    Private Sub AddPlayerEffect(ByVal actorId As Integer, ByVal kind As Integer, ByVal amount As Integer, ByVal turns As Integer)
        'ID振り直し
        Dim newId As Integer
        Dim found As Boolean
        Dim effect As Attributes

        ' Linear search for the first free Id. If Ids 1 to 1000 were all taken, the loop would end
        ' with newId still 0.
        Dim j As Integer = 1
        Do
            found = False
            For Each effect In playerEffects
                With effect
                    If .Id = j Then
                        found = True
                        Exit For
                    End If
                End With
            Next
            If Not found Then
                newId = j
                Exit Do
            End If
            j = j + 1
        Loop Until j > 1000


        Dim newEffect As New Attributes()
        With newEffect
            .Id = newId
            .ActorId = actorId
            .Kind = kind
            .Amount = amount
            .TurnsLeft = turns
        End With

        ' The key must stay "ID" followed by Id, because TickPlayerEffects removes expired effects
        ' by building the same key.
        playerEffects.Add(newEffect, "ID" & newId)
    End Sub

    ''' <summary>
    ''' Mirror of AddPlayerEffect for enemyEffects, with its own Id space, so a player effect and an
    ''' enemy effect may share an Id.
    ''' </summary>
    Private Sub AddEnemyEffect(ByVal actorId As Integer, ByVal kind As Integer, ByVal amount As Integer, ByVal turns As Integer)
        'ID振り直し
        Dim newId As Integer
        Dim found As Boolean
        Dim effect As Attributes
        Dim j As Integer = 1
        Do

            found = False
            For Each effect In enemyEffects
                With effect
                    If .Id = j Then
                        found = True
                        Exit For
                    End If
                End With
            Next
            If Not found Then
                newId = j
                Exit Do
            End If
            j = j + 1
        Loop Until j > 1000

        Dim newEffect As New Attributes()
        With newEffect
            .Id = newId
            .ActorId = actorId
            .Kind = kind
            .Amount = amount
            .TurnsLeft = turns
        End With
        enemyEffects.Add(newEffect, "ID" & newId)
    End Sub

    ''' <summary>
    ''' Called at the start of the actor's own turn, so durations count that actor's turns. An
    ''' effect added with 3 turns drops to 2, then 1, and is removed at the third tick.
    ''' </summary>
    Private Sub TickPlayerEffects(ByVal actorId As Integer)  '1ターン分の状態異常の回数を減らす　プレイヤー
        Dim effect As Attributes
        For Each effect In playerEffects
            With effect
                If .ActorId = actorId Then
                    With effect
                        .TurnsLeft -= 1
                        ' Removal needs TurnsLeft to reach exactly zero.
                        If effect.TurnsLeft = 0 Then
                            playerEffects.Remove("ID" & effect.Id)
                        End If
                    End With
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Mirror of TickPlayerEffects for an enemy Serial, called at the start of that enemy's turn.
    ''' </summary>
    Private Sub TickEnemyEffects(ByVal actorId As Integer)  '1ターン分の状態異常の回数を減らす　対象　
        Dim effect As Attributes
        For Each effect In enemyEffects
            With effect
                If .ActorId = actorId Then
                    With effect
                        .TurnsLeft -= 1
                        If effect.TurnsLeft = 0 Then
                            enemyEffects.Remove("ID" & effect.Id)
                        End If
                    End With
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Draws the six enemy panels, front column at x 580 and back column at x 840, rows at y 20,
    ''' 100 and 180. Every panel is erased and framed, even empty ones, so a defeated enemy's panel
    ''' goes blank on the next call.
    ''' </summary>
    Private Sub DrawEnemySlots(ByRef g As Graphics)
        For j As Integer = 0 To 5
            Dim posX As Integer = 580 + (j \ 3) * 260
            Dim posY As Integer = (j Mod 3) * (66 + 14) + 20
            ' The first draw copies the same rectangle of the background to erase what was there;
            ' the second lays the panel frame on top.
            g.DrawImage(GameData.Images.GetImage("洞窟戦闘"), posX, posY, New Rectangle(posX, posY, 240, 66), GraphicsUnit.Pixel)
            g.DrawImage(GameData.Images.GetImage("洞窟詳細"), posX, posY, New Rectangle(0, 0, 240, 66), GraphicsUnit.Pixel)

            If enemySlots(j) > 0 Then
                Dim foe As Unit = enemies("ID" & enemySlots(j))
                With foe
                    Calc.DrawText(g, .Label, statusFont, New RectangleF(posX + 80, posY + 2, 150, 30), Color.White, StringAlignment.Near, StringAlignment.Center)

                    ' Enemy health is hidden unless analysisFlag is 1, which UpdateAnalysisFlag
                    ' recomputes from living members.
                    If analysisFlag.GetValue() = 1 Then '解析スキル
                        Calc.DrawText(g, .Health, statusFont, New RectangleF(posX + 110, posY + 32, 50, 20), Color.White, StringAlignment.Near, StringAlignment.Center)
                    Else
                        Calc.DrawText(g, "不明", statusFont, New RectangleF(posX + 110, posY + 32, 50, 20), Color.White, StringAlignment.Near, StringAlignment.Center)
                    End If


                    ' The spot where ally panels show SP always gets the number 0 for enemies.
                    Calc.DrawText(g, 0, statusFont, New RectangleF(posX + 205, posY + 35, 40, 30), Color.White, StringAlignment.Near, StringAlignment.Far)

                    Dim imageName As String = "縮小" & .Name
                    Dim imageSize As Size = GameData.Images.GetImageSize(imageName)
                    ' The thumbnail is bottom-aligned in the 66 px panel: an image 50 px high is
                    ' drawn at posY+15.
                    g.DrawImage(GameData.Images.GetImage(imageName), posX + 1, posY + (65 - imageSize.Height), New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
                End With
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same panel layout as DrawEnemySlots but mirrored: the front column is at x 300 and the back
    ''' column at x 40, so both front rows face the middle of the screen.
    ''' </summary>
    Private Sub DrawAllySlots(ByRef g As Graphics)

        For j As Integer = 0 To 5
            ' Must match the hit test in Disp_MouseMove and the arrow positions in the
            ' constructor, which use the same 300 - (slot\3)*260 and 80 px row formulas.
            Dim posX As Integer = 300 - (j \ 3) * 260
            Dim posY As Integer = (j Mod 3) * (66 + 14) + 20

            g.DrawImage(GameData.Images.GetImage("洞窟戦闘"), posX, posY, New Rectangle(posX, posY, 240, 66), GraphicsUnit.Pixel)
            g.DrawImage(GameData.Images.GetImage("洞窟詳細"), posX, posY, New Rectangle(0, 0, 240, 66), GraphicsUnit.Pixel)

            If playerSlots(j) > 0 Then
                Dim member As Colony = partyMembers("ID" & playerSlots(j))
                With member
                    Calc.DrawText(g, GameData.Progress.GetCrewName(playerSlots(j)), statusFont, New RectangleF(posX + 80, posY + 2, 150, 30), Color.White, StringAlignment.Near, StringAlignment.Center)

                    Calc.DrawText(g, .Health, statusFont, New RectangleF(posX + 110, posY + 32, 50, 20), Color.White, StringAlignment.Near, StringAlignment.Center)

                    Calc.DrawText(g, .Sp, statusFont, New RectangleF(posX + 205, posY + 35, 40, 30), Color.White, StringAlignment.Near, StringAlignment.Far)

                    Dim imageName As String = "縮小" & GameData.Progress.GetImageKey(playerSlots(j))
                    Dim imageSize As Size = GameData.Images.GetImageSize(imageName)
                    g.DrawImage(GameData.Images.GetImage(imageName), posX + 1, posY + (65 - imageSize.Height), New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
                End With
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds playerSlots from living members' Positions, so dead members vanish from the board.
    ''' If the front row has no living member, the back row is shown in slots 0 to 2, but Positions
    ''' themselves stay unchanged.
    ''' </summary>
    Private Sub ArrangePlayerSlots()
        playerFrontEmpty = True
        For i As Integer = 0 To 5
            playerSlots(i) = 0
        Next
        Dim member As Colony
        For Each member In partyMembers
            With member
                If Not .IsDead Then
                    If .Position < 3 Then
                        playerFrontEmpty = False
                    End If
                    ' Position must be 0 to 5 or the index is out of range. If two living members
                    ' share a Position, the later one in the collection wins the slot.
                    playerSlots(.Position) = .CrewId
                End If
            End With
        Next
        ' The shift moves each sleep flag with its occupant, so a sleeping back-row member stays
        ' asleep in the front slot. The back slots are then cleared.
        If playerFrontEmpty Then
            For i As Integer = 0 To 2
                playerSlots(i) = playerSlots(i + 3)
                sleepFlags(i).SetValue(sleepFlags(i + 3).GetValue())
            Next
            For i As Integer = 3 To 5
                playerSlots(i) = 0
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same rebuild as ArrangePlayerSlots, keyed by positive Health. Unlike the party version, a
    ''' front-row wipe lowers each moved enemy's Position by 3, so the move is permanent and later
    ''' rebuilds find those enemies at the front.
    ''' </summary>
    Private Sub ArrangeEnemySlots()
        Dim frontEmpty As Boolean = True
        For i As Integer = 0 To 5
            enemySlots(i) = 0
        Next
        Dim foe As Unit
        For Each foe In enemies
            With foe
                If .Health > 0 Then
                    If .Position < 3 Then
                        frontEmpty = False
                    End If
                    enemySlots(.Position) = .Serial
                End If
            End With
        Next
        If frontEmpty Then
            For i As Integer = 0 To 2
                enemySlots(i) = enemySlots(i + 3)
                If enemySlots(i) > 0 Then
                    Dim moved As Unit = enemies("ID" & enemySlots(i))
                    ' A back-slot Serial is fetched again by key to change its stored Position;
                    ' for example, Position 4 becomes 1.
                    moved.Position = moved.Position - 3
                End If
            Next
            For i As Integer = 3 To 5
                enemySlots(i) = 0
            Next
        End If
    End Sub

    ''' <summary>
    ''' True when no enemy has Health above 0, including when the collection is empty.
    ''' </summary>
    Private Function AllEnemiesDefeated() As Boolean
        Dim result As Boolean = True
        For Each foe As Unit In enemies
            With foe
                If .Health > 0 Then
                    result = False
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' True when every member IsDead, including when the party collection is empty.
    ''' </summary>
    Private Function AllPlayersDown() As Boolean
        Dim result As Boolean = True
        For Each member As Colony In partyMembers
            With member
                If Not .IsDead Then
                    result = False
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the lowest Id from 1 not used by any queued entry, so Ids freed by removed casts or
    ''' dead actors are reused. It returns 0 if 1 to 100 are all taken.
    ''' </summary>
    Private Function NextTurnId() As Integer
        Dim result As Integer = 0
        Dim found As Boolean
        Dim j As Integer = 1
        Do
            found = False
            For Each entry As TurnEntry In turnQueue
                With entry
                    If .Id = j Then
                        found = True
                        Exit For
                    End If
                End With
            Next
            If Not found Then
                result = j
                Exit Do
            End If
            j = j + 1
        Loop Until j > 100
        Return result
    End Function

    ''' <summary>
    ''' Subtracts 100 rather than resetting, so overshoot carries over: an entry that reached 103.5
    ''' starts its next wait at 3.5. It changes only the first entry with this Id.
    ''' </summary>
    Private Sub ConsumeInitiative(ByVal turnId As Integer)
        Dim entry As TurnEntry
        For Each entry In turnQueue
            With entry
                If .Id = turnId Then
                    .Initiative = .Initiative - 100
                    Exit Sub
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' The message box spans x 360 to 760, y 300 to 360. It is always erased from the background
    ''' first, so an empty message just clears it; text is centred and bottom-aligned.
    ''' </summary>
    Private Sub DrawMessage(ByRef g As Graphics, ByVal message As String)
        Dim halfWidth As Integer = 200
        Dim area As RectangleF = New RectangleF(560 - halfWidth, 300, 2 * halfWidth, 60)
        g.DrawImage(GameData.Images.GetImage("洞窟戦闘"), area.Left, area.Top, area, GraphicsUnit.Pixel)
        If message <> "" Then
            Calc.DrawText(g, message, messageFont, area, Color.White, StringAlignment.Center, StringAlignment.Far)
        End If

    End Sub

    ''' <summary>
    ''' Clears the left stage (x 60 to 460, y 400 to 600) and, for a nonzero CrewId, draws that
    ''' member's portrait centred at x 260 and standing on y 600. Passing 0 only clears.
    ''' </summary>
    Private Sub DrawAllyStage(ByRef g As Graphics, ByVal actorId As Integer)
        Dim area As New Rectangle(60, 400, 400, 200)
        g.DrawImage(GameData.Images.GetImage("洞窟戦闘"), area.Left, area.Top, area, GraphicsUnit.Pixel)

        If actorId > 0 Then
            Dim imageName As String = GameData.Progress.GetImageKey(actorId)
            Dim imageSize As Size = GameData.Images.GetImageSize(imageName)
            g.DrawImage(GameData.Images.GetImage(imageName), 260 - (imageSize.Width \ 2), 600 - imageSize.Height, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same right-hand area as DrawEnemyStage, so an ally being healed or buffed is shown
    ''' where an enemy would stand, centred at x 820.
    ''' </summary>
    Private Sub DrawTargetAlly(ByRef g As Graphics, ByVal actorId As Integer)
        Dim area As New Rectangle(620, 400, 400, 200)
        g.DrawImage(GameData.Images.GetImage("洞窟戦闘"), area.Left, area.Top, area, GraphicsUnit.Pixel)

        If actorId > 0 Then
            Dim imageName As String = GameData.Progress.GetImageKey(actorId)
            Dim imageSize As Size = GameData.Images.GetImageSize(imageName)
            g.DrawImage(GameData.Images.GetImage(imageName), 820 - (imageSize.Width \ 2), 600 - imageSize.Height, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
        End If
    End Sub

    ''' <summary>
    ''' An empty image name only clears the right stage; any other name is drawn centred at x 820
    ''' and standing on y 600.
    ''' </summary>
    Private Sub DrawEnemyStage(ByRef g As Graphics, ByVal imageName As String)
        Dim area As New Rectangle(620, 400, 400, 200)
        g.DrawImage(GameData.Images.GetImage("洞窟戦闘"), area.Left, area.Top, area, GraphicsUnit.Pixel)

        If imageName <> "" Then
            Dim imageSize As Size = GameData.Images.GetImageSize(imageName)
            g.DrawImage(GameData.Images.GetImage(imageName), 820 - (imageSize.Width \ 2), 600 - imageSize.Height, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
        End If
    End Sub

    ''' <summary>
    ''' Paints every arrow's bitmap for the current actor. Each label uses the same actorSkills
    ''' entry in all six slots of a side, so it must run after actorSkills is filled and after the
    ''' slots are drawn.
    ''' </summary>
    Private Sub DrawArrowLabels()
        '矢印ピクチャーとスキルピクチャー表示
        For j As Integer = 0 To 17
            ' Copying the part of Disp.Image under the arrow into the arrow's own bitmap makes the
            ' child control look see-through before the tint and label go on.
            Using allyG As Graphics = Graphics.FromImage(allyArrows(j).Image)
                'ビットブロック転送
                allyG.DrawImage(Disp.Image, 0, 0, New Rectangle(allyArrows(j).Left, allyArrows(j).Top, allyArrows(j).Width, allyArrows(j).Height), GraphicsUnit.Pixel)

                Calc.FillShade(allyG, New Point(0, 0), New Size(allyArrows(j).Width, allyArrows(j).Height), Color.Aqua, 20)
                Dim column As Integer = j Mod 3
                If column = 0 Then
                    Calc.DrawText(allyG, "待機", labelFont, New RectangleF(0, 0, allyArrows(j).Width, allyArrows(j).Height), Color.White, StringAlignment.Near, StringAlignment.Center)
                Else
                    ' A skill column with no learned skill (id 0) keeps only the tinted background
                    ' and no label.
                    If actorSkills(column) > 0 Then
                        Dim skill As Section12Record = GameData.Index.GetSkill(actorSkills(column))
                        Calc.DrawText(allyG, skill.Name & "(SP" & skill.SpCost & ")", labelFont, New RectangleF(0, 0, allyArrows(j).Width, allyArrows(j).Height), Color.White, StringAlignment.Near, StringAlignment.Center)
                    End If
                End If
            End Using
            ' Enemy arrows get the same treatment, with a different column-0 label because column
            ' 0 over an enemy is the normal attack.
            Using enemyG As Graphics = Graphics.FromImage(enemyArrows(j).Image)
                'ビットブロック転送
                enemyG.DrawImage(Disp.Image, 0, 0, New Rectangle(enemyArrows(j).Left, enemyArrows(j).Top, enemyArrows(j).Width, enemyArrows(j).Height), GraphicsUnit.Pixel)

                Calc.FillShade(enemyG, New Point(0, 0), New Size(enemyArrows(j).Width, enemyArrows(j).Height), Color.Aqua, 20)
                Dim column As Integer = j Mod 3
                If column = 0 Then
                    Calc.DrawText(enemyG, "通常攻撃", labelFont, New RectangleF(0, 0, enemyArrows(j).Width, enemyArrows(j).Height), Color.White, StringAlignment.Near, StringAlignment.Center)
                Else
                    If actorSkills(column) > 0 Then
                        Dim skill As Section12Record = GameData.Index.GetSkill(actorSkills(column))
                        Calc.DrawText(enemyG, skill.Name & "(SP" & skill.SpCost & ")", labelFont, New RectangleF(0, 0, enemyArrows(j).Width, enemyArrows(j).Height), Color.White, StringAlignment.Near, StringAlignment.Center)
                    End If
                End If

            End Using
        Next
    End Sub


    ''' <summary>
    ''' Recomputed at battle start and after each enemy turn, so losing the only member who learned
    ''' skill 36 hides enemy health again.
    ''' </summary>
    Private Sub UpdateAnalysisFlag()
        analysisFlag.SetValue(0)
        Dim member As Colony
        For Each member In partyMembers
            With member
                If Not .IsDead Then
                    If GameData.Progress.HasLearnedSkill(member.CrewId, 36) Then
                        analysisFlag.SetValue(1)
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Drops pending casts whose caster IsDead, so a downed member's spell never fires. Cast
    ''' entries are only created for party members, which is why the caster is looked up in
    ''' partyMembers. Called after each enemy turn.
    ''' </summary>
    Private Sub RemoveOrphanedCasts()
        Dim entry As TurnEntry
        For Each entry In turnQueue
            With entry
                If .IsCasting Then
                    Dim caster As Colony = partyMembers("ID" & .ActorId)
                    If caster.IsDead Then
                        turnQueue.Remove("ID" & entry.Id)
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Lists queued entries in projected acting order. Each one's per-tick gain is the same speed
    ''' NextActor adds: sqrt(Agility/10 × (1 + speed effect/100)) for actors, (50 - CastTime)/5 for
    ''' casts. From it come ticks remaining and a score from the initiative it will have when it
    ''' first reaches 100. Dead actors are left out.
    ''' </summary>
    Private Sub DrawTurnOrder(ByRef g As Graphics)

        Dim baseScore As Integer = 20000

        Dim rows As New ArrayList

        Dim entry As TurnEntry
        For Each entry In turnQueue
            With entry
                If Not .IsCasting Then
                    If Not .IsEnemy Then
                        Dim sailor As StatBlock = GameData.Progress.GetSailor(.ActorId)
                        Dim member As Colony = partyMembers("ID" & .ActorId)
                        If Not member.IsDead Then
                            Dim row As New Row(2)
                            row.SetCell(0, .Id)
                            ' For Agility 160 with no speed effect, speed is sqrt(16) = 4; at
                            ' initiative 60, turnsLeft is CInt(40/4) = 10 and the score is 20000 -
                            ' Fix(100*100) = 10000. For Agility 90 at 0, speed 3, turnsLeft
                            ' CInt(33.3) = 33, and the score is 20000 - 9900 = 10100.
                            If .Initiative < 100 Then
                                Dim rate As Double = 1 + (GetPlayerEffectTotal(.ActorId, EffectKind.Speed) / 100)
                                Dim speed As Double = Math.Sqrt(sailor.Agility / 10 * rate)
                                Dim turnsLeft As Integer = CInt(((100 - .Initiative) / speed))
                                row.SetCell(1, turnsLeft)
                                row.SetCell(2, baseScore - Fix((.Initiative + (speed * turnsLeft)) * 100))
                            Else
                                ' An entry already at 100 or more gets 0 ticks, and its score
                                ' comes straight from its current initiative.
                                row.SetCell(1, 0)
                                row.SetCell(2, baseScore - Fix(.Initiative * 100))
                            End If
                            rows.Add(row)
                        End If
                    Else
                        Dim foe As Unit = enemies("ID" & .ActorId)
                        If foe.Health > 0 Then
                            Dim row As New Row(2)
                            row.SetCell(0, .Id)
                            If .Initiative < 100 Then
                                Dim rate As Double = 1 + (GetEnemyEffectTotal(.ActorId, EffectKind.Speed) / 100)
                                Dim speed As Double = Math.Sqrt(foe(Unit.UnitStat.Agility) / 10 * rate)
                                Dim turnsLeft As Integer = CInt(((100 - .Initiative) / speed))
                                row.SetCell(1, turnsLeft)
                                row.SetCell(2, baseScore - Fix((.Initiative + (speed * turnsLeft)) * 100))
                            Else
                                row.SetCell(1, 0)
                                row.SetCell(2, baseScore - Fix(.Initiative * 100))
                            End If
                            rows.Add(row)
                        End If
                    End If
                Else
                    ' Cast entries are listed even when their caster is dead; RemoveOrphanedCasts
                    ' is what removes them.
                    Dim row As New Row(2)
                    row.SetCell(0, .Id)
                    If .Initiative < 100 Then
                        Dim spell As Section12Record = GameData.Index.GetSkill(.SkillId)
                        Dim speed As Double = (50 - spell.CastTime) / 5
                        Dim turnsLeft As Integer = CInt(((100 - .Initiative) / speed))
                        row.SetCell(1, turnsLeft)
                        row.SetCell(2, baseScore - Fix((.Initiative + (speed * turnsLeft)) * 100))
                    Else
                        row.SetCell(1, 0)
                        row.SetCell(2, baseScore - Fix(.Initiative * 100))
                    End If
                    rows.Add(row)
                End If
            End With
        Next
        ' Nothing is drawn, and the old list is not erased, when no entry qualifies.
        If rows.Count > 0 Then
            Dim layout As New StringFormat()
            With layout
                .Alignment = StringAlignment.Near
                .LineAlignment = StringAlignment.Near
            End With

            Dim rect As New RectangleF()
            ' Rows are ordered by the score in cell 2, with ticks remaining in cell 1 breaking
            ' ties.
            Dim keys As New SortKeys()
            keys.AddKey(2)
            keys.AddKey(1)
            Dim comparer As New RowComparer(keys)
            rows.Sort(comparer)

            ' Erases the whole queue strip before drawing labels, so entries that have left the
            ' queue disappear.
            g.DrawImage(GameData.Images.GetImage("洞窟戦闘"), queueArea.Left, queueArea.Top, queueArea, GraphicsUnit.Pixel)

            rect.Location = New Point(queueArea.Left, queueArea.Top)

            Dim listed As Row
            For Each listed In rows
                ' Cell 0 holds the entry Id, and the queue key is "ID" followed by that Id.
                Dim queued As TurnEntry = turnQueue("ID" & listed.Cell(0))
                With queued
                    Dim label As String = ""
                    Dim tint As Color
                    If Not .IsCasting Then
                        If Not .IsEnemy Then
                            label = GameData.Progress.GetCrewName(.ActorId)
                            tint = Color.Green
                        Else
                            Dim foe As Unit = enemies("ID" & .ActorId)
                            label = foe.Label
                            tint = Color.Yellow
                        End If
                    Else
                        Dim spell As Section12Record = GameData.Index.GetSkill(.SkillId)
                        label = spell.Name & "(" & GameData.Progress.GetCrewName(.ActorId) & ")"
                        tint = Color.Aqua
                    End If
                    rect.Size = g.MeasureString(label, labelFont, 1000, layout)

                    ' A label whose right edge would pass x 1110 starts a new line at x 280, 20 px
                    ' lower.
                    If rect.Left + rect.Width > 1110 Then
                        rect.Location = New Point(280, rect.Top + 20)
                    End If

                    Calc.FillShade(g, New Point(rect.Left, rect.Top), rect.Size.ToSize, tint, 50)
                    Calc.DrawText(g, label, labelFont, rect, Color.White, StringAlignment.Near, StringAlignment.Near)
                    ' Advances 5 px past the label just drawn for the next one.
                    rect.Location = New Point(rect.Left + rect.Width + 5, queueArea.Top)
                End With

            Next
        End If
    End Sub

    ''' <summary>
    ''' Picks the next entry to act. Initiative is ticked until something reaches 100, then every
    ''' entry able to act is ranked by initiative. If none can, it returns a new empty TurnEntry.
    ''' </summary>
    Private Function NextActor() As TurnEntry
        Dim candidates As New ArrayList

        Dim entry As TurnEntry
        Dim best As TurnEntry '先制値最大の者
        Dim ready As Boolean = False
        best = New TurnEntry()

        ' Each pass adds one tick to every living non-cast entry and every cast entry, and stops
        ' as soon as any entry stands at 100 or more. With speeds 4 and 3 from 0, the first
        ' reaches 100 after 25 passes, when the second is at 75.
        Do
            ready = False
            For Each entry In turnQueue
                With entry
                    If .Initiative >= 100 Then '誰かが100を超えた時点では既に待機
                        ready = True
                    End If
                End With
            Next
            If Not ready Then
                For Each entry In turnQueue
                    With entry
                        If Not .IsCasting Then
                            If Not .IsEnemy Then
                                Dim member As Colony = partyMembers("ID" & .ActorId)
                                If Not member.IsDead Then
                                    Dim sailor As StatBlock = GameData.Progress.GetSailor(.ActorId)

                                    Dim rate As Double = 1 + (GetPlayerEffectTotal(.ActorId, EffectKind.Speed) / 100)
                                    .Initiative = .Initiative + Math.Sqrt(sailor.Agility / 10 * rate) '精神力の早さ/1ターン
                                End If
                            Else
                                Dim foe As Unit = enemies("ID" & .ActorId)
                                If foe.Health > 0 Then
                                    Dim rate As Double = 1 + (GetEnemyEffectTotal(.ActorId, EffectKind.Speed) / 100)
                                    .Initiative = .Initiative + Math.Sqrt(foe(Unit.UnitStat.Agility) / 10 * rate) '敵の精神の早さ
                                End If
                            End If
                        Else
                            Dim spell As Section12Record = GameData.Index.GetSkill(.SkillId)
                            ' Casts advance by (50 - CastTime)/5 regardless of the caster's stats:
                            ' CastTime 25 gives 5 per tick, so 20 ticks from 0.
                            .Initiative = .Initiative + ((50 - spell.CastTime) / 5)
                        End If
                    End With
                Next
            End If
        Loop Until ready

        ' Casts always qualify; ordinary entries qualify only while their actor is alive.
        For Each entry In turnQueue '確定で行動してしまう奴がいるので、ここで実行確認
            With entry
                Dim canAct As Boolean = True
                If Not .IsCasting Then
                    If Not .IsEnemy Then
                        Dim member As Colony = partyMembers("ID" & .ActorId)
                        If member.IsDead Then
                            canAct = False
                        End If
                    Else
                        Dim foe As Unit = enemies("ID" & .ActorId)
                        If foe.Health <= 0 Then
                            canAct = False
                        End If
                    End If
                End If
                If canAct Then
                    Dim row As New Row(1)
                    row.SetCell(0, .Id)
                    ' Scaling by 1000 before Fix keeps three decimals, so 100.4 and 100.9 rank
                    ' apart.
                    row.SetCell(1, Fix(.Initiative * 1000))
                    candidates.Add(row)
                End If
            End With
        Next

        If candidates.Count > 0 Then
            ' RowComparer gets key 1 twice, so ranking is by the scaled initiative alone. The
            ' first row after the sort is taken as the actor.
            Dim keys As New SortKeys()   '大きい順
            keys.AddKey(1)
            keys.AddKey(1)
            Dim comparer As New RowComparer(keys)
            candidates.Sort(comparer)
            For Each row As Row In candidates
                best = turnQueue("ID" & row.Cell(0))
                Exit For
            Next
        Else
            ' Returned when no entry can act; StartBattle then treats it as an ordinary entry.
            best = New TurnEntry()
        End If

        Return best
    End Function

    ''' <summary>
    ''' turnId must be in the queue, because Collection.Remove by key throws for a missing key.
    ''' </summary>
    Private Sub RemoveTurn(ByVal turnId As Integer)
        turnQueue.Remove("ID" & turnId)
    End Sub

    '敵味方の行動順番を消去
    Private Sub RemoveActorTurn(ByVal isEnemy As Boolean, ByVal actorId As Integer)
        ' Removes only the first non-cast entry of that side and actor. Pending casts by the same
        ' actor stay in the queue.
        Dim entry As TurnEntry
        For Each entry In turnQueue
            With entry
                If Not .IsCasting AndAlso .IsEnemy = isEnemy AndAlso .ActorId = actorId Then
                    RemoveTurn(.Id)
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Runs the whole battle and returns only after BattleEnded has been raised. The two
    ''' collections become the fields, so health and SP changes land on the caller's member objects.
    ''' </summary>
    Public Sub StartBattle(ByRef members As Microsoft.VisualBasic.Collection, ByRef foes As Microsoft.VisualBasic.Collection, ByVal ambush As Boolean)
        GameData.Books.Play("戦闘")

        ' Leftovers from an earlier battle are cleared first, so Ids, effects and slots start
        ' fresh.
        turnQueue.Clear()

        playerEffects.Clear()
        enemyEffects.Clear()

        hoveredSlot = -1
        For j As Integer = 0 To 5
            enemySlots(j) = 0
            playerSlots(j) = 0
        Next

        ' From here on, every lookup uses the caller's keys: "ID" followed by CrewId for members,
        ' and by Serial for enemies.
        partyMembers = members
        enemies = foes

        ambushed = ambush

        ' An ambush puts every party slot to sleep; a member wakes only when an enemy hit lands on
        ' their slot.
        If ambush Then
            For j As Integer = 0 To 5
                sleepFlags(j).SetValue(1)
            Next
        Else
            For j As Integer = 0 To 5
                sleepFlags(j).SetValue(0)
            Next
        End If

        For j As Integer = 0 To 17
            allyArrows(j).Visible = False
            enemyArrows(j).Visible = False
        Next


        ' Slots must be filled before the first draw and before any targeting.
        ArrangePlayerSlots()
        ArrangeEnemySlots()

        'プレイヤーと敵キャラの行動者IDを設定
        Dim listedMember As Colony
        Dim memberEntry As TurnEntry
        ' Every member gets an entry, dead ones too; NextActor neither advances nor picks entries
        ' of dead members.
        For Each listedMember In partyMembers
            memberEntry = New TurnEntry()
            With memberEntry
                .IsEnemy = False
                .ActorId = listedMember.CrewId
                .IsCasting = False
                .Id = NextTurnId()
            End With
            turnQueue.Add(memberEntry, "ID" & memberEntry.Id)
        Next
        ' Needs partyMembers already assigned, and must run before DrawEnemySlots below so the
        ' first draw shows or hides enemy health correctly.
        UpdateAnalysisFlag()
        Dim listedFoe As Unit
        Dim foeEntry As TurnEntry
        For Each listedFoe In enemies
            foeEntry = New TurnEntry()
            With foeEntry
                .IsCasting = False
                .IsEnemy = True
                .ActorId = listedFoe.Serial
                .Id = NextTurnId()
            End With
            turnQueue.Add(foeEntry, "ID" & foeEntry.Id)
        Next

        ' The first full draw: both slot sets and the turn order.
        Using g As Graphics = Graphics.FromImage(Disp.Image)
            DrawAllySlots(g)
            DrawEnemySlots(g)
            DrawTurnOrder(g)
            Disp.Refresh()
        End Using

        'メニュー表示
        With Disp
            ' Enabling Disp lets MouseMove reach Disp_MouseMove. BringToFront puts it above the
            ' form's other controls.
            .BringToFront()
            .Enabled = True
        End With

        ' Counts completed actions of every kind. CalcDamage halves it into a bonus, so damage on
        ' all sides grows the longer the battle runs.
        Dim turn As Integer = 0
        Dim message As String = ""
        ' Six flags over the side being hit; which side depends on the branch. Cleared at the top
        ' of every action.
        Dim targets(5) As Boolean '対象選択用
        Do

            '一番先制値の高い者を取得
            Dim current As TurnEntry = NextActor()

            ' Cleared for each action so targets from the previous actor cannot leak in.
            For i As Integer = 0 To targets.Length - 1
                targets(i) = False
            Next
            message = ""
            ' Cleared so the hover redraws of a new turn do not show the previous actor's
            ' regeneration text.
            turnMessage = ""

            With current
                If Not .IsCasting Then
                    If Not .IsEnemy Then

                        ' Clearing hoveredSlot makes the first mouse move over any panel redraw
                        ' arrows for this actor. The actor's own effects then tick before any stat
                        ' is read, so a buff applied with N turns is in force for N-1 of the
                        ' actor's later turns.
                        hoveredSlot = -1

                        '通常ターン
                        TickPlayerEffects(.ActorId)

                        ' canAct only decides whether input is asked for. The turn still consumes
                        ' 100 initiative at the end when the member cannot act.
                        Dim canAct As Boolean = True

                        Dim sailor As StatBlock = GameData.Progress.GetSailor(.ActorId)

                        '戦う準備
                        Dim asleep As Boolean = False

                        ' Races 9 and 10 never act. Every other race needs an equipped weapon,
                        ' because normal attacks and most stats come from it.
                        Select Case sailor.RaceId
                            Case 9, 10
                                canAct = False
                                message = "学者は攻撃できない"
                            Case Else
                                If GameData.Player.FindEquippedItemId(.ActorId, PartyRoster.ResourceKind.Weapon) = 0 Then
                                    canAct = False
                                    message = "武器を装備していない"
                                End If
                        End Select

                        ' Sleep is read by slot index, so the flag of whichever slot holds this
                        ' CrewId decides.
                        For i As Integer = 0 To 5
                            If playerSlots(i) = .ActorId AndAlso sleepFlags(i).GetValue() = 1 Then
                                canAct = False
                                asleep = True
                            End If
                        Next

                        ' Regeneration runs even when the member cannot act. For MaxHealth 230,
                        ' CInt(11.5) rounds to 12; for 250, CInt(12.5) rounds to even, giving 12.
                        If GameData.Progress.HasPerk(.ActorId, PartyRoster.CombatPerk.Regen) Then
                            Dim regenerating As Colony = partyMembers("ID" & .ActorId)
                            Dim amount As Integer = CInt(regenerating.MaxHealth * 0.05)
                            regenerating.RestoreHealth(amount)
                            message = Calc.AppendLine(message, "リジェネ効果で体力が" & amount & "回復")
                            turnMessage = message
                        End If

                        '状態異常による効果、判定
                        Using g As Graphics = Graphics.FromImage(Disp.Image)
                            ' Shows the actor, clears the right stage and puts any regeneration or
                            ' cannot-act text in the box before input or the cannot-act pause.
                            DrawAllySlots(g)
                            DrawAllyStage(g, .ActorId)
                            DrawEnemyStage(g, "")
                            DrawMessage(g, message)
                            DrawTurnOrder(g)
                        End Using
                        Disp.Refresh()

                        If canAct Then
                            waitingForInput = True
                            ' currentActor must be set before the spin loop, because MouseMove
                            ' reads it to check SP and to spot the actor's own slot.
                            currentActor = .ActorId

                            '対象が自分かどうかの判定用
                            For i As Integer = 0 To 5
                                ' Reads the slot index, not Position, so after ArrangePlayerSlots
                                ' shifts the back row forward, the shifted member counts as front.
                                If playerSlots(i) = .ActorId Then
                                    If i < 3 Then
                                        actorInFront = True
                                    Else
                                        actorInFront = False
                                    End If
                                    Exit For
                                End If
                            Next

                            ' The same three races get the ranged normal-attack animation further
                            ' down.
                            Select Case sailor.RaceId
                                Case 2, 11, 12
                                    actorRanged = True
                                Case Else
                                    actorRanged = False
                            End Select

                            ' Slots 1 and 2 of the learned skill list fill the arrow columns; 0
                            ' leaves that column blank and unusable.
                            For i As Integer = 1 To 2 '武器のスキル技を取得
                                actorSkills(i) = GameData.Progress.GetLearnedSkillIdAt(.ActorId, i)
                            Next


                            ' Must run after the redraw above, because each arrow copies the
                            ' pixels beneath it.
                            DrawArrowLabels() '矢印とスキルを表示


                            '矢印または、スキルを選ぶまで待機
                            Do
                                ' Keeps the form responsive while blocking this call: mouse events
                                ' run inside DoEvents, and Arrow_MouseClick ends the loop by
                                ' clearing waitingForInput.
                                System.Windows.Forms.Application.DoEvents()
                                System.Threading.Thread.Sleep(10)
                            Loop While waitingForInput

                            Dim skipAction As Boolean = False

                            ' Column 0 on the actor's own slot is the wait choice: with skipAction
                            ' set and no cast, the plain wait message below is shown.
                            For i As Integer = 0 To 5 '自分を対象にしていた場合
                                If playerSlots(i) = .ActorId AndAlso i = selectedTarget AndAlso selectedSkill = 0 Then
                                    skipAction = True
                                    Exit For
                                End If
                            Next

                            Dim startsCasting As Boolean = False
                            ' SP is spent when the skill is chosen, whether it resolves now or
                            ' becomes a pending cast.
                            If selectedSkill > 0 Then
                                Dim chosen As Section12Record = GameData.Index.GetSkill(selectedSkill)
                                ' Skills with a cast time become delayed casts unless the actor
                                ' has the relevant perk: QuickDance for races 24 and 25,
                                ' Silentcast for every other race. With the perk the skill
                                ' resolves at once.
                                If chosen.CastTime > 0 Then
                                    Select Case sailor.RaceId
                                        Case 24, 25 'パイレル
                                            If Not GameData.Progress.HasPerk(.ActorId, PartyRoster.CombatPerk.QuickDance) Then
                                                startsCasting = True
                                                skipAction = True
                                            End If
                                        Case Else
                                            If Not GameData.Progress.HasPerk(.ActorId, PartyRoster.CombatPerk.Silentcast) Then
                                                '味方魔法で詠唱中断なし
                                                skipAction = True
                                                startsCasting = True
                                            End If
                                    End Select
                                End If

                                'SPの減量
                                Dim caster As Colony = partyMembers("ID" & .ActorId)
                                caster.SpendSp(chosen.SpCost)
                            End If


                            ' Immediate resolution: a normal attack, or a skill with no cast time
                            ' or whose delay a perk removed.
                            If Not skipAction Then
                                Dim animation As HeaderRecord
                                'あらかじめ攻撃手法選択していた場合、通常攻撃処理を行わない
                                If selectedSkill = 0 Then
                                    '通常攻撃の場合
                                    Select Case sailor.RaceId
                                        ' Normal attacks take their animation from the race: 31
                                        ' for ranged races, 86 otherwise.
                                        Case 2, 11, 12 '射撃,弓
                                            animation = GameData.Index.GetAnimation(31)
                                        Case Else
                                            animation = GameData.Index.GetAnimation(86)
                                    End Select

                                    ' Normal-attack arrows exist only over enemies and the actor's
                                    ' own slot, and the own slot leads to the wait path, so
                                    ' selectedTarget is 6 to 11 here.
                                    targets(selectedTarget - 6) = True
                                    message = GameData.Progress.GetCrewName(.ActorId) & "の通常攻撃"
                                Else
                                    Dim chosen As Section12Record = GameData.Index.GetSkill(selectedSkill)
                                    animation = GameData.Index.GetAnimation(chosen.EffectId)
                                    message = GameData.Progress.GetCrewName(.ActorId) & "の" & chosen.Name
                                    ' TargetSide 0 hits only the selected slot; side 1 hits allies
                                    ' and side 2 enemies. TargetRange 0 is one slot, 1 the whole
                                    ' side, 2 the selected row and 3 a front-back pair.
                                    Select Case chosen.TargetSide
                                        Case 0 '個人
                                            targets(selectedTarget) = True
                                        Case 1 '味方


                                            Select Case chosen.TargetRange
                                                Case 0 '個人
                                                    targets(selectedTarget) = True
                                                Case 1 '全体
                                                    For i As Integer = 0 To 5
                                                        targets(i) = True
                                                    Next
                                                Case 2 '列
                                                    If selectedTarget < 3 Then
                                                        For i As Integer = 0 To 2
                                                            targets(i) = True
                                                        Next
                                                    Else
                                                        For i As Integer = 3 To 5
                                                            targets(i) = True
                                                        Next
                                                    End If
                                                ' Range 3 on the ally side selects nothing, so no
                                                ' ally is affected.
                                                Case 3 '擬似
                                                    Exit Select
                                            End Select

                                        Case 2 '敵

                                            Select Case chosen.TargetRange
                                                Case 0 '個人
                                                    targets(selectedTarget - 6) = True
                                                Case 1 '全体
                                                    For i As Integer = 0 To 5
                                                        targets(i) = True
                                                    Next
                                                Case 2 '列
                                                    If selectedTarget - 6 < 3 Then
                                                        For i As Integer = 0 To 2
                                                            targets(i) = True
                                                        Next
                                                    Else
                                                        For i As Integer = 3 To 5
                                                            targets(i) = True
                                                        Next
                                                    End If
                                                Case 3 '擬似

                                                    ' The pair is the selected enemy plus the one in the
                                                    ' same lane of the other row: selectedTarget 7 is
                                                    ' enemy slot 1, giving slots 1 and 4, and
                                                    ' selectedTarget 10 is slot 4, giving the same pair.
                                                    If selectedTarget - 6 < 3 Then
                                                        targets(selectedTarget - 6) = True
                                                        targets(selectedTarget - 6 + 3) = True
                                                    Else
                                                        targets(selectedTarget - 6 - 3) = True
                                                        targets(selectedTarget - 6) = True
                                                    End If
                                            End Select
                                    End Select
                                End If


                                ' The animation sheet is a grid of equal frames: a 960x192 sheet
                                ' with 5 columns and 1 row gives 192x192 frames.
                                Dim sheet As Size = GameData.Images.GetImageSize(animation.ImageKey) 'エフェクト全体
                                Dim frameWidth As Integer = sheet.Width \ animation.FrameColumns '1回表示するエフェクトの幅
                                Dim frameHeight As Integer = sheet.Height \ animation.FrameRows '縦の幅
                                '－－－－－－－－－－－－－－－－－－－－－－－
                                If selectedTarget < 6 Then 'プレイヤーに対して
                                    ' A selectedTarget below 6 means an ally-side skill, so
                                    ' targets indexes playerSlots. Each living target gets its own
                                    ' sound and full frame sequence.
                                    Using g As Graphics = Graphics.FromImage(Disp.Image)
                                        For l As Integer = 0 To 5
                                            If targets(l) AndAlso playerSlots(l) > 0 Then
                                                Dim ally As Colony = partyMembers("ID" & playerSlots(l))
                                                If Not ally.IsDead Then
                                                    GameData.Books.Play(animation.SoundKey)
                                                    ' Frames play row by row, left to right, centred at
                                                    ' x 820 on the right stage, about 10 ms apart plus
                                                    ' whatever DoEvents takes.
                                                    For frameRow As Integer = 0 To animation.FrameRows - 1
                                                        For frameColumn As Integer = 0 To animation.FrameColumns - 1
                                                            DrawAllyStage(g, .ActorId)
                                                            DrawTargetAlly(g, playerSlots(l))
                                                            DrawMessage(g, message)
                                                            g.DrawImage(GameData.Images.GetImage(animation.ImageKey), 820 - frameWidth \ 2, 600 - frameHeight, New Rectangle(frameColumn * frameWidth, frameRow * frameHeight, frameWidth, frameHeight), GraphicsUnit.Pixel)
                                                            Disp.Refresh()
                                                            System.Threading.Thread.Sleep(10)
                                                            System.Windows.Forms.Application.DoEvents()
                                                        Next
                                                    Next

                                                    '効果
                                                    Dim used As Section12Record = GameData.Index.GetSkill(selectedSkill)
                                                    ' Category 5 heals. With no cast time it restores
                                                    ' Power percent of the target's MaxHealth, so Power
                                                    ' 30 on MaxHealth 200 gives 60; with a cast time it
                                                    ' is Power percent of the caster's MagicPower.
                                                    If used.Category = 5 Then '蘇生である場合
                                                        Dim healAmount As Integer
                                                        If used.CastTime = 0 Then '自分のHPＭＡＸ
                                                            Dim healed As Colony = partyMembers("ID" & playerSlots(l))
                                                            healAmount = Fix(healed.MaxHealth * (used.Power / 100))
                                                        Else
                                                            healAmount = Fix(GetStat(.ActorId, StatKind.MagicPower) * (used.Power / 100))
                                                        End If
                                                        ' The amount is drawn as text at the foot of the
                                                        ' right stage before it is applied.
                                                        Dim text As String = healAmount
                                                        Calc.DrawText(g, text, messageFont, New Rectangle(720, 580, 200, 20), Color.Aqua, StringAlignment.Center, StringAlignment.Far)
                                                        healAmount = text
                                                        ally.RestoreHealth(healAmount)

                                                        '黒背景
                                                        DrawAllySlots(g)
                                                        Disp.Refresh()
                                                        System.Threading.Thread.Sleep(500)
                                                        System.Windows.Forms.Application.DoEvents()
                                                    Else
                                                        message = ""
                                                        ' Other ally skills apply their ally-side status
                                                        ' records, those with TargetSide 0, each with its
                                                        ' own amount and duration, and list each change in
                                                        ' the message.
                                                        Dim effects As Microsoft.VisualBasic.Collection = CollectStatusEffects(selectedSkill, False)
                                                        If effects.Count > 0 Then
                                                            Dim item As StatsRecord
                                                            For Each item In effects
                                                                With item
                                                                    AddPlayerEffect(playerSlots(l), .EffectKind, .Amount, .Turns)

                                                                    message = Calc.AppendLine(message, GameData.Progress.GetEffectName(.EffectKind) & "が" & .Amount & "%になった")
                                                                End With
                                                            Next
                                                        End If

                                                        ' Two skills have extra fixed effects after their
                                                        ' records: 55 gives the target 1 SP and costs the
                                                        ' caster a fifth of MaxHealth, and 81 adds a random
                                                        ' effect kind at 100 for 10 turns.
                                                        Select Case selectedSkill
                                                            Case 55 '狂戦士の祈祷
                                                                ally.RestoreSp(1)
                                                                Dim caster As Colony = partyMembers("ID" & currentActor)
                                                                ' For a caster with MaxHealth 180 the cost is
                                                                ' Fix(36.0) = 36, taken once for each target the
                                                                ' skill hits.
                                                                Dim cost As Integer = Fix(caster.MaxHealth * 0.2)
                                                                caster.TakeDamage(cost)
                                                                message = GameData.Progress.GetCrewName(playerSlots(l)) & "のSPが1回復した" & vbCrLf & GameData.Progress.GetCrewName(currentActor) & "の体力が" & cost & "減った"
                                                            Case 81 'デュープ
                                                                ' The random kind comes from 1 to 6 of EffectKind,
                                                                ' which stops short of Critical and Resistance.
                                                                Dim kind As Integer = Calc.RandomBetween(1, 6)
                                                                message = GameData.Progress.GetEffectName(kind) & "が100%になった"
                                                                AddPlayerEffect(playerSlots(l), kind, 100, 10)
                                                        End Select

                                                        ' Redraws both stages, the message and the ally
                                                        ' panels so new health or SP values show before the
                                                        ' pause.
                                                        DrawAllyStage(g, .ActorId)
                                                        DrawTargetAlly(g, playerSlots(l))
                                                        DrawMessage(g, message)
                                                        DrawAllySlots(g)
                                                        Disp.Refresh()
                                                        System.Threading.Thread.Sleep(500)
                                                        System.Windows.Forms.Application.DoEvents()
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End Using
                                Else
                                    '敵に対して
                                    Dim attacker As Colony = partyMembers("ID" & .ActorId)

                                    ' Enemy-side actions: each living enemy in a flagged slot gets
                                    ' its own animation, hit roll and damage, and enemySlots stays
                                    ' fixed until ArrangeEnemySlots runs after the loop.
                                    Using g As Graphics = Graphics.FromImage(Disp.Image)
                                        For l As Integer = 0 To 5
                                            If targets(l) AndAlso enemySlots(l) > 0 Then
                                                Dim target As Unit = enemies("ID" & enemySlots(l))
                                                If target.Health > 0 Then
                                                    GameData.Books.Play(animation.SoundKey)

                                                    For frameRow As Integer = 0 To animation.FrameRows - 1
                                                        For frameColumn As Integer = 0 To animation.FrameColumns - 1
                                                            DrawAllyStage(g, .ActorId)
                                                            DrawEnemyStage(g, target.Name)
                                                            DrawMessage(g, message)

                                                            g.DrawImage(GameData.Images.GetImage(animation.ImageKey), 820 - frameWidth \ 2, 600 - frameHeight, New Rectangle(frameColumn * frameWidth, frameRow * frameHeight, frameWidth, frameHeight), GraphicsUnit.Pixel)
                                                            Disp.Refresh()
                                                            System.Threading.Thread.Sleep(10)
                                                            System.Windows.Forms.Application.DoEvents()
                                                        Next
                                                    Next

                                                    message = ""

                                                    Dim damage, attack, defense, hit As Integer
                                                    Dim rate As Double
                                                    ' A normal attack's hit chance starts from the
                                                    ' weapon accuracy, gets a flat trait adjustment, and
                                                    ' is scaled by the actor's accuracy effect and the
                                                    ' target's evasion effect. Weapon 80 with KeenEyed
                                                    ' gives 90; against an enemy evasion of +20,
                                                    ' Fix(90*0.8) = 72.
                                                    If selectedSkill = 0 Then
                                                        '通常攻撃
                                                        hit = GetStat(currentActor, StatKind.Accuracy)
                                                        If attacker.CombatTrait = PartyRoster.Trait.KeenEyed Then
                                                            hit = hit + 10 '肉体破壊
                                                        ElseIf attacker.CombatTrait = PartyRoster.Trait.Gambler Then
                                                            hit = hit - 10
                                                        ElseIf attacker.CombatTrait = PartyRoster.Trait.Nearsighted Then
                                                            hit = hit - 15
                                                        End If

                                                        rate = 1 + (GetPlayerEffectTotal(currentActor, EffectKind.Accuracy) / 100)
                                                        hit = Fix(hit * rate)

                                                        rate = 1 - (GetEnemyEffectTotal(enemySlots(l), EffectKind.Evasion) / 100)
                                                        hit = Fix(hit * rate)

                                                        attack = GetStat(currentActor, StatKind.Power)

                                                        rate = 1 + (GetPlayerEffectTotal(currentActor, EffectKind.Attack) / 100)
                                                        attack = Fix(attack * rate)

                                                        ' The enemy's defense stat, raised or lowered by its
                                                        ' Defense effects.
                                                        defense = target(Unit.UnitStat.Defense)

                                                        rate = 1 + (GetEnemyEffectTotal(enemySlots(l), EffectKind.Defense) / 100)
                                                        defense = Fix(defense * rate)

                                                        ' Critical chance is a percentage, capped in
                                                        ' GetStat; a critical multiplies attack by 1.5
                                                        ' before defense and adds a line to the message.
                                                        Dim critical As Integer = GetStat(currentActor, StatKind.Critical)
                                                        If critical >= Calc.RandomBetween(1, 100) Then
                                                            attack = Fix(attack * 1.5)
                                                            message = Calc.AppendLine(message, "必殺")
                                                        End If

                                                        ' A hit value of 0 counts as a sure hit at the roll,
                                                        ' so the Focus perk makes the attack always land.
                                                        If GameData.Progress.HasPerk(.ActorId, PartyRoster.CombatPerk.Focus) Then
                                                            hit = 0
                                                        End If


                                                    Else
                                                        Dim used As Section12Record = GameData.Index.GetSkill(selectedSkill)

                                                        ' Skills start at 100 percent to hit, scaled by the
                                                        ' same two effects as normal attacks.
                                                        hit = 100
                                                        rate = 1 + (GetPlayerEffectTotal(currentActor, EffectKind.Accuracy) / 100)
                                                        hit = Fix(hit * rate)

                                                        rate = 1 - (GetEnemyEffectTotal(enemySlots(l), EffectKind.Evasion) / 100)

                                                        hit = Fix(hit * rate)

                                                        ' Category 0 skills are physical: weapon power times
                                                        ' Power/10, so Power 15 gives 1.5 times, then the
                                                        ' attack effect and a critical roll.
                                                        If used.Category = 0 Then
                                                            attack = GetStat(currentActor, StatKind.Power)
                                                            attack = Fix(attack * (used.Power / 10))

                                                            rate = 1 + (GetPlayerEffectTotal(currentActor, EffectKind.Attack) / 100)
                                                            attack = Fix(attack * rate)

                                                            Dim critical As Integer = GetStat(currentActor, StatKind.Critical)
                                                            If critical >= Calc.RandomBetween(1, 100) Then
                                                                attack = Fix(attack * 1.5)
                                                                message = Calc.AppendLine(message, "必殺")
                                                            End If

                                                            ' These skills set a flat hit chance that replaces
                                                            ' the one scaled by effects above; trait adjustments
                                                            ' and Focus still apply after it.
                                                            Select Case selectedSkill
                                                                Case 44
                                                                    hit = 65
                                                                Case 11, 58
                                                                    hit = 50
                                                            End Select

                                                            If attacker.CombatTrait = PartyRoster.Trait.KeenEyed Then
                                                                hit = hit + 10 '肉体破壊
                                                            ElseIf attacker.CombatTrait = PartyRoster.Trait.Gambler Then
                                                                hit = hit - 10
                                                            ElseIf attacker.CombatTrait = PartyRoster.Trait.Nearsighted Then
                                                                hit = hit - 15
                                                            End If

                                                            If GameData.Progress.HasPerk(.ActorId, PartyRoster.CombatPerk.Focus) Then
                                                                hit = 0
                                                            End If

                                                            defense = target(Unit.UnitStat.Defense)

                                                            rate = 1 + (GetEnemyEffectTotal(enemySlots(l), EffectKind.Defense) / 100)
                                                            defense = Fix(defense * rate)

                                                        Else
                                                            ' Other categories use MagicPower against the
                                                            ' enemy's magic defense. The magic path has no
                                                            ' critical roll, trait hit adjustment or Focus
                                                            ' check, so its hit chance stays the effect-scaled
                                                            ' 100.
                                                            attack = GetStat(currentActor, StatKind.MagicPower)
                                                            attack = Fix(attack * (used.Power / 10))

                                                            defense = target(Unit.UnitStat.MagicDefense)

                                                            rate = 1 + (GetEnemyEffectTotal(enemySlots(l), EffectKind.Defense) / 100)
                                                            defense = Fix(defense * rate)
                                                        End If
                                                    End If

                                                    '距離
                                                    Dim allyCount As Integer = 0
                                                    ' Lonely counts living members, the actor included:
                                                    ' 1 gives 0.7 times attack, 2 gives 0.8, 3 is
                                                    ' unchanged, and 4 gives 1.2. LikesMen and
                                                    ' LikesWomen count other members and add 10 percent
                                                    ' for each one above 3.
                                                    If attacker.CombatTrait = PartyRoster.Trait.Lonely Then
                                                        allyCount = CountAllies(1, currentActor)
                                                        If allyCount <= 2 Then
                                                            attack = Fix(attack * (1 - (4 - allyCount) / 10))
                                                        ElseIf allyCount > 3 Then
                                                            attack = Fix(attack * (1 + (allyCount - 2) / 10))
                                                        End If
                                                    ElseIf attacker.CombatTrait = PartyRoster.Trait.LikesMen Then
                                                        allyCount = CountAllies(3, currentActor)
                                                        If allyCount > 3 Then
                                                            attack = Fix(attack * (1 + (allyCount - 3) / 10))
                                                        End If
                                                    ElseIf attacker.CombatTrait = PartyRoster.Trait.LikesWomen Then
                                                        allyCount = CountAllies(2, currentActor)
                                                        If allyCount > 3 Then
                                                            attack = Fix(attack * (1 + (allyCount - 3) / 10))
                                                        End If
                                                    End If

                                                    ' CalcDamage rolls damage in a narrow band from
                                                    ' level, attack, defense and the turn count.
                                                    damage = CalcDamage(sailor.Level, attack, defense, turn)
                                                    '属性
                                                    If IsWeakness(selectedSkill, target.Cost) Then
                                                        ' target.Cost is passed as the element checked by
                                                        ' IsWeakness; a match triples the damage.
                                                        damage = damage * 3
                                                    End If

                                                    ' A skill whose Category equals the enemy's
                                                    ' ResistedElement does a third of the damage.
                                                    ' Assigning to an Integer rounds, so 50/3 becomes
                                                    ' 17.
                                                    If selectedSkill > 0 Then
                                                        Dim resisted As Section12Record = GameData.Index.GetSkill(selectedSkill)
                                                        If resisted.Category = target.ResistedElement Then
                                                            damage = damage / 3
                                                        End If
                                                    End If

                                                    '命中
                                                    If hit >= Calc.RandomBetween(1, 100) OrElse hit = 0 Then

                                                        ' Instant-kill skills drop the target's health by
                                                        ' its full current Health, ignoring the computed
                                                        ' damage, and take its entry out of the queue at
                                                        ' once.
                                                        If IsInstantKill(selectedSkill) Then
                                                            message = target.Label & "を仕留めた"
                                                            target.TakeDamage(target.Health)
                                                            RemoveActorTurn(True, target.Serial)

                                                            DrawEnemyStage(g, target.Name)
                                                            DrawAllyStage(g, currentActor)
                                                            DrawMessage(g, message)
                                                            Disp.Refresh()
                                                            System.Threading.Thread.Sleep(500)
                                                        Else
                                                            ' A survivor receives the skill's enemy-side status
                                                            ' records, those with TargetSide 1; a target brought
                                                            ' to 0 loses its turn entry instead.
                                                            target.TakeDamage(damage)

                                                            If target.Health > 0 Then
                                                                '特殊能力処理
                                                                Dim effects As Microsoft.VisualBasic.Collection = CollectStatusEffects(selectedSkill, True)

                                                                If effects.Count > 0 Then
                                                                    Dim item As StatsRecord
                                                                    For Each item In effects
                                                                        With item
                                                                            AddEnemyEffect(target.Serial, .EffectKind, .Amount, .Turns)
                                                                            message = Calc.AppendLine(message, GameData.Progress.GetEffectName(.EffectKind) & "が" & .Amount & "%になった")
                                                                        End With
                                                                    Next
                                                                End If

                                                            Else
                                                                RemoveActorTurn(True, target.Serial)
                                                            End If

                                                            DrawEnemyStage(g, target.Name)
                                                            DrawAllyStage(g, currentActor)
                                                            DrawMessage(g, message)

                                                            ' The damage number is drawn at the foot of the
                                                            ' right stage before the pause.
                                                            Dim text As String = damage
                                                            Calc.DrawText(g, text, messageFont, New Rectangle(720, 580, 200, 20), Color.White, StringAlignment.Center, StringAlignment.Far)
                                                            damage = text

                                                            Disp.Refresh()
                                                            System.Threading.Thread.Sleep(500)

                                                        End If

                                                    Else
                                                        ' On a miss no damage or status applies, and only
                                                        ' the dodge message is shown.
                                                        message = target.Label & "は避けた"
                                                        DrawEnemyStage(g, target.Name)
                                                        DrawAllyStage(g, currentActor)
                                                        DrawMessage(g, message)
                                                        Disp.Refresh()
                                                        System.Threading.Thread.Sleep(500)
                                                    End If

                                                    ' Redraws the enemy panels after each target so the
                                                    ' health change shows before the next target's
                                                    ' animation.
                                                    DrawEnemySlots(g)
                                                    Disp.Refresh()
                                                    System.Threading.Thread.Sleep(500)
                                                End If
                                            End If
                                        Next

                                        ' Skill 9 adds a fixed follow-up once per use, not per
                                        ' target: the user gets Defense -50 for 10 turns and every
                                        ' living member, the user included, gets Attack +50 for 6
                                        ' turns.
                                        If selectedSkill = 9 Then
                                            AddPlayerEffect(currentActor, EffectKind.Defense, -50, 10)

                                            For l As Integer = 0 To 5
                                                If playerSlots(l) > 0 Then
                                                    Dim buffed As Colony = partyMembers("ID" & playerSlots(l))
                                                    If Not buffed.IsDead Then
                                                        AddPlayerEffect(playerSlots(l), EffectKind.Attack, 50, 6)
                                                    End If
                                                End If
                                            Next

                                            message = "防御が-50%になった" & vbCrLf & "みんなの攻撃が25%になった"
                                            DrawEnemyStage(g, "")
                                            DrawAllyStage(g, currentActor)
                                            DrawMessage(g, message)
                                            Disp.Refresh()
                                            System.Threading.Thread.Sleep(500)
                                        End If

                                    End Using

                                End If
                                ' Runs after the enemy-side or ally-side resolution so defeated
                                ' enemies leave their slots, and the back row moves up if the
                                ' front row was cleared.
                                ArrangeEnemySlots()
                            ElseIf startsCasting Then
                                '再詠唱中断中

                                Dim casting As New TurnEntry()
                                ' A pending cast gets its own queue entry with IsCasting set;
                                ' NextActor advances it by cast speed until it reaches 100, and
                                ' the cast branch then resolves it once and removes it.
                                With casting
                                    .IsCasting = True
                                    .ActorId = current.ActorId
                                    .SkillId = selectedSkill
                                    ' The target is stored as a CrewId or Serial, not a slot
                                    ' index, so the cast can find it later even after rows shift.
                                    If selectedTarget < 6 Then
                                        .TargetId = playerSlots(selectedTarget)
                                    Else
                                        .TargetId = enemySlots(selectedTarget - 6)
                                    End If
                                    .Id = NextTurnId()
                                End With
                                Dim spell As Section12Record = GameData.Index.GetSkill(selectedSkill)
                                turnQueue.Add(casting, "ID" & casting.Id)

                                message = GameData.Progress.GetCrewName(current.ActorId) & "は" & spell.Name & "の準備に入った"

                                Using g As Graphics = Graphics.FromImage(Disp.Image)
                                    DrawAllyStage(g, .ActorId)
                                    DrawEnemyStage(g, "")
                                    DrawMessage(g, message)
                                End Using
                                Disp.Refresh()
                                ' A one-second pause keeps the message on screen, since the loop
                                ' runs the next turn right away.
                                System.Threading.Thread.Sleep(1000)

                            Else
                                '待機
                                Using g As Graphics = Graphics.FromImage(Disp.Image)
                                    ' The wait path covers clicking column 0 on one's own slot and
                                    ' skill choices that lead to neither an action nor a cast.
                                    DrawAllyStage(g, .ActorId)
                                    DrawEnemyStage(g, "")
                                    DrawMessage(g, GameData.Progress.GetCrewName(.ActorId) & "は待機した")
                                End Using
                                Disp.Refresh()
                                System.Threading.Thread.Sleep(1000)
                            End If
                        Else
                            ' Asleep members show the sleep message; other blocked members show
                            ' their reason plus the wait message.
                            Using g As Graphics = Graphics.FromImage(Disp.Image)
                                DrawAllyStage(g, .ActorId)
                                DrawEnemyStage(g, "")
                                If asleep Then
                                    DrawMessage(g, message & vbCrLf & GameData.Progress.GetCrewName(.ActorId) & "は眠っている")
                                Else
                                    DrawMessage(g, message & vbCrLf & GameData.Progress.GetCrewName(.ActorId) & "は待機した")
                                End If

                            End Using
                            Disp.Refresh()
                            System.Threading.Thread.Sleep(1000)
                        End If
                    Else '通常ターン

                        'スキル処理
                        Dim acts As Boolean = False
                        ' acts decides whether the enemy does anything this turn, skillId whether
                        ' it uses its skill, and showsAttack whether an animation and damage
                        ' follow.
                        Dim skillId As Integer = 0
                        Dim showsAttack As Boolean = True

                        Dim foe As Unit = enemies("ID" & current.ActorId)

                        ' Ticks the enemy's effects before any stat is read, as on player turns.
                        TickEnemyEffects(current.ActorId) '1回減らす

                        ' Front-row enemies always act and use their skill only when the random
                        ' number is divisible by 3.
                        If foe.Position < 3 Then
                            acts = True

                            If foe.SkillId > 0 AndAlso Calc.RandomBetween(1, 100) Mod 3 = 0 Then
                                skillId = foe.SkillId
                            End If

                        Else
                            '再詠唱中断中
                            If foe.SkillId > 0 Then '詠唱中
                                ' Back-row enemies act only when their skill has Bonus5 set to 1,
                                ' and then they always use it.
                                Dim enemySkill As ItemRecord = GameData.Index.GetEnemySkill(foe.SkillId)
                                If enemySkill.Bonus5 = 1 Then '再詠唱中断
                                    acts = True
                                    skillId = foe.SkillId

                                End If
                            End If
                        End If


                        If acts Then
                            If skillId = 0 Then
                                '通常攻撃
                                message = foe.Label & "の攻撃"
                                ' A normal attack picks one living member from the front row, or
                                ' from the shifted back row when playerFrontEmpty.
                                targets(PickTarget(False)) = True
                            Else
                                Dim enemySkill As ItemRecord = GameData.Index.GetEnemySkill(foe.SkillId)

                                message = foe.Label & "の" & enemySkill.Title
                                '攻撃対象
                                Select Case enemySkill.TargetRange
                                    ' Single-target skills with Bonus5 0 reach only the front row;
                                    ' with Bonus5 1 they reach any row.
                                    Case 0 '個人
                                        If enemySkill.Bonus5 = 0 Then
                                            targets(PickTarget(False)) = True
                                        Else
                                            targets(PickTarget(True)) = True
                                        End If
                                    Case 1 '全体
                                        For j2 As Integer = 0 To 5
                                            targets(j2) = True
                                        Next
                                    Case 2 '列
                                        ' The row range always flags slots 0 to 2, the row that is
                                        ' shown at the front.
                                        For j2 As Integer = 0 To 2
                                            targets(j2) = True
                                        Next
                                End Select
                                '－－なぜラインで？
                            End If

                        Else '見張りなた待機

                            ' A back-row enemy without a qualifying skill only waits; showsAttack
                            ' stays False, so no animation or damage follows.
                            message = foe.Label & "は待機している"
                            showsAttack = False
                        End If
                        Dim animation As HeaderRecord
                        ' Animation 85 is used for normal attacks and for skills with no EffectId
                        ' of their own.
                        If showsAttack Then
                            If skillId = 0 Then
                                animation = GameData.Index.GetAnimation(85)
                            Else
                                Dim enemySkill As ItemRecord = GameData.Index.GetEnemySkill(skillId)
                                If enemySkill.EffectId = 0 Then
                                    animation = GameData.Index.GetAnimation(85)
                                Else
                                    animation = GameData.Index.GetAnimation(enemySkill.EffectId)
                                End If
                            End If

                            Dim sheet As Size = GameData.Images.GetImageSize(animation.ImageKey) 'エフェクト全体
                            Dim frameWidth As Integer = sheet.Width \ animation.FrameColumns '1回表示するエフェクトの幅
                            Dim frameHeight As Integer = sheet.Height \ animation.FrameRows '縦の幅
                            '－－－－－－－－－－－－－－－－－－－－－－－－－－－
                            Using g As Graphics = Graphics.FromImage(Disp.Image)
                                ' Each flagged, occupied slot with a living member gets its own
                                ' animation on the left stage, its own hit roll and its own
                                ' damage.
                                For i As Integer = 0 To 5
                                    If playerSlots(i) > 0 AndAlso targets(i) Then
                                        Dim target As Colony = partyMembers("ID" & playerSlots(i))
                                        If Not target.IsDead Then
                                            GameData.Books.Play(animation.SoundKey)
                                            Dim sailor As StatBlock = GameData.Progress.GetSailor(playerSlots(i))

                                            For frameRow As Integer = 0 To animation.FrameRows - 1
                                                For frameColumn As Integer = 0 To animation.FrameColumns - 1
                                                    DrawAllyStage(g, sailor.CrewId)
                                                    DrawEnemyStage(g, foe.Name)
                                                    DrawMessage(g, message)

                                                    g.DrawImage(GameData.Images.GetImage(animation.ImageKey), 260 - frameWidth \ 2, 600 - frameHeight, New Rectangle(frameColumn * frameWidth, frameRow * frameHeight, frameWidth, frameHeight), GraphicsUnit.Pixel)
                                                    Disp.Refresh()
                                                    System.Threading.Thread.Sleep(10)
                                                    System.Windows.Forms.Application.DoEvents()
                                                Next
                                            Next

                                            'ダメージ計算
                                            Dim rate As Double
                                            Dim damage, attack, defense, hit As Integer
                                            If skillId = 0 Then '通常攻撃
                                                ' A normal attack uses the enemy's attack times its
                                                ' Attack effects against the member's Guard stat,
                                                ' times the member's Defense effects.
                                                attack = foe(Unit.UnitStat.Attack)

                                                rate = 1 + (GetEnemyEffectTotal(current.ActorId, EffectKind.Attack) / 100)
                                                attack = Fix(attack * rate)

                                                defense = GetStat(playerSlots(i), StatKind.Guard)

                                                rate = 1 + (GetPlayerEffectTotal(playerSlots(i), EffectKind.Defense) / 100)
                                                defense = Fix(defense * rate)

                                                damage = CalcDamage(foe.Level, attack, defense, turn)

                                                ' Normal attacks start at 75 percent to hit, reduced
                                                ' by the member's evasion and then by shield
                                                ' evasion. With evasion 10 and shield 20:
                                                ' Fix(75*0.9) = 67, then Fix(67*0.8) = 53.
                                                hit = 75
                                                rate = 1 - (GetStat(playerSlots(i), StatKind.Evasion) / 100)
                                                hit = Fix(hit * rate)

                                                rate = GetStat(playerSlots(i), StatKind.ShieldEvasion)
                                                If rate > 0 Then
                                                    hit = Fix(hit * (1 - (rate / 100)))
                                                End If

                                            Else 'スキル
                                                Dim enemySkill As ItemRecord = GameData.Index.GetEnemySkill(skillId)

                                                ' Enemy skills scale attack by the attack effect and
                                                ' by Power/10 in one factor before a single Fix.
                                                attack = foe(Unit.UnitStat.Attack)
                                                rate = (1 + (GetEnemyEffectTotal(current.ActorId, EffectKind.Attack) / 100))
                                                rate = rate * (enemySkill.Power / 10)

                                                attack = Fix(attack * rate)

                                                ' Category 0 enemy skills are resisted with Guard,
                                                ' others with magic defense.
                                                If enemySkill.Category > 0 Then
                                                    defense = GetStat(playerSlots(i), StatKind.MagicDefense)
                                                Else
                                                    defense = GetStat(playerSlots(i), StatKind.Guard)
                                                End If

                                                damage = CalcDamage(foe.Level, attack, defense, turn)

                                                ' OwnerHasResistance is consulted per member with
                                                ' the skill's category; a match divides the damage
                                                ' by 3.
                                                If enemySkill.Category > 0 AndAlso GameData.Player.OwnerHasResistance(playerSlots(i), enemySkill.Category) Then
                                                    'メンタルウォーミング

                                                    damage = damage / 3
                                                End If


                                                ' Skill accuracy is taken from the record. Shield
                                                ' evasion applies only when it is above 0, so a
                                                ' skill with Accuracy 0 keeps its sure hit.
                                                hit = enemySkill.Accuracy
                                                rate = GetStat(playerSlots(i), StatKind.ShieldEvasion)
                                                If rate > 0 AndAlso hit > 0 Then
                                                    hit = Fix(hit * (1 - (rate / 100)))
                                                End If
                                            End If

                                            '狙われにくい

                                            If target.CombatTrait = PartyRoster.Trait.Swift Then
                                                ' Swift members are 10 points harder to hit.
                                                hit = hit - 10
                                            End If


                                            If hit >= Calc.RandomBetween(1, 100) OrElse hit = 0 Then
                                                Dim victim As Colony = partyMembers("ID" & playerSlots(i))

                                                ' Only a negative Resistance total reduces damage,
                                                ' capped at 100 percent: a total of -30 gives 30
                                                ' percent less damage. Positive totals change
                                                ' nothing.
                                                Dim resist As Integer = -1 * GetPlayerEffectTotal(playerSlots(i), EffectKind.Resistance)
                                                If resist > 0 Then
                                                    If resist > 100 Then resist = 100
                                                    damage = Fix(damage * (1 - (resist / 100)))
                                                End If


                                                '防御体勢等
                                                If target.CombatTrait = PartyRoster.Trait.Sturdy Then '防御体勢
                                                    ' Sturdy takes 80 percent and Frail 120 percent of
                                                    ' the damage after resistance.
                                                    damage = Fix(damage * 0.8)
                                                ElseIf target.CombatTrait = PartyRoster.Trait.Frail Then
                                                    damage = Fix(damage * 1.2)
                                                End If

                                                victim.TakeDamage(damage)

                                                ' A member knocked down loses their turn entry;
                                                ' their panel disappears when ArrangePlayerSlots
                                                ' runs at the end of this enemy turn.
                                                If target.IsDead Then
                                                    RemoveActorTurn(False, target.CrewId)
                                                End If


                                                DrawAllyStage(g, sailor.CrewId)
                                                DrawEnemyStage(g, foe.Name)

                                                Dim text As String = damage
                                                Calc.DrawText(g, text, messageFont, New Rectangle(160, 580, 200, 20), Color.White, StringAlignment.Center, StringAlignment.Far)
                                                damage = text


                                                '眠ったら目覚める
                                                If sleepFlags(i).GetValue() = 1 Then
                                                    ' Any landed hit wakes the slot's sleeper, even one
                                                    ' brought to 0 by that hit.
                                                    sleepFlags(i).SetValue(0)
                                                    DrawMessage(g, GameData.Progress.GetCrewName(playerSlots(i)) & "は起きた")
                                                End If
                                            Else
                                                ' On a miss nothing changes except the dodge
                                                ' message.
                                                DrawAllyStage(g, sailor.CrewId)
                                                DrawEnemyStage(g, foe.Name)
                                                DrawMessage(g, GameData.Progress.GetCrewName(playerSlots(i)) & "は避けた")
                                            End If

                                            DrawAllySlots(g)
                                            Disp.Refresh()
                                            System.Threading.Thread.Sleep(1000)
                                        End If
                                    End If
                                Next
                                ' Run after the attack loop because members may have died: their
                                ' pending casts are dropped and the enemy health display is
                                ' recomputed.
                                RemoveOrphanedCasts()

                                UpdateAnalysisFlag()
                            End Using

                        Else
                            '待機
                            Using g As Graphics = Graphics.FromImage(Disp.Image)
                                DrawAllyStage(g, 0)
                                DrawEnemyStage(g, foe.Name)
                                DrawMessage(g, message)
                            End Using
                            Disp.Refresh()
                            System.Threading.Thread.Sleep(1000)
                        End If

                        ' Runs after every enemy turn, including a wait, so dead members leave the
                        ' board and the back row can move up.
                        ArrangePlayerSlots()
                    End If


                    ' Only ordinary turns keep their entry; cast entries are removed in their own
                    ' branch instead.
                    ConsumeInitiative(.Id)

                Else '特殊ターン（自分を倒した相手を攻撃 or 対応する特殊ターンを解除するように指示）

                    ' A cast turn resolves the stored skill against its stored target; it has no
                    ' hit roll and no new SP cost.
                    For i As Integer = 0 To 5
                        targets(i) = False
                    Next

                    Dim spell As Section12Record = GameData.Index.GetSkill(.SkillId)
                    Using g As Graphics = Graphics.FromImage(Disp.Image)
                        DrawAllyStage(g, .ActorId)
                        DrawEnemyStage(g, "")
                        DrawMessage(g, "")
                        DrawTurnOrder(g)
                    End Using
                    Disp.Refresh()

                    Dim found As Boolean = False
                    ' Single targets are found by scanning the current slots for the stored id, so
                    ' a target that died and left its slot is not found. Only ranges 0 and 1
                    ' resolve; any other range leaves found False and takes the no-target path.
                    If spell.TargetSide = 2 Then
                        If spell.TargetRange = 0 Then

                            For i As Integer = 0 To 5
                                If enemySlots(i) = .TargetId Then
                                    found = True
                                    targets(i) = True
                                    Exit For
                                End If
                            Next

                        Else
                            If spell.TargetRange = 1 Then '全体
                                found = True
                                For i As Integer = 0 To 5
                                    targets(i) = True
                                Next
                            End If
                        End If
                    ElseIf spell.TargetRange = 0 Then '個人
                        For i As Integer = 0 To 5
                            If playerSlots(i) = .TargetId Then
                                found = True
                                targets(i) = True
                                Exit For
                            End If
                        Next
                    Else
                        If spell.TargetRange = 1 Then '全体
                            found = True
                            For i As Integer = 0 To 5
                                targets(i) = True
                            Next
                        End If
                    End If

                    ' The message shows the caster and spell during the animations; it is cleared
                    ' before the status lines of each enemy target.
                    If found Then
                        Dim animation As HeaderRecord = GameData.Index.GetAnimation(spell.EffectId)
                        message = GameData.Progress.GetCrewName(.ActorId) & "の" & spell.Name

                        Dim sheet As Size = GameData.Images.GetImageSize(animation.ImageKey) 'エフェクト全体
                        Dim frameWidth As Integer = sheet.Width \ animation.FrameColumns '1回表示するエフェクトの幅
                        Dim frameHeight As Integer = sheet.Height \ animation.FrameRows '縦の幅


                        Dim caster As Colony = partyMembers("ID" & .ActorId)

                        If spell.TargetSide = 2 Then

                            Using g As Graphics = Graphics.FromImage(Disp.Image)

                                Dim sailor As StatBlock = GameData.Progress.GetSailor(.ActorId)

                                For l As Integer = 0 To 5
                                    If targets(l) AndAlso enemySlots(l) > 0 Then
                                        Dim target As Unit = enemies("ID" & enemySlots(l))
                                        If target.Health > 0 Then
                                            GameData.Books.Play(animation.SoundKey)

                                            For frameRow As Integer = 0 To animation.FrameRows - 1
                                                For frameColumn As Integer = 0 To animation.FrameColumns - 1
                                                    DrawAllyStage(g, .ActorId)
                                                    DrawEnemyStage(g, target.Name)
                                                    DrawMessage(g, message)

                                                    g.DrawImage(GameData.Images.GetImage(animation.ImageKey), 820 - frameWidth \ 2, 600 - frameHeight, New Rectangle(frameColumn * frameWidth, frameRow * frameHeight, frameWidth, frameHeight), GraphicsUnit.Pixel)
                                                    Disp.Refresh()
                                                    System.Threading.Thread.Sleep(10)
                                                    System.Windows.Forms.Application.DoEvents()
                                                Next
                                            Next

                                            'ダメージ計算
                                            Dim damage, attack, defense As Integer
                                            Dim rate As Double

                                            ' Cast damage always uses MagicPower times Power/10
                                            ' and the same trait multipliers as immediate attacks.
                                            attack = GetStat(.ActorId, StatKind.MagicPower)

                                            attack = Fix(attack * (spell.Power / 10))
                                            Dim allyCount As Integer = 0
                                            If caster.CombatTrait = PartyRoster.Trait.Lonely Then
                                                allyCount = CountAllies(1, currentActor)
                                                If allyCount <= 2 Then
                                                    attack = Fix(attack * (1 - ((4 - allyCount) / 10)))
                                                ElseIf allyCount > 3 Then
                                                    attack = Fix(attack * (1 + ((allyCount - 2) / 10)))
                                                End If
                                            ElseIf caster.CombatTrait = PartyRoster.Trait.LikesMen Then
                                                allyCount = CountAllies(3, currentActor)
                                                If allyCount > 3 Then
                                                    attack = Fix(attack * (1 + ((allyCount - 3) / 10)))
                                                End If
                                            ElseIf caster.CombatTrait = PartyRoster.Trait.LikesWomen Then
                                                allyCount = CountAllies(2, currentActor)
                                                If allyCount > 3 Then
                                                    attack = Fix(attack * (1 + ((allyCount - 3) / 10)))
                                                End If
                                            End If

                                            ' Cast damage is reduced by magic defense times the
                                            ' MagicDefense effect, whereas immediate magic uses
                                            ' the Defense effect.
                                            defense = target(Unit.UnitStat.MagicDefense)

                                            rate = 1 + (GetEnemyEffectTotal(enemySlots(l), EffectKind.MagicDefense) / 100)
                                            defense = Fix(defense * rate)

                                            ' Uses the caster's level and the current turn count,
                                            ' so a long cast time also raises the turn bonus.
                                            damage = CalcDamage(sailor.Level, attack, defense, turn)

                                            ' The same weakness and resisted-element rules as
                                            ' immediate skills, tripling or dividing by 3.
                                            If IsWeakness(.SkillId, target.Cost) Then
                                                damage = damage * 3
                                            End If
                                            If spell.Category = target.ResistedElement Then
                                                damage = damage / 3
                                            End If
                                            message = ""
                                            ' Casts skip the hit roll and always damage every
                                            ' living enemy they target.
                                            target.TakeDamage(damage)

                                            ' A target brought to 0 loses its turn entry at once,
                                            ' and ArrangeEnemySlots clears its slot after the
                                            ' cast.
                                            If target.Health <= 0 Then
                                                RemoveActorTurn(True, target.Serial)
                                            End If

                                            '特殊能力処理
                                            Dim effects As Microsoft.VisualBasic.Collection = CollectStatusEffects(.SkillId, True)

                                            If effects.Count > 0 Then
                                                Dim item As StatsRecord
                                                For Each item In effects
                                                    With item
                                                        AddEnemyEffect(target.Serial, .EffectKind, .Amount, .Turns)
                                                        message = Calc.AppendLine(message, GameData.Progress.GetEffectName(.EffectKind) & "が" & .Amount & "%になった")
                                                    End With
                                                Next
                                            End If

                                            DrawEnemyStage(g, target.Name)
                                            DrawAllyStage(g, .ActorId)
                                            DrawMessage(g, message)

                                            Dim text As String = damage
                                            Calc.DrawText(g, text, messageFont, New Rectangle(720, 580, 200, 20), Color.White, StringAlignment.Center, StringAlignment.Far)
                                            damage = text

                                            DrawEnemySlots(g)
                                            Disp.Refresh()
                                            System.Threading.Thread.Sleep(500)
                                        End If
                                    End If
                                Next
                            End Using
                        Else 'プレイヤーの場合

                            ' The ally side of a cast follows the same heal and status rules as
                            ' immediate ally skills.
                            Using g As Graphics = Graphics.FromImage(Disp.Image)

                                For i As Integer = 0 To 5
                                    If targets(i) AndAlso playerSlots(i) > 0 Then
                                        Dim ally As Colony = partyMembers("ID" & playerSlots(i))
                                        If Not ally.IsDead Then

                                            GameData.Books.Play(animation.SoundKey)

                                            For frameRow As Integer = 0 To animation.FrameRows - 1
                                                For frameColumn As Integer = 0 To animation.FrameColumns - 1
                                                    DrawAllyStage(g, .ActorId)
                                                    DrawTargetAlly(g, playerSlots(i))
                                                    DrawMessage(g, message)

                                                    g.DrawImage(GameData.Images.GetImage(animation.ImageKey), 820 - frameWidth \ 2, 600 - frameHeight, New Rectangle(frameColumn * frameWidth, frameRow * frameHeight, frameWidth, frameHeight), GraphicsUnit.Pixel)
                                                    Disp.Refresh()
                                                    System.Threading.Thread.Sleep(10)
                                                    System.Windows.Forms.Application.DoEvents()
                                                Next
                                            Next

                                            ' Category 5 heals; with no cast time the amount is a
                                            ' percentage of the target's MaxHealth, otherwise of
                                            ' the caster's MagicPower.
                                            If spell.Category = 5 Then
                                                Dim healAmount As Integer
                                                If spell.CastTime = 0 Then '自分のHPＭＡＸ
                                                    Dim healed As Colony = partyMembers("ID" & playerSlots(i))
                                                    healAmount = Fix(healed.MaxHealth * (spell.Power / 100))
                                                Else
                                                    healAmount = Fix(GetStat(.ActorId, StatKind.MagicPower) * (spell.Power / 100))
                                                End If
                                                Dim text As String = healAmount
                                                Calc.DrawText(g, text, messageFont, New Rectangle(720, 580, 200, 20), Color.Aqua, StringAlignment.Center, StringAlignment.Far)

                                                healAmount = text

                                                ally.RestoreHealth(healAmount)

                                                '黒背景
                                                DrawAllySlots(g)
                                                Disp.Refresh()
                                                System.Threading.Thread.Sleep(500)
                                                System.Windows.Forms.Application.DoEvents()
                                            Else

                                                message = ""
                                                Dim effects As Microsoft.VisualBasic.Collection = CollectStatusEffects(.SkillId, False)
                                                If effects.Count > 0 Then
                                                    Dim item As StatsRecord
                                                    For Each item In effects
                                                        With item
                                                            AddPlayerEffect(playerSlots(i), .EffectKind, .Amount, .Turns)

                                                            message = Calc.AppendLine(message, GameData.Progress.GetEffectName(.EffectKind) & "が" & .Amount & "%になった")
                                                        End With
                                                    Next
                                                End If

                                                DrawAllyStage(g, .ActorId)
                                                DrawTargetAlly(g, playerSlots(i))
                                                DrawMessage(g, message)
                                                DrawAllySlots(g)
                                                Disp.Refresh()
                                                System.Threading.Thread.Sleep(500)
                                                System.Windows.Forms.Application.DoEvents()
                                            End If

                                        End If
                                    End If
                                Next
                            End Using
                        End If

                    Else
                        ' When no target is found the spell is lost; the SP spent when it was
                        ' chosen is not returned.
                        message = spell.Name & "を発動しようとしたが、対象がいない"

                        Using g As Graphics = Graphics.FromImage(Disp.Image)
                            DrawAllyStage(g, .ActorId)
                            DrawEnemyStage(g, "")
                            DrawMessage(g, message)
                        End Using
                        Disp.Refresh()
                        System.Threading.Thread.Sleep(1000)
                        System.Windows.Forms.Application.DoEvents()
                    End If

                    ' The cast entry is removed whether or not the spell found a target, so each
                    ' cast fires at most once.
                    RemoveTurn(.Id)
                    ArrangeEnemySlots()
                End If

                ' Common redraw after any action: both slot sets, the turn order and empty stages.
                Using g As Graphics = Graphics.FromImage(Disp.Image)
                    DrawAllySlots(g)
                    DrawEnemySlots(g)
                    DrawTurnOrder(g)

                    DrawAllyStage(g, 0)
                    DrawEnemyStage(g, "")
                End Using
                Disp.Refresh()

                ' The party's defeat is checked first. turn only advances when the battle goes on.
                If AllPlayersDown() Then Exit Do
                If AllEnemiesDefeated() Then Exit Do
                turn = turn + 1
            End With
        Loop
        ' Disabling Disp stops further mouse handling; the picture stays on the form.
        Disp.Enabled = False

        RaiseEvent BattleEnded()
    End Sub

    ''' <summary>
    ''' True when the skill has an effect record of kind 16. Skill id 0 matches only if some record
    ''' has SkillId 0.
    ''' </summary>
    Private Function IsInstantKill(ByVal skillId As Integer) As Boolean
        Dim result As Boolean = False

        Dim records As Microsoft.VisualBasic.Collection = GameData.Index.GetSkillEffects()

        Dim record As StatsRecord
        For Each record In records
            With record
                If .SkillId = skillId Then
                    If .EffectKind = 16 Then '命中重視
                        result = True
                        Exit For
                    End If
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Scans the skill's effect records for kinds 11 to 15 and checks the element against each
    ''' kind's list. It stops at the first record that matches, and returns False if the skill has
    ''' no such record.
    ''' </summary>
    Private Function IsWeakness(ByVal skillId As Integer, ByVal element As Integer) As Boolean
        Dim result As Boolean = False

        Dim records As Microsoft.VisualBasic.Collection = GameData.Index.GetSkillEffects()

        Dim record As StatsRecord
        For Each record In records
            With record
                If .SkillId = skillId Then
                    Select Case .EffectKind
                        Case 11 'チャクラム

                            Select Case element
                                Case 6, 7
                                    '木,土
                                    result = True
                            End Select

                        Case 12, 15 '魔法剣
                            Select Case element
                                Case 2, 5, 6, 7, 8, 9 '火火炎地獄,無,闇神
                                ' Kinds 12 and 15 cover elements 1, 3, 4 and 10; the case above
                                ' lists elements that explicitly give no bonus.
                                Case 1, 3, 4, 10 '水　氷　毒
                                    result = True

                            End Select
                        Case 13 '弓　必殺の矢
                            Select Case element
                                Case 5, 13 '無,変身
                                    result = True
                            End Select
                        Case 14 '　衝撃破
                            Select Case element
                                Case 8, 11 '光,聖
                                    result = True
                            End Select
                    End Select
                    If result Then
                        Exit For
                    End If
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds a new collection of the skill's status records with kind below 10, so kinds 10 and up
    ''' such as 16 are never applied as effects. Ally-side calls take TargetSide 0 and enemy-side
    ''' calls TargetSide 1; the result is empty when nothing matches.
    ''' </summary>
    Private Function CollectStatusEffects(ByVal skillId As Integer, ByVal forEnemy As Boolean) As Microsoft.VisualBasic.Collection
        Dim result As New Microsoft.VisualBasic.Collection

        Dim records As Microsoft.VisualBasic.Collection = GameData.Index.GetSkillEffects()

        Dim record As StatsRecord
        For Each record In records
            With record
                If .SkillId = skillId AndAlso .EffectKind < 10 Then
                    If Not forEnemy AndAlso .TargetSide = 0 Then
                        result.Add(record)
                    ElseIf forEnemy AndAlso .TargetSide = 1 Then
                        result.Add(record)
                    End If
                End If
            End With
        Next
        Return result
    End Function

    '距離を返す　1:敵キャラの中で自分より近い奴　2:自分より近い敵の中で自分以外の奴 3:自分より遠い敵
    Private Function CountAllies(ByVal mode As Integer, ByVal actorId As Integer) As Integer
        ' Counts members in three ways; the callers turn the count into attack multipliers for the
        ' Lonely, LikesMen and LikesWomen traits.
        Dim count As Integer = 0
        Select Case mode
            ' Mode 1 counts every living member, the actor included.
            Case 1

                Dim member As Colony
                For Each member In partyMembers
                    With member
                        If Not .IsDead Then
                            count = count + 1
                        End If
                    End With
                Next
            ' Mode 2 counts living members other than the actor and CrewId 100 whose profile
            ' Gender is 2.
            Case 2
                Dim member As Colony
                For Each member In partyMembers
                    With member
                        If Not .IsDead AndAlso .CrewId <> actorId AndAlso .CrewId <> 100 Then
                            Dim island As IslandRecord = GameData.Index.GetCrewProfile(.CrewId)
                            If island.Gender = 2 Then
                                count = count + 1
                            End If
                        End If
                    End With
                Next
            ' Mode 3 counts living members other than the actor whose profile Gender is 2, and
            ' counts CrewId 100 without looking up a profile.
            Case 3
                Dim member As Colony
                For Each member In partyMembers
                    With member
                        If Not .IsDead AndAlso .CrewId <> actorId Then
                            If .CrewId <> 100 Then
                                Dim island As IslandRecord = GameData.Index.GetCrewProfile(.CrewId)
                                If island.Gender = 2 Then
                                    count = count + 1
                                End If
                            Else
                                count = count + 1
                            End If
                        End If
                    End With
                Next
        End Select

        Return count
    End Function


    '値の取得（回避力、命中力）
    Private Function GetStat(ByVal actorId As Integer, ByVal kind As StatKind) As Integer
        ' Returns one derived stat for a party member from equipment, effect totals and perks;
        ' missing equipment gives a fixed fallback.
        Dim result As Integer = 0
        Dim itemValue As Integer

        Select Case kind
            ' Weapon attack times the Attack effect, or 1 with no weapon.
            Case StatKind.Power
                Dim itemId As Integer = GameData.Player.FindEquippedItemId(actorId, PartyRoster.ResourceKind.Weapon)
                If itemId > 0 Then
                    Dim record As ShipRecord = GameData.Index.GetItem(itemId)
                    itemValue = GameData.Player.ComputeStatValue(record, itemId, EquipmentManager.StatKind.Attack)

                    Dim rate As Double = 1 + (GetPlayerEffectTotal(actorId, EffectKind.Attack) / 100)

                    result = Fix(itemValue * rate)
                Else
                    result = 1
                End If
            ' 2 plus three times the weapon's critical value plus the Critical effect total,
            ' clamped to 0 to 20. Item 4 with bonus 10 gives 24, clamped to 20. Observe adds 5
            ' after the clamp, so the most is 25.
            Case StatKind.Critical
                Dim itemId As Integer = GameData.Player.FindEquippedItemId(actorId, PartyRoster.ResourceKind.Weapon)
                If itemId > 0 Then
                    Dim record As ShipRecord = GameData.Index.GetItem(itemId)
                    itemValue = GameData.Player.ComputeStatValue(record, itemId, EquipmentManager.StatKind.Critical)

                    Dim bonus As Double = GetPlayerEffectTotal(actorId, EffectKind.Critical)

                    result = Fix(2 + (itemValue * 3) + bonus)
                    If result > 20 Then
                        result = 20
                    ElseIf result < 0 Then
                        result = 0
                    End If
                Else
                    result = 0
                End If
                If GameData.Progress.HasPerk(actorId, PartyRoster.CombatPerk.Observe) Then
                    result = result + 5
                End If
            ' Armor and helmet values are summed, 1 with no armor, then scaled by the Defense
            ' effect.
            Case StatKind.Guard
                Dim itemId As Integer = GameData.Player.FindEquippedItemId(actorId, PartyRoster.ResourceKind.Armor)
                If itemId > 0 Then
                    Dim record As ShipRecord = GameData.Index.GetItem(itemId)
                    itemValue = GameData.Player.ComputeStatValue(record, itemId, EquipmentManager.StatKind.Attack)
                    result = itemValue
                Else
                    result = 1
                End If
                itemId = GameData.Player.FindEquippedItemId(actorId, PartyRoster.ResourceKind.Helmet)
                If itemId > 0 Then
                    Dim record As ShipRecord = GameData.Index.GetItem(itemId)
                    itemValue = GameData.Player.ComputeStatValue(record, itemId, EquipmentManager.StatKind.Attack)
                    result = result + itemValue
                End If

                Dim rate As Double = 1 + (GetPlayerEffectTotal(actorId, EffectKind.Defense) / 100)
                result = Fix(result * rate)
            ' Weapon accuracy times the Accuracy effect, or a flat 50 with no weapon.
            Case StatKind.Accuracy
                Dim itemId As Integer = GameData.Player.FindEquippedItemId(actorId, PartyRoster.ResourceKind.Weapon)
                If itemId > 0 Then
                    Dim record As ShipRecord = GameData.Index.GetItem(itemId)
                    itemValue = GameData.Player.ComputeStatValue(record, itemId, EquipmentManager.StatKind.Accuracy)

                    Dim rate As Double = 1 + (GetPlayerEffectTotal(actorId, EffectKind.Accuracy) / 100)

                    result = Fix(itemValue * rate)
                Else
                    result = 50
                End If
            ' Intelligence/5, raised by a category 8 weapon's value as a percentage, then times
            ' 1.25 with MagicBoost. Intelligence 87 gives 17; a value of 20 gives Fix(20.4) = 20;
            ' MagicBoost then gives 25.
            Case StatKind.MagicPower


                Dim sailor As StatBlock = GameData.Progress.GetSailor(actorId)
                result = Fix(sailor.Intelligence / 5)

                Dim itemId As Integer = GameData.Player.FindEquippedItemId(actorId, PartyRoster.ResourceKind.Weapon)
                If itemId > 0 Then
                    Dim record As ShipRecord = GameData.Index.GetItem(itemId)
                    If record.Category = 8 Then '盾　防御力アップ
                        itemValue = GameData.Player.ComputeStatValue(record, itemId, EquipmentManager.StatKind.Attack)
                        result = Fix(result * (1 + (itemValue / 100)))
                    End If
                End If

                If GameData.Progress.HasPerk(actorId, PartyRoster.CombatPerk.MagicBoost) Then
                    result = result * 1.25
                End If

            Case StatKind.MagicDefense


                ' Spirit times the MagicDefense effect.
                Dim sailor As StatBlock = GameData.Progress.GetSailor(actorId)
                result = sailor.Spirit
                Dim rate As Double = 1 + (GetPlayerEffectTotal(actorId, EffectKind.MagicDefense) / 100)
                result = Fix(result * rate)
            ' The shield's value, 0 with no shield, plus 10 with Dodge; callers use it as a
            ' percentage.
            Case StatKind.ShieldEvasion
                Dim itemId As Integer = GameData.Player.FindEquippedItemId(actorId, PartyRoster.ResourceKind.Shield)
                If itemId > 0 Then
                    Dim record As ShipRecord = GameData.Index.GetItem(itemId)
                    result = GameData.Player.ComputeStatValue(record, itemId, EquipmentManager.StatKind.Attack)
                End If
                If GameData.Progress.HasPerk(actorId, PartyRoster.CombatPerk.Dodge) Then
                    result = result + 10
                End If
            ' Only a positive Evasion total counts, plus 10 with Dodge.
            Case StatKind.Evasion
                itemValue = GetPlayerEffectTotal(actorId, EffectKind.Evasion)

                If itemValue > 0 Then
                    result = itemValue
                End If
                If GameData.Progress.HasPerk(actorId, PartyRoster.CombatPerk.Dodge) Then
                    result = result + 10
                End If
            Case Else
                result = 0
        End Select

        Return result
    End Function

    '属性による効果と耐性による効果を計算し、補正を用いて決定する
    Private Function CalcDamage(ByVal level As Integer, ByVal attack As Integer, ByVal defense As Integer, ByVal turn As Integer)

        '補正
        turn = turn / 2
        ' The halved turn count, capped at 128, scales damage by (12+turn)/16, so turn 40 doubles
        ' it. Assigning turn/2 back to an Integer rounds to even, so turn 5 becomes 2.
        If turn > 128 Then
            turn = 128
        End If
        Dim sumFactor As Double
        ' For level 10, attack 50, defense 40 and turn 0: sumFactor 1.875, productFactor
        ' CInt(15.625) = 16, base Fix(80*0.75) = 60, reduced CInt(55.3) = 55, and the range
        ' becomes 52 to 54.
        sumFactor = (level + attack) / 32
        Dim productFactor As Integer = CInt(level * attack / 32)
        Dim baseDamage As Integer = Fix((((sumFactor * productFactor) + attack) * ((12 + turn) / 16)))
        Dim reducedDamage As Integer = CInt(baseDamage * ((512 - defense) / 512))
        Dim lower As Integer = CInt(reducedDamage * 0.9375)

        ' The band runs from about 94 percent of the reduced damage to one below it. When that
        ' inverts, as for reduced 1 giving 1 and 0, the bounds are swapped.
        Dim upper As Integer = reducedDamage - 1
        If lower > upper Then
            Dim swap As Integer = lower
            lower = upper
            upper = swap
        End If
        ' The function declares no return type, so it returns Object; callers assign it to
        ' Integer.
        Dim result As Object = Calc.RandomBetween(lower, upper)
        Return result
    End Function

    ''' <summary>
    ''' Returns the slot index of a randomly chosen living member, using Positions minus 3 when
    ''' playerFrontEmpty so the result lines up with the shifted playerSlots.
    ''' </summary>
    Private Function PickTarget(ByVal anyRow As Boolean) As Integer
        Dim result As Integer = -1
        Dim member As Colony

        Dim count As Integer = 0

        Dim positions(5) As Integer
        For Each member In partyMembers
            With member
                If Not .IsDead Then
                    ' anyRow takes every living member; otherwise only the front row, or the back
                    ' row when the front is empty.
                    If anyRow Then
                        positions(count) = .Position
                        If playerFrontEmpty Then
                            positions(count) = positions(count) - 3
                        End If

                        count = count + 1
                    Else
                        If Not playerFrontEmpty Then
                            If .Position < 3 Then
                                positions(count) = .Position
                                count = count + 1
                            End If
                        Else
                            If .Position > 2 Then
                                positions(count) = .Position - 3

                                count = count + 1
                            End If
                        End If
                    End If

                End If
            End With
        Next

        Dim picked As Integer
        ' The pick is an index into the collected positions; the result stays -1 only if no index
        ' matches.
        If count >= 0 Then
            picked = Calc.RandomBetween(0, count - 1)

            For j As Integer = 0 To 5
                If j = picked Then
                    result = positions(j)
                    Exit For
                End If
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' The Tag gives slot 0 to 11 and column; column 0 yields skill 0. Hiding every arrow and
    ''' clearing waitingForInput lets StartBattle's spin loop resolve the choice.
    ''' </summary>
    Private Sub Arrow_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim box As PictureBox = sender
        Dim tagValue As Integer = box.Tag
        Dim slot As Integer = tagValue \ 3
        Dim column As Integer = tagValue Mod 3
        selectedTarget = slot
        selectedSkill = actorSkills(column)
        For i As Integer = 0 To 17
            allyArrows(i).Visible = False
            enemyArrows(i).Visible = False
        Next
        waitingForInput = False

    End Sub

    ''' <summary>
    ''' Previews a multi-target skill by also showing the same column's arrow on each other slot it
    ''' would cover. Single-target and self skills show nothing extra.
    ''' </summary>
    Private Sub Arrow_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim box As PictureBox = sender
        Dim tagValue As Integer = box.Tag
        Dim slot As Integer = tagValue \ 3
        Dim column As Integer = tagValue Mod 3

        If slot < 6 Then
            If actorSkills(column) > 0 Then
                Dim skill As Section12Record = GameData.Index.GetSkill(actorSkills(column))
                Select Case skill.TargetSide
                    Case 0 '個人
                    Case 1 '味方
                        Select Case skill.TargetRange
                            Case 0 '個人
                            Case 1 '全体
                                For i As Integer = 0 To 5
                                    If i <> slot AndAlso playerSlots(i) > 0 Then
                                        allyArrows(i * 3 + column).Visible = True
                                    End If
                                Next
                            Case 2 '列
                                If actorInFront Then
                                    For i As Integer = 0 To 2
                                        If i <> slot AndAlso playerSlots(i) > 0 Then
                                            allyArrows(i * 3 + column).Visible = True
                                        End If
                                    Next
                                Else
                                    For i As Integer = 3 To 5
                                        If i <> slot AndAlso playerSlots(i) > 0 Then
                                            allyArrows(i * 3 + column).Visible = True
                                        End If
                                    Next
                                End If
                            Case 3 '擬似

                        End Select
                    Case 2 '敵

                End Select
            End If
        Else
            ' Enemy previews show only for enemy-side skills: the whole side, slots 0 to 2 for a
            ' row, or the other slot in the same lane for a pair.
            If actorSkills(column) > 0 Then
                Dim skill As Section12Record = GameData.Index.GetSkill(actorSkills(column))
                If skill.TargetSide = 2 Then
                    Select Case skill.TargetRange
                        Case 0 '個人
                        Case 1 '全体
                            For i As Integer = 0 To 5
                                If i <> slot - 6 AndAlso enemySlots(i) > 0 Then
                                    enemyArrows(i * 3 + column).Visible = True
                                End If
                            Next
                        Case 2 '列
                            For i As Integer = 0 To 2
                                If i <> slot - 6 AndAlso enemySlots(i) > 0 Then
                                    enemyArrows(i * 3 + column).Visible = True
                                End If
                            Next
                        Case 3 '擬似
                            If slot - 6 <= 2 Then
                                If enemySlots(slot - 6 + 3) > 0 Then
                                    enemyArrows((slot - 6 + 3) * 3 + column).Visible = True
                                End If
                            Else
                                If enemySlots(slot - 6 - 3) > 0 Then
                                    enemyArrows((slot - 6 - 3) * 3 + column).Visible = True
                                End If
                            End If
                    End Select
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Hides the same column's arrows on the other occupied slots of the side that Arrow_MouseEnter
    ''' may have shown.
    ''' </summary>
    Private Sub Arrow_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim box As PictureBox = sender
        Dim tagValue As Integer = box.Tag
        Dim slot As Integer = tagValue \ 3
        Dim column As Integer = tagValue Mod 3
        If slot < 6 Then
            For i As Integer = 0 To 5
                If i <> slot AndAlso playerSlots(i) > 0 Then
                    allyArrows(i * 3 + column).Visible = False
                End If
            Next
        Else
            For i As Integer = 0 To 5
                If i <> slot - 6 AndAlso enemySlots(i) > 0 Then
                    enemyArrows(i * 3 + column).Visible = False
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' While input is awaited, finds the panel under the cursor and, when it changes, shows the
    ''' arrows the actor may use there and previews actor and target on the stages.
    ''' </summary>
    Private Sub Disp_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Disp.MouseMove
        If waitingForInput Then
            Dim hovered As Integer = -1

            ' The same 240x66 panel rectangles as DrawAllySlots and DrawEnemySlots; the 14 px gaps
            ' between panels count as no panel.
            For i As Integer = 0 To 5
                Dim slotX As Integer = 300 - (i \ 3) * 260
                Dim slotY As Integer = (i Mod 3) * 80 + 20
                If e.X >= slotX AndAlso e.X < slotX + 240 AndAlso e.Y >= slotY AndAlso e.Y < slotY + 66 Then
                    hovered = i
                    Exit For
                End If
            Next

            If hovered = -1 Then
                For i As Integer = 0 To 5
                    Dim slotX As Integer = 580 + (i \ 3) * 260
                    Dim slotY As Integer = (i Mod 3) * 80 + 20
                    If e.X >= slotX AndAlso e.X < slotX + 240 AndAlso e.Y >= slotY AndAlso e.Y < slotY + 66 Then
                        hovered = 6 + i
                        Exit For
                    End If
                Next
            End If

            If hovered <> hoveredSlot AndAlso hovered >= 0 Then
                For i As Integer = 0 To 17
                    allyArrows(i).Visible = False
                    enemyArrows(i).Visible = False
                Next
                Dim actor As Colony = partyMembers("ID" & currentActor)
                If hovered < 6 Then
                    If playerSlots(hovered) > 0 Then
                        ' The wait arrow appears only over the actor's own slot.
                        If playerSlots(hovered) = currentActor Then
                            allyArrows(hovered * 3).Visible = True
                        End If
                        ' Self skills (side 0) appear only on the actor's own slot, ally skills
                        ' (side 1) on any ally. Both need enough SP.
                        For j As Integer = 1 To 2
                            If actorSkills(j) > 0 Then
                                Dim skill As Section12Record = GameData.Index.GetSkill(actorSkills(j))
                                Dim usable As Boolean = False
                                If skill.TargetSide = 0 Then
                                    If playerSlots(hovered) = currentActor Then
                                        usable = True
                                    End If
                                ElseIf skill.TargetSide = 1 Then
                                    usable = True
                                End If

                                If usable AndAlso actor.Sp >= skill.SpCost Then
                                    allyArrows(hovered * 3 + j).Visible = True
                                End If
                            End If
                        Next

                        Using g As Graphics = Graphics.FromImage(Disp.Image)
                            DrawAllyStage(g, currentActor)
                            DrawTargetAlly(g, playerSlots(hovered))
                            DrawMessage(g, turnMessage)
                        End Using
                        Disp.Refresh()
                    End If
                Else
                    If enemySlots(hovered - 6) > 0 Then
                        ' AndAlso binds tighter than OrElse, so the normal attack shows for a
                        ' front-row actor over front-row enemies, or for a ranged actor over any
                        ' enemy.
                        If actorInFront AndAlso hovered - 6 < 3 OrElse actorRanged Then
                            enemyArrows((hovered - 6) * 3).Visible = True
                        End If

                        For j As Integer = 1 To 2
                            If actorSkills(j) > 0 Then
                                Dim skill As Section12Record = GameData.Index.GetSkill(actorSkills(j))
                                Dim usable As Boolean = False
                                ' Enemy skills with Reach 0 need a front-row actor and a front-row
                                ' target; Reach 1 reaches any enemy. Both need enough SP.
                                If skill.TargetSide = 2 Then
                                    If skill.Reach = 0 Then
                                        If actorInFront AndAlso hovered - 6 < 3 Then
                                            usable = True
                                        End If
                                    ElseIf skill.Reach = 1 Then
                                        usable = True
                                    End If
                                End If
                                If usable AndAlso actor.Sp >= skill.SpCost Then
                                    enemyArrows((hovered - 6) * 3 + j).Visible = True
                                End If
                            End If
                        Next

                        Using g As Graphics = Graphics.FromImage(Disp.Image)
                            DrawAllyStage(g, currentActor)
                            Dim foe As Unit = enemies("ID" & enemySlots(hovered - 6))
                            DrawEnemyStage(g, foe.Name)
                            DrawMessage(g, turnMessage)
                        End Using
                        Disp.Refresh()
                    End If
                End If
                hoveredSlot = hovered
            ElseIf hovered = -1 AndAlso hoveredSlot >= 0 Then

                ' Leaving every panel hides all arrows and clears the right stage once;
                ' hoveredSlot -1 stops this from repeating on later moves.
                For i As Integer = 0 To 17
                    allyArrows(i).Visible = False
                    enemyArrows(i).Visible = False
                Next

                Using g As Graphics = Graphics.FromImage(Disp.Image)
                    DrawAllyStage(g, currentActor)
                    DrawEnemyStage(g, "")
                    DrawMessage(g, turnMessage)
                End Using
                Disp.Refresh()

                hoveredSlot = -1
            End If
        End If
    End Sub


End Class
