''' <summary>
''' Runs a turn-based sea battle on a full-window PictureBox, either against a pirate fleet
''' (StartFleetBattle) or a single sea monster (StartSingleBattle), and reports the result through
''' BattleEnded. A start method builds the opponent from game records, resets the per-battle
''' counters, secretly picks the enemy's next action and draws the opening scene. Each click on one
''' of the four command buttons reaches myButtonClick, which may open a tactic list, settles all of
''' the round's numbers first and only then animates the round through PlayFleetRound or
''' PlayMonsterRound. Ships use action codes 0, 1 and 2 for boarding, gunnery and turning, while a
''' monster uses 0 for diving and 1 for charging. All drawing goes into Disp.Image and is shown with
''' Refresh and DoEvents, and dialogs block by polling the shared myWaiting flag, which cMSG_Closed
''' clears.
''' </summary>
Public Class NavalBattleScreen
    '海戦制御用のクラスです
    Public Delegate Sub BattleEndedHandler(returnMode As Integer, won As Boolean)
    Public Event BattleEnded As BattleEndedHandler

    ''' <summary>
    ''' The single drawing surface for the whole screen. Every frame, panel and message is painted
    ''' into its Image. Because the command buttons are child controls of it, setting Enabled to
    ''' False also blocks the buttons, so it is switched off while a round or a dialog is running.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    ''' <summary>
    ''' Player ship state, taken from the start methods and changed directly as crew, injured crew,
    ''' shots and durability move during rounds.
    ''' </summary>
    Private myPlayer As PlayerStats
    ''' <summary>
    ''' Ship-type record for the player's ship. It supplies the image name prefix, Handling,
    ''' RequiredSkill and MaxDurability used in the hit and evasion rolls.
    ''' </summary>
    Private myShipType As ProfileRecord
    ''' <summary>
    ''' Live state of the pirate opponent. Crew, Durability and Shots are reduced in place, and it
    ''' is only set up by StartFleetBattle.
    ''' </summary>
    Private myEnemyFleet As EnemyFleet
    ''' <summary>
    ''' Ship-type record of the pirate ship. Its SizeClass (1 to 3 in the shown tables) drives
    ''' success rates, evasion factors, intel rank and truce cost.
    ''' </summary>
    Private myEnemyShipType As ProfileRecord
    ''' <summary>
    ''' Fonts for the panel title and cannon line, the smaller panel figures, and the centered round
    ''' messages.
    ''' </summary>
    Private myPersonFont1 As Font = New Font("MS UI Gothic", 14)
    Private myPersonFont2 As Font = New Font("MS UI Gothic", 12)
    Private myInfoFont1 As Font = New Font("MS UI Gothic", 16, FontStyle.Bold)
    ''' <summary>
    ''' Horizontal centre of the enemy or monster sprite. Enemy arcs and the monster's charge are
    ''' measured from it.
    ''' </summary>
    Private Const EnemyX As Integer = 800
    ''' <summary>
    ''' Horizontal centre of the player's ship sprite, where every player arc starts.
    ''' </summary>
    Private Const PlayerX As Integer = 280
    ''' <summary>
    ''' Waterline: resting sprites are drawn with their bottom edge on this y value.
    ''' </summary>
    Private Const BaseY As Integer = 500
    ''' <summary>
    ''' Current monster state. Its HitPoints fall during the battle, while myMonsterRecord keeps the
    ''' starting figures.
    ''' </summary>
    Private myMonster As EnemyShip
    ''' <summary>
    ''' Unchanged monster record. Its HitPoints are the full-health reference for the flee bonus,
    ''' the scatter-bait bonus and the health bar, and its Id scales evasion and intel thresholds.
    ''' </summary>
    Private myMonsterRecord As RecordLine
    ''' <summary>
    ''' Command buttons, where the index equals the action code they send: 0 boarding, 1 gunnery, 2
    ''' turning, 3 tactics. Index 0 is deactivated when there is no crew and index 1 when there are
    ''' no cannons or shots.
    ''' </summary>
    Private myCommandButtons(3) As ActionButton
    ''' <summary>
    ''' Ellipse state for the player's ship animation, rebuilt by the Setup* methods at the start of
    ''' each round.
    ''' </summary>
    Private myShipArc As ArcPath
    Private myEnemyArc As ArcPath
    ''' <summary>
    ''' Motion state for the monster's charge, dive and surfacing. Only Progress, Step, Range and
    ''' the origin are used for it.
    ''' </summary>
    Private myMonsterArc As ArcPath
    ''' <summary>
    ''' One-use flags for tactics: slot 0 is ShortRest and slots 1 to 4 are Smokescreen through
    ''' Decoy (tactic value minus 5). A value of 1 means still usable.
    ''' </summary>
    Private myTacticUses(4) As Counter
    ''' <summary>
    ''' Remaining bait uses: slot 0 is FalseBait and slot 1 is ScatterBait (tactic value minus 10).
    ''' StartSingleBattle sets them to 5 and 3.
    ''' </summary>
    Private myBaitUses(1) As Counter
    ''' <summary>
    ''' Which enemy figures the panel reveals. For fleets, 0, 1 and 2 gate durability, shots and
    ''' crew. For monsters, 0 gates the health bar and 1 gates the hit-point number.
    ''' </summary>
    Private myIntel(2) As Counter
    ''' <summary>
    ''' Count of failed flee or scatter-bait attempts in this battle. At 4 or more, those tactics
    ''' succeed without a roll.
    ''' </summary>
    Private myFleeCount As Counter
    ''' <summary>
    ''' The fleet's planned action for the coming round. It is picked before the player chooses, so
    ''' the strategist hint can describe it and tactics can override it.
    ''' </summary>
    Private myFleetAction As Counter
    ''' <summary>
    ''' The monster's planned action for the coming round: 0 dives, 1 charges.
    ''' </summary>
    Private myMonsterAction As Counter
    ''' <summary>
    ''' The dialog currently open, if any. Its Closed event ends the wait loops in ShowMessage and
    ''' ShowSelect.
    ''' </summary>
    Private WithEvents cMSG As Overlays.ConfirmDialog
    ''' <summary>
    ''' True while a dialog is open. The polling loops spin on it, so only one dialog can be waited
    ''' on at a time.
    ''' </summary>
    Private myWaiting As Boolean = False
    ''' <summary>
    ''' Opaque value from the caller, returned in BattleEnded. In monster battles, modes 1 and 2
    ''' also choose which player losses count as defeat.
    ''' </summary>
    Private myReturnMode As Integer
    ''' <summary>
    ''' Chooses between the fleet and monster branches in myButtonClick, GetTacticList and
    ''' GetSuccessRate.
    ''' </summary>
    Private myIsFleetBattle As Boolean

    ''' <summary>
    ''' Tactic ids start at 1 and run in this order. The order matters because GetTacticList loops
    ''' over value ranges, the ids are stored as the selection key in the list rows, and the use
    ''' arrays are indexed by value minus 5 or minus 10.
    ''' </summary>
    Private Enum Tactic
        Flee = 1
        Taunt
        PowerStrike
        Truce
        ShortRest
        Smokescreen
        FalseSurrender
        FalseBombardment
        Decoy
        FalseBait
        ScatterBait
        Intimidate
    End Enum

    ''' <summary>
    ''' Elliptical path state for one sprite. The sprite is drawn at (OriginX + Position.X, OriginY
    ''' + Position.Y) as its centre, while Progress sweeps from -Range to +Range and back, with Step
    ''' added or subtracted per frame.
    ''' </summary>
    Private Structure ArcPath
        Dim Position As Point
        ''' <summary>
        ''' Position at the first drawn frame. (0, 0) means not yet recorded, and a later return to
        ''' this point parks the sprite there.
        ''' </summary>
        Dim PreviousPosition As Point
        ''' <summary>
        ''' Radians from Math.Atan2 of the current position, turned into a compass suffix for the
        ''' sprite image name.
        ''' </summary>
        Dim Angle As Double
        Dim OriginX As Integer
        Dim OriginY As Integer
        ''' <summary>
        ''' False makes Progress grow each frame and True makes it shrink. Player arcs start False
        ''' and move right, and enemy arcs start True and move left.
        ''' </summary>
        Dim IsMovingForward As Boolean
        ''' <summary>
        ''' Selects the lower or upper half of the ellipse. It flips whenever the computed height
        ''' reaches 0 at either end of the sweep.
        ''' </summary>
        Dim IsReversed As Boolean
        Dim Progress As Integer
        Dim Range As Integer
        ''' <summary>
        ''' Vertical semi-axis of the ellipse, in pixels. The horizontal semi-axis is Range.
        ''' </summary>
        Dim ArcHeight As Integer
        Dim [Step] As Integer
    End Structure

    ''' <summary>
    ''' Maps a tactic to the display name used in the tactic list and in the success or failure
    ''' message. Values outside the enum give an empty string.
    ''' </summary>
    Private Function GetTacticName(kind As Tactic) As String
        Dim name As String = ""
        Select Case kind
            Case Tactic.Flee : name = "逃走"
            Case Tactic.Taunt : name = "挑発"
            Case Tactic.PowerStrike : name = "強撃"
            Case Tactic.Truce : name = "停戦交渉"
            Case Tactic.ShortRest : name = "束の間の休憩"
            Case Tactic.Smokescreen : name = "煙幕"
            Case Tactic.FalseSurrender : name = "偽りの白旗"
            Case Tactic.FalseBombardment : name = "偽りの砲撃"
            Case Tactic.Decoy : name = "おとり作戦"
            Case Tactic.FalseBait : name = "疑似餌"
            Case Tactic.ScatterBait : name = "撒き餌"
            Case Tactic.Intimidate : name = "威嚇"
            Case Else : name = ""
        End Select
        Return name
    End Function

    ''' <summary>
    ''' Fills the two out-parameters with the success and failure effect texts shown in the tactic
    ''' list. For the tactics that cannot fail, the failure text is a fixed no-failure note.
    ''' </summary>
    Private Sub GetTacticDescription(kind As Tactic, ByRef success As String, ByRef failure As String)
        Select Case kind
            Case Tactic.Flee
                success = "戦闘から離脱する"
                failure = "自分たちは旋回、敵は白兵"
            Case Tactic.Taunt
                success = "自分たちは旋回、敵は砲撃"
                failure = "自分たちは旋回、敵は白兵"
            Case Tactic.PowerStrike
                success = "両者白兵"
                failure = "自分たちは白兵、敵は砲撃"
            Case Tactic.Truce
                success = "お金を払って戦闘から離脱"
                failure = "お金を奪われる"
            Case Tactic.ShortRest
                success = "船員の怪我が回復する"
                failure = "失敗しない"
            Case Tactic.Smokescreen
                success = "戦闘から必ず離脱する"
                failure = "失敗しない"
            Case Tactic.FalseSurrender
                success = "自分たちは砲撃、敵は白兵"
                failure = "失敗しない"
            Case Tactic.FalseBombardment
                success = "自分たちは白兵、敵は旋回"
                failure = "失敗しない"
            Case Tactic.Decoy
                success = "自分たちは旋回、敵は砲撃"
                failure = "失敗しない"
            Case Tactic.FalseBait
                success = "自分たちは砲撃、敵は突撃"
                failure = "自分たちは砲撃、敵は潜る"
            Case Tactic.ScatterBait
                success = "戦闘から離脱する"
                failure = "自分たちは旋回、敵は突撃"
            Case Tactic.Intimidate
                success = "自分たちは白兵、敵は潜る"
                failure = "自分たちは白兵、敵は突撃"
        End Select
    End Sub

    ''' <summary>
    ''' Builds the rows for the tactic selection dialog. Flee is offered first in both battle kinds.
    ''' Each further row is added only when its requirements hold: roles filled, ship rooms present,
    ''' uses left and resources such as crew, shots or money. Cell 6 carries the tactic id that
    ''' ShowSelect returns as the key.
    ''' </summary>
    Private Function GetTacticList() As ArrayList
        Dim item As Row
        Dim list As ArrayList = New ArrayList
        ' The Flee row leaves the limit and both effect texts blank, but shows its current success
        ' rate.
        item = New Row(6)
        With item
            .SetCell(0, CStr(0)) : .SetCell(1, GetTacticName(Tactic.Flee)) : .SetCell(2, "") : .SetCell(3, CStr(GetSuccessRate(Tactic.Flee))) : .SetCell(4, "") : .SetCell(5, "") : .SetCell(6, CStr(1))
        End With
        list.Add(item)

        ' rate and limit persist across loop iterations. Every branch that sets available to True
        ' also sets them first, so a row never shows a previous tactic's figures.
        Dim rate As Integer
        Dim limit As String
        limit = ""
        rate = 0
        Dim desc(1) As String
        ' Fleet battles offer tactic ids 2 to 9 (Taunt through Decoy). Monster battles offer
        ' ShortRest and ids 10 to 12 (FalseBait through Intimidate).
        If myIsFleetBattle = True Then
            Dim i As Integer
            Dim available As Boolean
            For i = Tactic.Taunt To Tactic.Decoy
                available = False
                Select Case i
                    Case Tactic.Taunt, Tactic.PowerStrike, Tactic.Truce
                        ' The three negotiation tactics need a strategist: the role holder name
                        ' must differ from the "なし" placeholder. Each is unlimited in uses, and
                        ' its rate comes from GetSuccessRate.
                        If GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Strategist) <> "なし" Then
                            If i = Tactic.PowerStrike Then
                                ' PowerStrike forces a boarding exchange, so it requires crew.
                                ' Truce requires some money, because even a failed truce takes a
                                ' share of it.
                                If myPlayer.Crew > 0 Then available = True
                            ElseIf i = Tactic.Truce Then
                                If GameData.Text.Money > 0 Then available = True
                            Else
                                available = True
                            End If
                            rate = GetSuccessRate(CType(i, Tactic))
                            limit = "無制限"
                        End If
                    Case Tactic.ShortRest
                        ' ShortRest needs an infirmary, a doctor, an unused slot 0 and at least
                        ' one injured crew member. Without injured crew it has nothing to heal.
                        If myPlayer.HasInfirmary = True AndAlso GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Doctor) <> "なし" Then
                            ' For ShortRest, i - 5 is slot 0, the same slot that myButtonClick
                            ' clears after use.
                            If myTacticUses(i - 5).GetValue = 1 Then
                                If myPlayer.InjuredCrew > 0 Then
                                    available = True
                                    limit = "1"
                                    rate = 100
                                End If
                            End If
                        End If
                    ' The workshop tactics always succeed and can each be used once per battle.
                    ' Their slots 1 to 4 are i - 5.
                    Case Tactic.Smokescreen, Tactic.FalseSurrender, Tactic.FalseBombardment, Tactic.Decoy
                        If myPlayer.HasWorkshop Then
                            If myTacticUses(i - 5).GetValue = 1 Then
                                ' FalseSurrender turns into a gunnery round, so it needs shots.
                                ' FalseBombardment turns into a boarding round, so it needs crew.
                                If i = Tactic.FalseSurrender Then
                                    If myPlayer.Shots > 0 Then
                                        available = True
                                    End If
                                ElseIf i = Tactic.FalseBombardment Then
                                    If myPlayer.Crew > 0 Then
                                        available = True
                                    End If
                                Else
                                    available = True
                                End If
                                limit = "1"
                                rate = 100
                            End If
                        End If
                End Select
                If available = True Then
                    ' desc is reused for every row. GetTacticDescription overwrites both entries
                    ' for each tactic in the enum, so nothing carries over.
                    Call GetTacticDescription(CType(i, Tactic), desc(0), desc(1))
                    item = New Row(6)
                    With item
                        ' Row layout: 0 is a fixed "0", 1 the name, 2 the use limit, 3 the success
                        ' percentage, 4 and 5 the success and failure effects, and 6 the tactic id
                        ' used as the selection key.
                        .SetCell(0, CStr(0)) : .SetCell(1, GetTacticName(CType(i, Tactic))) : .SetCell(2, limit) : .SetCell(3, CStr(rate)) : .SetCell(4, desc(0)) : .SetCell(5, desc(1)) : .SetCell(6, CStr(i))
                    End With
                    list.Add(item)
                End If
            Next i
        Else
            ' Same ShortRest requirements as in fleet battles, applied once here because ShortRest
            ' sits outside the monster loop range.
            If myPlayer.HasInfirmary = True AndAlso GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Doctor) <> "なし" Then
                If myTacticUses(0).GetValue = 1 Then
                    If myPlayer.InjuredCrew > 0 Then
                        limit = "1"
                        rate = 100
                        Call GetTacticDescription(Tactic.ShortRest, desc(0), desc(1))
                        item = New Row(6)
                        With item
                            .SetCell(0, CStr(0)) : .SetCell(1, GetTacticName(Tactic.ShortRest)) : .SetCell(2, limit) : .SetCell(3, CStr(rate)) : .SetCell(4, desc(0)) : .SetCell(5, desc(1)) : .SetCell(6, CStr(Tactic.ShortRest))
                        End With
                        list.Add(item)
                    End If
                End If
            End If
            Dim i As Integer
            Dim available As Boolean
            For i = Tactic.FalseBait To Tactic.Intimidate
                available = False
                Select Case i
                    Case Tactic.FalseBait
                        ' i - 10 maps FalseBait to bait slot 0. The limit column shows the
                        ' remaining uses, for example "5" at the start of a battle.
                        If myPlayer.HasWorkshop AndAlso myBaitUses(i - 10).GetValue > 0 Then
                            ' FalseBait turns into a gunnery round, so it is listed only while
                            ' shots remain. Its rate and limit are still set before that check.
                            If i = Tactic.FalseBait AndAlso myPlayer.Shots > 0 Then
                                available = True
                            End If
                            rate = GetSuccessRate(CType(i, Tactic))
                            limit = CStr(myBaitUses(i - 10).GetValue)
                        End If
                    Case Tactic.ScatterBait
                        ' ScatterBait needs a galley and uses bait slot 1, which starts at 3.
                        If myPlayer.HasGalley AndAlso myBaitUses(i - 10).GetValue > 0 Then
                            available = True
                            rate = GetSuccessRate(CType(i, Tactic))
                            limit = CStr(myBaitUses(i - 10).GetValue)
                        End If
                    Case Tactic.Intimidate
                        ' Intimidate turns into a boarding round, so it needs crew and a workshop.
                        ' It has no use limit.
                        If myPlayer.HasWorkshop AndAlso myPlayer.Crew > 0 Then
                            available = True
                        End If
                        rate = GetSuccessRate(CType(i, Tactic))
                        limit = "無制限"
                End Select
                If available = True Then
                    Call GetTacticDescription(CType(i, Tactic), desc(0), desc(1))
                    item = New Row(6)
                    With item
                        .SetCell(0, CStr(0)) : .SetCell(1, GetTacticName(CType(i, Tactic))) : .SetCell(2, limit) : .SetCell(3, CStr(rate)) : .SetCell(4, desc(0)) : .SetCell(5, desc(1)) : .SetCell(6, CStr(i))
                    End With
                    list.Add(item)
                End If
            Next i
        End If
        Return list
    End Function

    ''' <summary>
    ''' The price demanded for a truce, rolled fresh each time the tactic is chosen. Example:
    ''' SizeClass 2 gives RandomBetween(4, 8), say 6, so 30000; durability 50 adds 50000 and crew 30
    ''' adds 3000, for 83000.
    ''' </summary>
    Private Function GetTruceCost() As Integer
        Dim retv As Integer
        retv = 5000 * Calc.RandomBetween(CInt(myEnemyShipType.SizeClass ^ 2), CInt(myEnemyShipType.SizeClass ^ 3)) + myEnemyFleet.Durability * 1000 + myEnemyFleet.Crew * 100
        Return retv
    End Function

    ''' <summary>
    ''' Percent chance that a tactic succeeds. Each rated tactic has a base value, then adds 5, 10,
    ''' 20, 30 or 45 depending on which bracket the strategist score falls into for the opponent's
    ''' size class. Flee and ScatterBait against monsters also get a damage bonus, and the total is
    ''' capped at 100.
    ''' </summary>
    Private Function GetSuccessRate(kind As Tactic) As Integer
        Dim retv As Integer = 100
        ' The strategist bonus is divided by 5 (integer division) before the brackets are applied.
        ' A bonus of 400 gives a score of 80.
        Dim strategistScore As Integer = GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) \ 5
        Select Case kind
            Case Tactic.Flee
                retv = 20
                ' Example for a fleet flee: SizeClass 2 with a score of 80 falls in "<= 100", so
                ' the rate is 20 + 10 = 30. A size class outside 1 to 3 adds no bonus and leaves
                ' 20.
                If myIsFleetBattle = True Then
                    Select Case myEnemyShipType.SizeClass
                        Case 1
                            Select Case strategistScore
                                Case Is <= 20 : retv = retv + 5
                                Case Is <= 50 : retv = retv + 10
                                Case Is <= 100 : retv = retv + 20
                                Case Is <= 200 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                        Case 2
                            Select Case strategistScore
                                Case Is <= 50 : retv = retv + 5
                                Case Is <= 100 : retv = retv + 10
                                Case Is <= 200 : retv = retv + 20
                                Case Is <= 350 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                        Case 3
                            Select Case strategistScore
                                Case Is <= 100 : retv = retv + 5
                                Case Is <= 200 : retv = retv + 10
                                Case Is <= 350 : retv = retv + 20
                                Case Is <= 600 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                    End Select
                Else
                    ' Monster brackets cover size classes 1 to 5. Larger monsters need a higher
                    ' score for the same bonus: "<= 50" earns +5 against class 3 but +10 against
                    ' class 2.
                    Select Case myMonster.SizeClass
                        Case 1
                            Select Case strategistScore
                                Case Is <= 10 : retv = retv + 5
                                Case Is <= 30 : retv = retv + 10
                                Case Is <= 75 : retv = retv + 20
                                Case Is <= 125 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                        Case 2
                            Select Case strategistScore
                                Case Is <= 20 : retv = retv + 5
                                Case Is <= 50 : retv = retv + 10
                                Case Is <= 100 : retv = retv + 20
                                Case Is <= 200 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                        Case 3
                            Select Case strategistScore
                                Case Is <= 50 : retv = retv + 5
                                Case Is <= 100 : retv = retv + 10
                                Case Is <= 200 : retv = retv + 20
                                Case Is <= 350 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                        Case 4
                            Select Case strategistScore
                                Case Is <= 100 : retv = retv + 5
                                Case Is <= 200 : retv = retv + 10
                                Case Is <= 350 : retv = retv + 20
                                Case Is <= 600 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                        Case 5
                            Select Case strategistScore
                                Case Is <= 150 : retv = retv + 5
                                Case Is <= 250 : retv = retv + 10
                                Case Is <= 450 : retv = retv + 20
                                Case Is <= 750 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                    End Select
                    ' Extra flee chance once the monster has taken damage, based on its remaining
                    ' share of full hit points. Example: 40 of 120 HP gives a ratio of about 0.33,
                    ' which is at most 0.5, so +30. An untouched monster gets no bonus.
                    If myMonsterRecord.HitPoints > myMonster.HitPoints Then
                        Dim ratio As Double
                        ratio = myMonster.HitPoints / myMonsterRecord.HitPoints
                        If ratio <= 0.5 Then
                            retv = retv + 30
                        ElseIf ratio <= 0.7 Then
                            retv = retv + 20
                        ElseIf ratio <= 0.85 Then
                            retv = retv + 10
                        Else
                            retv = retv + 5
                        End If
                    End If
                End If
            ' Taunt starts at 40 and is judged against the pirate ship's size class, with brackets
            ' about a third wider than Flee's.
            Case Tactic.Taunt
                retv = 40
                Select Case myEnemyShipType.SizeClass
                    Case 1
                        Select Case strategistScore
                            Case Is <= 35 : retv = retv + 5
                            Case Is <= 70 : retv = retv + 10
                            Case Is <= 125 : retv = retv + 20
                            Case Is <= 250 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 2
                        Select Case strategistScore
                            Case Is <= 70 : retv = retv + 5
                            Case Is <= 125 : retv = retv + 10
                            Case Is <= 250 : retv = retv + 20
                            Case Is <= 400 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 3
                        Select Case strategistScore
                            Case Is <= 125 : retv = retv + 5
                            Case Is <= 250 : retv = retv + 10
                            Case Is <= 400 : retv = retv + 20
                            Case Is <= 700 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                End Select
            ' PowerStrike starts at 30, with its own bracket limits per ship size.
            Case Tactic.PowerStrike
                retv = 30
                Select Case myEnemyShipType.SizeClass
                    Case 1
                        Select Case strategistScore
                            Case Is <= 30 : retv = retv + 5
                            Case Is <= 65 : retv = retv + 10
                            Case Is <= 115 : retv = retv + 20
                            Case Is <= 220 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 2
                        Select Case strategistScore
                            Case Is <= 65 : retv = retv + 5
                            Case Is <= 115 : retv = retv + 10
                            Case Is <= 220 : retv = retv + 20
                            Case Is <= 375 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 3
                        Select Case strategistScore
                            Case Is <= 115 : retv = retv + 5
                            Case Is <= 220 : retv = retv + 10
                            Case Is <= 375 : retv = retv + 20
                            Case Is <= 650 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                End Select
            ' Truce starts at 50, the highest base among the fleet negotiation tactics.
            Case Tactic.Truce
                retv = 50
                Select Case myEnemyShipType.SizeClass
                    Case 1
                        Select Case strategistScore
                            Case Is <= 25 : retv = retv + 5
                            Case Is <= 55 : retv = retv + 10
                            Case Is <= 110 : retv = retv + 20
                            Case Is <= 210 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 2
                        Select Case strategistScore
                            Case Is <= 55 : retv = retv + 5
                            Case Is <= 110 : retv = retv + 10
                            Case Is <= 210 : retv = retv + 20
                            Case Is <= 360 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 3
                        Select Case strategistScore
                            Case Is <= 110 : retv = retv + 5
                            Case Is <= 210 : retv = retv + 10
                            Case Is <= 360 : retv = retv + 20
                            Case Is <= 625 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                End Select
            ' The ship-room tactics bypass the rolls: each one reports 100.
            Case Tactic.ShortRest
                retv = 100
            Case Tactic.Smokescreen
                retv = 100
            Case Tactic.FalseSurrender
                retv = 100
            Case Tactic.FalseBombardment
                retv = 100
            Case Tactic.Decoy
                retv = 100
            Case Tactic.FalseBait
                ' FalseBait starts at 65 and uses the same monster brackets as Flee. Example:
                ' class 3 with a score of 120 falls in "<= 200", so 65 + 20 = 85.
                retv = 65
                Select Case myMonster.SizeClass
                    Case 1
                        Select Case strategistScore
                            Case Is <= 10 : retv = retv + 5
                            Case Is <= 30 : retv = retv + 10
                            Case Is <= 75 : retv = retv + 20
                            Case Is <= 125 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 2
                        Select Case strategistScore
                            Case Is <= 20 : retv = retv + 5
                            Case Is <= 50 : retv = retv + 10
                            Case Is <= 100 : retv = retv + 20
                            Case Is <= 200 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 3
                        Select Case strategistScore
                            Case Is <= 50 : retv = retv + 5
                            Case Is <= 100 : retv = retv + 10
                            Case Is <= 200 : retv = retv + 20
                            Case Is <= 350 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 4
                        Select Case strategistScore
                            Case Is <= 100 : retv = retv + 5
                            Case Is <= 200 : retv = retv + 10
                            Case Is <= 350 : retv = retv + 20
                            Case Is <= 600 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 5
                        Select Case strategistScore
                            Case Is <= 150 : retv = retv + 5
                            Case Is <= 250 : retv = retv + 10
                            Case Is <= 450 : retv = retv + 20
                            Case Is <= 750 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                End Select
            ' ScatterBait starts at 40. After the size bracket it also gets the damage bonus
            ' below, because it works as a monster escape.
            Case Tactic.ScatterBait
                retv = 40
                Select Case myMonster.SizeClass
                    Case 1
                        Select Case strategistScore
                            Case Is <= 10 : retv = retv + 5
                            Case Is <= 30 : retv = retv + 10
                            Case Is <= 75 : retv = retv + 20
                            Case Is <= 125 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 2
                        Select Case strategistScore
                            Case Is <= 20 : retv = retv + 5
                            Case Is <= 50 : retv = retv + 10
                            Case Is <= 100 : retv = retv + 20
                            Case Is <= 200 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 3
                        Select Case strategistScore
                            Case Is <= 50 : retv = retv + 5
                            Case Is <= 100 : retv = retv + 10
                            Case Is <= 200 : retv = retv + 20
                            Case Is <= 350 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 4
                        Select Case strategistScore
                            Case Is <= 100 : retv = retv + 5
                            Case Is <= 200 : retv = retv + 10
                            Case Is <= 350 : retv = retv + 20
                            Case Is <= 600 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 5
                        Select Case strategistScore
                            Case Is <= 150 : retv = retv + 5
                            Case Is <= 250 : retv = retv + 10
                            Case Is <= 450 : retv = retv + 20
                            Case Is <= 750 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                End Select
                ' Example: class 3 and a score of 120 give 40 + 20 = 60. At 60% health the "<=
                ' 0.7" band adds 20, for 80.
                If myMonsterRecord.HitPoints > myMonster.HitPoints Then
                    Dim ratio As Double
                    ratio = myMonster.HitPoints / myMonsterRecord.HitPoints
                    If ratio <= 0.5 Then
                        retv = retv + 30
                    ElseIf ratio <= 0.7 Then
                        retv = retv + 20
                    ElseIf ratio <= 0.85 Then
                        retv = retv + 10
                    Else
                        retv = retv + 5
                    End If
                End If
            ' Intimidate starts at 50 with the same monster brackets.
            Case Tactic.Intimidate
                retv = 50
                Select Case myMonster.SizeClass
                    Case 1
                        Select Case strategistScore
                            Case Is <= 10 : retv = retv + 5
                            Case Is <= 30 : retv = retv + 10
                            Case Is <= 75 : retv = retv + 20
                            Case Is <= 125 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 2
                        Select Case strategistScore
                            Case Is <= 20 : retv = retv + 5
                            Case Is <= 50 : retv = retv + 10
                            Case Is <= 100 : retv = retv + 20
                            Case Is <= 200 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 3
                        Select Case strategistScore
                            Case Is <= 50 : retv = retv + 5
                            Case Is <= 100 : retv = retv + 10
                            Case Is <= 200 : retv = retv + 20
                            Case Is <= 350 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 4
                        Select Case strategistScore
                            Case Is <= 100 : retv = retv + 5
                            Case Is <= 200 : retv = retv + 10
                            Case Is <= 350 : retv = retv + 20
                            Case Is <= 600 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 5
                        Select Case strategistScore
                            Case Is <= 150 : retv = retv + 5
                            Case Is <= 250 : retv = retv + 10
                            Case Is <= 450 : retv = retv + 20
                            Case Is <= 750 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                End Select
        End Select
        ' Bracket plus damage bonuses can exceed 100 (for example 65 + 45 for FalseBait), so the
        ' result is clamped before being used as a percentage.
        If retv > 100 Then retv = 100
        Return retv
    End Function

    ''' <summary>
    ''' Converts an arc angle to the compass suffix of the player ship image. Select Case checks in
    ''' order, so exactly 10 or -10 degrees takes the earlier band: 10 gives 東 and -10 gives 西.
    ''' Values beyond ±170, including 180, fall through to 南.
    ''' </summary>
    Private Function GetShipDirection(angle As Double) As String
        Dim degree As Double = angle * 180 / Math.PI
        Select Case degree
            Case 10 To 170 : Return "東"
            Case -170 To -10 : Return "西"
            Case -10 To 10 : Return "北"
            Case Else : Return "南"
        End Select
    End Function
    ''' <summary>
    ''' Same bands as GetShipDirection with east and west swapped, so the enemy sprite faces the
    ''' opposite way for the same angle.
    ''' </summary>
    Private Function GetEnemyDirection(angle As Double) As String
        Dim degree As Double = angle * 180 / Math.PI
        Select Case degree
            Case 10 To 170 : Return "西"
            Case -170 To -10 : Return "東"
            Case -10 To 10 : Return "北"
            Case Else : Return "南"
        End Select
    End Function

    ''' <summary>
    ''' Prepares a turning loop: an ellipse 180 wide and 80 high, traced in 10-pixel steps. That is
    ''' 180 * 4 \ 10 = 72 frames for a full circuit.
    ''' </summary>
    Private Sub SetupShipTurn()
        Dim shipSize As Size
        shipSize = GameData.Images.GetImageSize(myShipType.Name & "東")
        myShipArc.IsMovingForward = False : myShipArc.IsReversed = False : myShipArc.Angle = 0
        myShipArc.Progress = 40 : myShipArc.PreviousPosition.X = 0 : myShipArc.PreviousPosition.Y = 0 : myShipArc.Range = 180 : myShipArc.ArcHeight = 80
        ' The origin is offset by the starting Progress, so the first drawn x is OriginX +
        ' Progress = PlayerX and the ship starts where it rests.
        myShipArc.OriginX = PlayerX - myShipArc.Progress
        ' With Progress 40 on a 180 by 80 ellipse, the first height is 80 * sqrt(180² - 40²) / 180
        ' = 78. The sprite centre then sits 2 pixels above BaseY - Height / 2, close to its
        ' resting spot.
        myShipArc.OriginY = BaseY - myShipArc.ArcHeight - shipSize.Height \ 2
        myShipArc.Step = 10
    End Sub
    ''' <summary>
    ''' Enemy turning loop. It mirrors SetupShipTurn: Progress starts at -40 and falls, so the enemy
    ''' sweeps leftwards from EnemyX.
    ''' </summary>
    Private Sub SetupEnemyTurn()
        Dim shipSize As Size
        shipSize = GameData.Images.GetImageSize(myEnemyShipType.Name & "東")
        myEnemyArc.IsMovingForward = True : myEnemyArc.IsReversed = False : myEnemyArc.Angle = 0
        myEnemyArc.Progress = -40 : myEnemyArc.PreviousPosition.X = 0 : myEnemyArc.PreviousPosition.Y = 0 : myEnemyArc.Range = 180 : myEnemyArc.ArcHeight = 80
        myEnemyArc.OriginX = EnemyX - myEnemyArc.Progress
        myEnemyArc.OriginY = BaseY - myEnemyArc.ArcHeight - shipSize.Height \ 2
        myEnemyArc.Step = 10
    End Sub
    ''' <summary>
    ''' Boarding lunge: a wide, flat ellipse, 300 by 40, in 30-pixel steps, which is 40 frames.
    ''' Progress starts at -120 and rises by 30, reaching exactly +300 after 14 frames. The start
    ''' must differ from ±Range by a multiple of Step, or Progress would overshoot Range and the
    ''' square root would get a negative argument.
    ''' </summary>
    Private Sub SetupShipBoarding()
        Dim shipSize As Size
        shipSize = GameData.Images.GetImageSize(myShipType.Name & "東")
        myShipArc.IsMovingForward = False : myShipArc.IsReversed = False : myShipArc.Angle = 0
        myShipArc.Progress = -120 : myShipArc.PreviousPosition.X = 0 : myShipArc.PreviousPosition.Y = 0 : myShipArc.Range = 300 : myShipArc.ArcHeight = 40
        myShipArc.OriginX = PlayerX - myShipArc.Progress
        myShipArc.OriginY = BaseY - myShipArc.ArcHeight - shipSize.Height \ 2
        myShipArc.Step = 30
    End Sub
    ''' <summary>
    ''' Enemy boarding lunge. It starts at +120 and falls by 30 per frame to exactly -300, so it
    ''' heads toward the player's side.
    ''' </summary>
    Private Sub SetupEnemyBoarding()
        Dim shipSize As Size
        shipSize = GameData.Images.GetImageSize(myEnemyShipType.Name & "東")
        myEnemyArc.IsMovingForward = True : myEnemyArc.IsReversed = False : myEnemyArc.Angle = 0
        myEnemyArc.Progress = 120 : myEnemyArc.PreviousPosition.X = 0 : myEnemyArc.PreviousPosition.Y = 0 : myEnemyArc.Range = 300 : myEnemyArc.ArcHeight = 40
        myEnemyArc.OriginX = EnemyX - myEnemyArc.Progress
        myEnemyArc.OriginY = BaseY - myEnemyArc.ArcHeight - shipSize.Height \ 2
        myEnemyArc.Step = 30
    End Sub
    ''' <summary>
    ''' Gunnery bob: a narrow 60 by 100 ellipse from Progress 0, where the height equals ArcHeight.
    ''' That puts the sprite exactly on its resting waterline, and 60 * 4 \ 10 = 24 frames form the
    ''' loop.
    ''' </summary>
    Private Sub SetupShipGunnery()
        Dim shipSize As Size
        shipSize = GameData.Images.GetImageSize(myShipType.Name & "東")
        myShipArc.IsMovingForward = False : myShipArc.IsReversed = False : myShipArc.Angle = 0
        myShipArc.Progress = 0 : myShipArc.PreviousPosition.X = 0 : myShipArc.PreviousPosition.Y = 0 : myShipArc.Range = 60 : myShipArc.ArcHeight = 100
        myShipArc.OriginX = PlayerX - myShipArc.Progress
        myShipArc.OriginY = BaseY - myShipArc.ArcHeight - shipSize.Height \ 2
        myShipArc.Step = 10
    End Sub
    Private Sub SetupEnemyGunnery()
        Dim shipSize As Size
        shipSize = GameData.Images.GetImageSize(myEnemyShipType.Name & "東")
        myEnemyArc.IsMovingForward = True : myEnemyArc.IsReversed = False : myEnemyArc.Angle = 0
        myEnemyArc.Progress = 0 : myEnemyArc.PreviousPosition.X = 0 : myEnemyArc.PreviousPosition.Y = 0 : myEnemyArc.Range = 60 : myEnemyArc.ArcHeight = 100
        myEnemyArc.OriginX = EnemyX - myEnemyArc.Progress
        myEnemyArc.OriginY = BaseY - myEnemyArc.ArcHeight - shipSize.Height \ 2
        myEnemyArc.Step = 10
    End Sub
    ''' <summary>
    ''' Straight charge: Range 360 in steps of 30 from the monster's home at EnemyX. OriginY centres
    ''' the sprite so that its bottom is on BaseY.
    ''' </summary>
    Private Sub SetupMonsterCharge()
        Dim monsterSize As Size
        monsterSize = GameData.Images.GetImageSize(myMonster.Name)
        myMonsterArc.Step = 30 : myMonsterArc.Progress = 0 : myMonsterArc.IsMovingForward = False : myMonsterArc.PreviousPosition.X = 0 : myMonsterArc.PreviousPosition.Y = 0
        myMonsterArc.Range = 360 : myMonsterArc.OriginX = EnemyX : myMonsterArc.OriginY = BaseY - monsterSize.Height \ 2
    End Sub
    ''' <summary>
    ''' A dive does not move horizontally. Step and Range are zero and only the origin matters, so
    ''' DrawMonsterDive sinks the sprite in place.
    ''' </summary>
    Private Sub SetupMonsterDive()
        Dim monsterSize As Size
        monsterSize = GameData.Images.GetImageSize(myMonster.Name)
        myMonsterArc.Step = 0 : myMonsterArc.Progress = 0 : myMonsterArc.IsMovingForward = False : myMonsterArc.PreviousPosition.X = 0 : myMonsterArc.PreviousPosition.Y = 0
        myMonsterArc.Range = 0 : myMonsterArc.OriginX = EnemyX : myMonsterArc.OriginY = BaseY - monsterSize.Height \ 2
    End Sub

    ''' <summary>
    ''' Damage dealt by the player's guns in one volley. A base hit of RandomBetween(Power \ 2,
    ''' Power), at least 1, is followed by one roll for each cannon that has a shot. Each roll that
    ''' beats the evasion roll adds more damage, and a powder room raises the top of that added
    ''' damage to 1.5 times Power.
    ''' </summary>
    Private Function GetShipGunDamage() As Integer
        Dim retv As Integer
        Dim Damage As Integer
        Dim shots As Integer
        Damage = 0
        shots = 0
        Dim gunnerSkill As Integer
        Dim cannon As Territory
        cannon = GameData.Index.GetCannon(myPlayer.CannonId)
        ' A Power of 1 gives RandomBetween(0, 1), which can be 0. The next line lifts that to 1,
        ' so a volley always does some damage.
        Damage = Calc.RandomBetween(cannon.Power \ 2, cannon.Power)
        If Damage = 0 Then Damage = 1
        ' Shots fired this volley are the smaller of cannons and remaining shots. For example, 4
        ' cannons with 2 shots left gives 2 rolls.
        If myPlayer.Cannons > myPlayer.Shots Then
            shots = myPlayer.Shots
        Else
            shots = myPlayer.Cannons
        End If
        gunnerSkill = GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Gunner)
        ' Evasion is the enemy ship's Handling times the player ship's RequiredSkill. Example:
        ' Handling 3 and RequiredSkill 10 give 30, so the dodge roll is RandomBetween(6, 45).
        Dim evasion As Integer = myEnemyShipType.Handling * myShipType.RequiredSkill

        Dim i As Integer
        For i = 1 To shots
            ' A gunner bonus of 50 rolls RandomBetween(10, 50) against that dodge roll. Each shot
            ' hits when its roll is at least as high.
            If Calc.RandomBetween(gunnerSkill \ 5, gunnerSkill) >= Calc.RandomBetween(evasion \ 5, CInt(evasion * 1.5)) Then
                If myPlayer.HasPowderRoom = True Then
                    Damage = Damage + Calc.RandomBetween(2, CInt(Fix(cannon.Power * 1.5)))
                Else
                    Damage = Damage + Calc.RandomBetween(1, cannon.Power)
                End If
            End If
        Next i
        retv = Damage
        Return retv
    End Function
    ''' <summary>
    ''' Enemy volley damage. It follows the same shape as GetShipGunDamage, but uses the fleet's
    ''' GunnerySkill and never gets the powder-room bonus.
    ''' </summary>
    Private Function GetEnemyGunDamage() As Integer
        Dim retv As Integer
        Dim Damage As Integer
        Dim shots As Integer
        Damage = 0
        shots = 0
        Dim gunnerSkill As Integer
        Dim cannon As Territory
        cannon = GameData.Index.GetCannon(myEnemyFleet.CannonId)
        Damage = Calc.RandomBetween(cannon.Power \ 2, cannon.Power)
        If Damage = 0 Then Damage = 1

        If myEnemyFleet.Shots < myEnemyFleet.Cannons Then
            shots = myEnemyFleet.Shots
        Else
            shots = myEnemyFleet.Cannons
        End If
        gunnerSkill = myEnemyFleet.GunnerySkill
        ' Player evasion is the player ship's Handling times the enemy ship type's RequiredSkill.
        Dim evasion As Integer = myShipType.Handling * myEnemyShipType.RequiredSkill

        Dim i As Integer
        For i = 1 To shots
            If Calc.RandomBetween(gunnerSkill \ 5, gunnerSkill) >= Calc.RandomBetween(evasion \ 5, CInt(evasion * 1.5)) Then
                Damage = Damage + Calc.RandomBetween(1, cannon.Power)
            End If
        Next i
        retv = Damage
        Return retv
    End Function
    ''' <summary>
    ''' Injuries the player's boarders inflict on the enemy. Each crew member has a 10 × ratio
    ''' percent chance to injure one enemy, the result is at least 1, and it never exceeds the
    ''' enemy's remaining crew.
    ''' </summary>
    Private Function GetEnemyCrewLoss() As Integer
        Dim retv As Integer
        Dim Damage As Integer
        Damage = 0
        ' The ratio of swordsman bonus to enemy boarding skill is clamped to [0.3, 3], so the
        ' per-crew chance stays between 3% and 30%. Example: 60 / 40 = 1.5 gives 15%, so 40 crew
        ' injure about 6. A zero skill with a positive numerator gives infinity under Double
        ' division, which the clamp reduces to 3.
        Dim boardingRatio As Double = GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Swordsman) / myEnemyFleet.BoardingSkill
        If boardingRatio > 3 Then
            boardingRatio = 3
        ElseIf boardingRatio < 0.3 Then
            boardingRatio = 0.3
        End If

        Damage = 0
        Dim i As Integer
        For i = 1 To myPlayer.Crew
            If Calc.RandomBetween(1, 100) <= 10 * boardingRatio Then
                Damage = Damage + 1
            End If
        Next i
        ' With zero crew the loop does not run, yet the minimum of 1 still applies. The cap keeps
        ' enemy crew from going below zero.
        If Damage = 0 Then
            Damage = 1
        ElseIf Damage > myEnemyFleet.Crew Then
            Damage = myEnemyFleet.Crew
        End If
        retv = Damage
        Return retv
    End Function
    ''' <summary>
    ''' Mirror of GetEnemyCrewLoss for injuries the enemy inflicts on the player, capped at the
    ''' player's current crew, so Crew never drops below zero from this.
    ''' </summary>
    Private Function GetShipCrewLoss() As Integer
        Dim retv As Integer
        Dim Damage As Integer
        Damage = 0

        ' The ratio is inverted compared with GetEnemyCrewLoss: enemy boarding skill over the
        ' player's swordsman bonus, clamped the same way.
        Dim boardingRatio As Double = myEnemyFleet.BoardingSkill / GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Swordsman)
        If boardingRatio > 3 Then
            boardingRatio = 3
        ElseIf boardingRatio < 0.3 Then
            boardingRatio = 0.3
        End If

        Damage = 0
        Dim i As Integer
        For i = 1 To myEnemyFleet.Crew
            If Calc.RandomBetween(1, 100) <= 10 * boardingRatio Then
                Damage = Damage + 1
            End If
        Next i
        If Damage = 0 Then
            Damage = 1
        ElseIf Damage > myPlayer.Crew Then
            Damage = myPlayer.Crew
        End If
        retv = Damage
        Return retv
    End Function

    ''' <summary>
    ''' Plays one fleet round. It first sets up both arcs to size the animation, then resolves the
    ''' whole exchange for the action pair and builds the result text. Only after that does it run
    ''' the frame loop, showing the text once the player's animation finishes its pass. Ammunition
    ''' is deducted afterwards and the panels are redrawn.
    ''' </summary>
    Private Sub PlayFleetRound(myAction As Integer, enemyAction As Integer)
        Dim amount As Integer
        Dim msg As String = ""
        Select Case myAction
            Case 0
                SetupShipBoarding()
            Case 1
                SetupShipGunnery()
            Case 2
                SetupShipTurn()
        End Select
        ' A full ellipse circuit needs Range * 4 \ Step frames. Gunnery adds 7 frames for the
        ' shell flight. Example: turning gives 72, boarding 40 and gunnery 24 + 7 = 31.
        Dim shipFrames As Integer = myShipArc.Range * 4 \ myShipArc.Step
        If myAction = 1 Then shipFrames = shipFrames + 7

        Select Case enemyAction
            Case 0
                SetupEnemyBoarding()
            Case 1
                SetupEnemyGunnery()
            Case 2
                SetupEnemyTurn()
        End Select
        Dim enemyFrames As Integer = myEnemyArc.Range * 4 \ myEnemyArc.Step
        If enemyAction = 1 Then enemyFrames = enemyFrames + 7

        ' The loop runs for the longer of the two animations, so the shorter side keeps redrawing
        ' at its parked spot until the other finishes.
        Dim frames As Integer = 0
        If enemyFrames >= shipFrames Then
            frames = enemyFrames
        ElseIf shipFrames > enemyFrames Then
            frames = shipFrames
        End If

        Select Case myAction
            Case 0
                Select Case enemyAction
                    Case 0
                        ' When both sides board, the side with the higher boarding skill strikes
                        ' first; a tie favours the player. The second side strikes back only if it
                        ' still has crew.
                        If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Swordsman) >= myEnemyFleet.BoardingSkill Then
                            amount = GetEnemyCrewLoss()
                            myEnemyFleet.Crew = myEnemyFleet.Crew - amount
                            msg = myEnemyFleet.Name & "の" & CStr(amount) & "人が怪我しました"
                            If myEnemyFleet.Crew > 0 Then
                                amount = GetShipCrewLoss()
                                myPlayer.Crew = myPlayer.Crew - amount
                                myPlayer.InjuredCrew = myPlayer.InjuredCrew + amount
                                msg = msg & vbCrLf & myPlayer.ShipName & "の" & CStr(amount) & "人が怪我しました"
                            End If
                        Else
                            amount = GetShipCrewLoss()
                            myPlayer.Crew = myPlayer.Crew - amount
                            myPlayer.InjuredCrew = myPlayer.InjuredCrew + amount
                            msg = myPlayer.ShipName & "の" & CStr(amount) & "人が怪我しました"
                            If myPlayer.Crew > 0 Then
                                amount = GetEnemyCrewLoss()
                                myEnemyFleet.Crew = myEnemyFleet.Crew - amount
                                msg = msg & vbCrLf & myEnemyFleet.Name & "の" & CStr(amount) & "人が怪我しました"
                            End If
                        End If
                    Case 1
                        ' Enemy gunnery can be forced by Taunt or Decoy even when the fleet has no
                        ' shots, so ammunition is checked here instead of assuming it.
                        If myEnemyFleet.Shots > 0 Then
                            amount = GetEnemyGunDamage()
                            myPlayer.Durability = myPlayer.Durability - amount
                            msg = myPlayer.ShipName & "の船体に" & CStr(amount) & "のダメージ"
                        Else
                            msg = myEnemyFleet.Name & "は砲弾がない"
                        End If
                    Case 2
                        ' Boarding a turning enemy: the helmsman bonus / 10 × the player's
                        ' Handling sets the player's approach roll. The enemy escapes if its
                        ' Handling times a random factor beats that roll, and the factors grow
                        ' with size class. A class outside 1 to 3 never escapes.
                        Dim maneuver As Integer = CInt(Fix(GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) / 10 * myShipType.Handling))
                        Dim evaded As Boolean = False
                        Select Case myEnemyShipType.SizeClass
                            Case 1
                                If Calc.RandomBetween(maneuver \ 3, maneuver) < myEnemyShipType.Handling * Calc.RandomBetween(2, 4) Then evaded = True
                            Case 2
                                If Calc.RandomBetween(maneuver \ 3, maneuver) < myEnemyShipType.Handling * Calc.RandomBetween(3, 7) Then evaded = True
                            Case 3
                                If Calc.RandomBetween(maneuver \ 3, maneuver) < myEnemyShipType.Handling * Calc.RandomBetween(5, 12) Then evaded = True
                        End Select
                        If evaded = False Then
                            amount = GetEnemyCrewLoss()
                            myEnemyFleet.Crew = myEnemyFleet.Crew - amount
                            msg = myEnemyFleet.Name & "の船員" & CStr(amount) & "人が怪我しました"
                        Else
                            msg = myPlayer.ShipName & "の攻撃は避けられた"
                        End If
                End Select

            Case 1
                Select Case enemyAction
                    Case 0
                        amount = GetShipGunDamage()
                        myEnemyFleet.Durability = myEnemyFleet.Durability - amount
                        msg = myEnemyFleet.Name & "の船体に" & CStr(amount) & "のダメージ"
                    Case 1
                        Dim cannon As Territory
                        cannon = GameData.Index.GetCannon(myPlayer.CannonId)
                        ' In a gunnery duel the ship whose cannon has the higher Power fires
                        ' first; a tie favours the player. The second volley comes only if the
                        ' first did not sink the target and the target can still fire.
                        If cannon.Power >= myEnemyFleet.CannonPower Then
                            amount = GetShipGunDamage()
                            myEnemyFleet.Durability = myEnemyFleet.Durability - amount
                            msg = myEnemyFleet.Name & "の船体に" & CStr(amount) & "のダメージ"
                            If myEnemyFleet.Durability > 0 AndAlso myEnemyFleet.Shots > 0 Then
                                amount = GetEnemyGunDamage()
                                myPlayer.Durability = myPlayer.Durability - amount
                                msg = msg & vbCrLf & myPlayer.ShipName & "の船体に" & CStr(amount) & "のダメージ"
                            ElseIf myEnemyFleet.Shots <= 0 AndAlso myEnemyFleet.Durability > 0 Then
                                msg = msg & vbCrLf & myEnemyFleet.Name & "は砲弾がない"
                            End If
                        Else
                            If myEnemyFleet.Shots > 0 Then
                                amount = GetEnemyGunDamage()
                                myPlayer.Durability = myPlayer.Durability - amount
                                msg = myPlayer.ShipName & "の船体に" & CStr(amount) & "のダメージ"
                            Else
                                msg = myEnemyFleet.Name & "は砲弾がない"
                            End If
                            ' When the enemy fires first, the player answers only if the ship
                            ' still has crew and is still afloat.
                            If myPlayer.Crew > 0 AndAlso myPlayer.Durability > 0 Then
                                amount = GetShipGunDamage()
                                myEnemyFleet.Durability = myEnemyFleet.Durability - amount
                                msg = msg & vbCrLf & myEnemyFleet.Name & "の船体に" & CStr(amount) & "のダメージ"
                            End If
                        End If
                    Case 2
                        ' Gunnery against a turning enemy never hits.
                        msg = myEnemyFleet.Name & "に当たらなかった"
                End Select

            Case 2
                Select Case enemyAction
                    Case 0
                        ' The player evades an enemy boarding while turning. The divisor is 15
                        ' instead of the 10 used when the player boards, and the enemy factors are
                        ' larger. Example: helmsman 150 and Handling 4 give 40, so the roll is 13
                        ' to 40 against Handling × 10 to 25 for a class 2 enemy.
                        Dim maneuver As Integer = CInt(Fix(GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) / 15 * myShipType.Handling))
                        Dim evaded As Boolean = False
                        Select Case myEnemyShipType.SizeClass
                            Case 1
                                If Calc.RandomBetween(maneuver \ 3, maneuver) >= myEnemyShipType.Handling * Calc.RandomBetween(2, 10) Then evaded = True
                            Case 2
                                If Calc.RandomBetween(maneuver \ 3, maneuver) >= myEnemyShipType.Handling * Calc.RandomBetween(10, 25) Then evaded = True
                            Case 3
                                If Calc.RandomBetween(maneuver \ 3, maneuver) >= myEnemyShipType.Handling * Calc.RandomBetween(15, 40) Then evaded = True
                        End Select

                        If evaded = False Then
                            amount = GetShipCrewLoss()
                            myPlayer.Crew = myPlayer.Crew - amount
                            myPlayer.InjuredCrew = myPlayer.InjuredCrew + amount
                            msg = myPlayer.ShipName & "の船員" & CStr(amount) & "人が怪我した"
                        Else
                            msg = myPlayer.ShipName & "は攻撃を避けた"
                        End If
                    Case 1
                        ' Turning always dodges enemy gunnery.
                        msg = myPlayer.ShipName & "は避けた"
                    Case 2
                        msg = "お互いに旋回した"
                End Select
        End Select

        Dim over As Boolean = False
        ' Frames are drawn straight into Disp.Image. Each one first restores the sea strip from y
        ' 200 to 630, so previous sprites and shells are wiped.
        Using g = Graphics.FromImage(Disp.Image)
            Dim i As Integer
            For i = 1 To frames
                g.DrawImage(GameData.Images.GetImage("海背景"), 0, 200, New Rectangle(0, 200, 1120, 430), GraphicsUnit.Pixel)
                Select Case myAction
                    Case 0
                        DrawShipArc(g, i)
                        ' The clash sound plays at the lunge's midpoint, frame Range \ Step (300 \
                        ' 30 = 10). It is skipped when the enemy fires, because no clash happens
                        ' then.
                        If i = myShipArc.Range \ myShipArc.Step AndAlso enemyAction <> 1 Then
                            GameData.Books.Play("白兵") '//白兵音
                        End If
                        ' Boarding and turning finish their visible pass after Range * 2 \ Step
                        ' frames (20 for boarding, 36 for turning). From then on the result text
                        ' is drawn on every frame.
                        If i >= myShipArc.Range * 2 \ myShipArc.Step Then over = True
                    Case 1
                        ' Gunnery frames: the ship bobs for Range \ Step = 6 frames, then holds
                        ' still while a shell flies. The flight is straight and 55 pixels per
                        ' frame when both sides fire (frames 7 to 12), or 40 across and 15 down
                        ' per frame against a non-firing enemy (frames 7 to 10). After that the
                        ' result appears and the bob resumes.
                        If i <= myShipArc.Range \ myShipArc.Step Then
                            DrawShipArc(g, i)
                        ElseIf enemyAction = 1 AndAlso i < myShipArc.Range \ myShipArc.Step + 7 Then
                            If i = myShipArc.Range \ myShipArc.Step + 1 Then
                                GameData.Books.Play("発射") '//発射音
                            End If
                            DrawShipArc(g, i, False)
                            Dim shotA As Point
                            ' The offset multiplier is (frame - 6 + 1), so on frame 7 the shell is
                            ' already 2 × 55 = 110 pixels ahead of the ship.
                            shotA.X = myShipArc.OriginX + myShipArc.Position.X + (i - myShipArc.Range \ myShipArc.Step + 1) * 55
                            shotA.Y = myShipArc.OriginY + myShipArc.Position.Y
                            g.DrawImage(GameData.Images.GetImage("砲弾1"), shotA.X, shotA.Y, New Rectangle(0, 0, 10, 10), GraphicsUnit.Pixel)
                        ElseIf i < myShipArc.Range \ myShipArc.Step + 5 Then
                            If i = myShipArc.Range \ myShipArc.Step + 1 Then
                                GameData.Books.Play("発射") '//発射音
                            End If
                            DrawShipArc(g, i, False)
                            Dim shotC As Point
                            shotC.X = myShipArc.OriginX + myShipArc.Position.X + (i - myShipArc.Range \ myShipArc.Step + 1) * 40
                            shotC.Y = myShipArc.OriginY + myShipArc.Position.Y + (i - myShipArc.Range \ myShipArc.Step + 1) * 15
                            g.DrawImage(GameData.Images.GetImage("砲弾1"), shotC.X, shotC.Y, New Rectangle(0, 0, 10, 10), GraphicsUnit.Pixel)
                        Else
                            over = True
                            DrawShipArc(g, i)
                        End If
                    Case 2
                        DrawShipArc(g, i)
                        If i >= myShipArc.Range * 2 \ myShipArc.Step Then over = True
                End Select
                Select Case enemyAction
                    Case 0
                        DrawEnemyArc(g, i)
                        ' The enemy's boarding sound plays only against a turning player. When the
                        ' player also boards, the player's branch has already played it.
                        If myAction = 2 AndAlso i = myEnemyArc.Range \ myEnemyArc.Step Then
                            GameData.Books.Play("白兵") '//白兵音
                        End If
                    Case 1
                        If i <= myEnemyArc.Range \ myEnemyArc.Step Then
                            DrawEnemyArc(g, i)
                        ElseIf myAction = 1 AndAlso i < myEnemyArc.Range \ myEnemyArc.Step + 7 Then
                            If i = myEnemyArc.Range \ myEnemyArc.Step + 1 Then
                                GameData.Books.Play("発射") '//発射音
                            End If
                            DrawEnemyArc(g, i, False)
                            Dim shotB As Point
                            shotB.X = myEnemyArc.OriginX + myEnemyArc.Position.X - (i - myEnemyArc.Range \ myEnemyArc.Step + 1) * 55
                            shotB.Y = myEnemyArc.OriginY + myEnemyArc.Position.Y
                            ' With no shots the enemy still goes through the firing pose, but no
                            ' shell is drawn.
                            If myEnemyFleet.Shots > 0 Then
                                g.DrawImage(GameData.Images.GetImage("砲弾1"), shotB.X, shotB.Y, New Rectangle(0, 0, 10, 10), GraphicsUnit.Pixel)
                            End If
                        ElseIf i < myEnemyArc.Range \ myEnemyArc.Step + 5 Then
                            If i = myEnemyArc.Range \ myEnemyArc.Step + 1 Then
                                GameData.Books.Play("発射") '//発射音
                            End If
                            DrawEnemyArc(g, i, False)
                            Dim shotD As Point
                            shotD.X = myEnemyArc.OriginX + myEnemyArc.Position.X - (i - myEnemyArc.Range \ myEnemyArc.Step + 1) * 40
                            shotD.Y = myEnemyArc.OriginY + myEnemyArc.Position.Y + (i - myEnemyArc.Range \ myEnemyArc.Step + 1) * 15
                            If myEnemyFleet.Shots > 0 Then
                                g.DrawImage(GameData.Images.GetImage("砲弾1"), shotD.X, shotD.Y, New Rectangle(0, 0, 10, 10), GraphicsUnit.Pixel)
                            End If
                        Else
                            DrawEnemyArc(g, i)
                        End If
                    Case 2
                        DrawEnemyArc(g, i)
                End Select
                If over Then DrawMessage(g, msg)

                ' Each frame is shown for about 50 ms. DoEvents keeps the window painting, while
                ' the disabled Disp keeps the buttons inert.
                Disp.Refresh()
                System.Threading.Thread.Sleep(50)
                Application.DoEvents()
            Next i

            ' Gunnery uses up Cannons shots once the animation ends. The gunnery button is
            ' deactivated once none remain, and the boarding button once the crew is gone.
            If myAction = 1 Then
                myPlayer.Shots = myPlayer.Shots - myPlayer.Cannons
                If myPlayer.Shots <= 0 Then myCommandButtons(1).Active = False
            End If

            If myPlayer.Crew = 0 Then
                myCommandButtons(0).Active = False
            End If

            ' The enemy's ammunition drops whenever it takes the gunnery action, including when a
            ' tactic forced it.
            If enemyAction = 1 Then
                myEnemyFleet.Shots = myEnemyFleet.Shots - myEnemyFleet.Cannons
            End If
            ' The closing frame resets both sprites to their resting poses and refreshes both info
            ' panels with the changed numbers.
            g.DrawImage(GameData.Images.GetImage("海背景"), 0, 200, New Rectangle(0, 200, 1120, 430), GraphicsUnit.Pixel)
            DrawShip(g)
            DrawEnemyShip(g)
            DrawShipInfo(g)
            DrawEnemyShipInfo(g)
            Disp.Refresh()
            System.Threading.Thread.Sleep(30)
            Application.DoEvents()
        End Using
    End Sub

    ''' <summary>
    ''' Draws the enemy at its current point on the ellipse and, when advance is True, moves
    ''' Progress one Step. Progress turns around at ±Range, and the lower or upper half of the
    ''' ellipse is chosen by IsReversed. advance is False during firing frames, so the ship holds
    ''' position while the shell flies.
    ''' </summary>
    Private Sub DrawEnemyArc(ByRef g As Graphics, frame As Integer, Optional advance As Boolean = True)
        Dim height As Integer
        ' Ellipse equation: height = ArcHeight × sqrt(Range² − Progress²) / Range. Example: Range
        ' 300, ArcHeight 40 and Progress 180 give 40 × 240 / 300 = 32.
        height = CInt(Fix(myEnemyArc.ArcHeight * Math.Sqrt(Math.Pow(myEnemyArc.Range, 2) - Math.Pow(myEnemyArc.Progress, 2)) / myEnemyArc.Range))
        myEnemyArc.Position.X = myEnemyArc.Progress : myEnemyArc.Position.Y = height
        ' Height reaches 0 only at the two ends of the sweep. Flipping there sends the sprite back
        ' along the other half of the ellipse instead of retracing the same half.
        If height = 0 Then myEnemyArc.IsReversed = Not myEnemyArc.IsReversed
        If myEnemyArc.IsReversed = True Then myEnemyArc.Position.Y = -myEnemyArc.Position.Y
        myEnemyArc.Angle = Math.Atan2(myEnemyArc.Position.Y, myEnemyArc.Position.X)

        Dim imageName As String = myEnemyShipType.Name & GetEnemyDirection(myEnemyArc.Angle)
        Dim imageSize As Size
        imageSize = GameData.Images.GetImageSize(imageName)
        ' The first drawn position is stored below. Once a full circuit brings the sprite back to
        ' exactly that point, it is redrawn there and Progress stops advancing, so the sprite
        ' stays parked for the rest of the round.
        If myEnemyArc.PreviousPosition.X = myEnemyArc.Position.X AndAlso myEnemyArc.PreviousPosition.Y = myEnemyArc.Position.Y Then
            g.DrawImage(GameData.Images.GetImage(imageName), myEnemyArc.OriginX + myEnemyArc.PreviousPosition.X - imageSize.Width \ 2, myEnemyArc.OriginY + myEnemyArc.PreviousPosition.Y - imageSize.Height \ 2, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
            Exit Sub
        End If
        g.DrawImage(GameData.Images.GetImage(imageName), myEnemyArc.OriginX + myEnemyArc.Position.X - imageSize.Width \ 2, myEnemyArc.OriginY + myEnemyArc.Position.Y - imageSize.Height \ 2, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
        ' (0, 0) serves as the "not yet recorded" mark for PreviousPosition, so only the first
        ' frame of a round stores it.
        If myEnemyArc.PreviousPosition.X = 0 AndAlso myEnemyArc.PreviousPosition.Y = 0 Then myEnemyArc.PreviousPosition = myEnemyArc.Position

        If advance = True Then
            If myEnemyArc.IsMovingForward = False Then
                myEnemyArc.Progress = myEnemyArc.Progress + myEnemyArc.Step
                If myEnemyArc.Progress >= myEnemyArc.Range Then myEnemyArc.IsMovingForward = True
            Else
                myEnemyArc.Progress = myEnemyArc.Progress - myEnemyArc.Step
                If myEnemyArc.Progress <= -myEnemyArc.Range Then myEnemyArc.IsMovingForward = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Plays one round against the monster. It mirrors PlayFleetRound: the numbers are resolved
    ''' first, then the player's arc and the monster's charge or dive are animated together. Monster
    ''' damage uses the crew-versus-evasion rolls below, and monster attacks cost both hull and
    ''' crew.
    ''' </summary>
    Private Sub PlayMonsterRound(myAction As Integer, enemyAction As Integer)
        Dim monsterFrames As Integer
        Dim bonusStep As Integer
        Dim crew As Integer
        Dim amount As Integer
        Dim boardingRatio As Double
        Dim frames As Integer
        Dim msg As String = ""
        Dim i As Integer
        Select Case myAction
            Case 0
                SetupShipBoarding()
            Case 1
                SetupShipGunnery()
            Case 2
                SetupShipTurn()
        End Select
        Dim shipFrames As Integer = myShipArc.Range * 4 \ myShipArc.Step
        If myAction = 1 Then shipFrames = shipFrames + 7
        Select Case enemyAction
            Case 0
                SetupMonsterDive()
                ' A dive lasts a fixed 25 frames: 7 visible, 3 sinking, hidden until frame 22,
                ' then surfacing.
                monsterFrames = 25
            Case 1
                SetupMonsterCharge()
                ' Charge length: 360 \ (30 × 2) + 15 = 21 frames.
                monsterFrames = myMonsterArc.Range \ (myMonsterArc.Step * 2) + 15
        End Select

        frames = 0
        If monsterFrames >= shipFrames Then
            frames = monsterFrames
        ElseIf shipFrames > monsterFrames Then
            frames = shipFrames
        End If

        ' Monster strength relative to the swordsman is Attack × 2 / swordsman bonus, clamped to
        ' [0.3, 3]. Lower values favour the crew. Example: Attack 30 against a bonus of 120 gives
        ' 0.5.
        boardingRatio = (myMonster.Attack * 2) / GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Swordsman)
        If boardingRatio > 3 Then
            boardingRatio = 3
        ElseIf boardingRatio < 0.3 Then
            boardingRatio = 0.3
        End If
        bonusStep = 5

        Select Case myAction
            Case 0
                Select Case enemyAction
                    Case 1
                        ' Boarding a charging monster: if the swordsman bonus is at least Attack ×
                        ' 2 (ratio at most 1 before clamping), the crew strikes first and the
                        ' monster counters only if it survives. Otherwise the monster hits first,
                        ' and the crew strikes only if the ship is afloat and still has crew.
                        If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Swordsman) >= myMonster.Attack * 2 Then
                            amount = 0
                            For i = 1 To myPlayer.Crew
                                ' Each crew member hits when 1 to 100 plus (3 − ratio) × 5 reaches
                                ' RandomBetween(Evasion × ratio / 3, Evasion × ratio × 2).
                                ' Example: ratio 0.5 and Evasion 60 give a bonus of 12.5 against a
                                ' roll of 10 to 60.
                                If Calc.RandomBetween(1, 100) + (3 - boardingRatio) * bonusStep >= Calc.RandomBetween(CInt(Fix(myMonster.Evasion * boardingRatio / 3)), CInt(Fix(myMonster.Evasion * boardingRatio * 2))) Then
                                    amount = amount + 1
                                    ' A hit has a second chance of (3 − ratio) × 10 percent to
                                    ' count twice. At ratio 0.5 that is 25%.
                                    If Calc.RandomBetween(1, 100) <= (3 - boardingRatio) * 10 Then
                                        amount = amount + 1
                                    End If
                                End If
                            Next i
                            If amount = 0 Then amount = 1
                            myMonster.HitPoints = myMonster.HitPoints - amount
                            msg = myMonster.Name & "に" & CStr(amount) & "のダメージ"

                            If myMonster.HitPoints > 0 Then
                                '反撃
                                amount = 1 + myMonster.Attack \ 6
                                Dim i2 As Integer
                                ' Counterattack hull damage: a base of 1 + Attack \ 6, plus one
                                ' point for each of 2 + Attack \ 8 rolls where the monster's roll
                                ' reaches the hull's. Example: Attack 24 and MaxDurability 40 give
                                ' a base of 5 and 5 rolls of 10 to 20 against 6 to 12.
                                For i2 = 1 To 2 + myMonster.Attack \ 8
                                    If Calc.RandomBetween(myShipType.MaxDurability \ 4, myShipType.MaxDurability \ 2) <= Calc.RandomBetween(myMonster.Attack \ 4, myMonster.Attack \ 2) Then
                                        amount = amount + 1
                                    End If
                                Next i2
                                myPlayer.Durability = myPlayer.Durability - amount
                                msg = msg & vbCrLf & myPlayer.ShipName & "の船体に" & CStr(amount) & "のダメージ"

                                crew = myPlayer.Crew
                                ' Crew injuries start at 1. Each crew member adds one when a roll
                                ' of RequiredSkill to RequiredSkill + Crew falls at or below the
                                ' monster's roll, and the total is then capped at the current
                                ' crew.
                                amount = 1
                                For i = 1 To crew
                                    If Calc.RandomBetween(myShipType.RequiredSkill, myShipType.RequiredSkill + myPlayer.Crew) <= Calc.RandomBetween(myMonster.Attack \ 4, myMonster.Attack \ 2) Then
                                        amount = amount + 1
                                    End If
                                Next i
                                If myPlayer.Crew < amount Then amount = myPlayer.Crew
                                myPlayer.Crew = myPlayer.Crew - amount : myPlayer.InjuredCrew = myPlayer.InjuredCrew + amount
                                If amount > 0 Then
                                    msg = msg & vbCrLf & myPlayer.ShipName & "の船員" & CStr(amount) & "人が怪我をしました"
                                End If
                            End If
                        Else
                            amount = 1 + myMonster.Attack \ 6
                            Dim i2 As Integer
                            For i2 = 1 To 2 + myMonster.Attack \ 8
                                If Calc.RandomBetween(myShipType.MaxDurability \ 4, myShipType.MaxDurability \ 2) <= Calc.RandomBetween(myMonster.Attack \ 4, myMonster.Attack \ 2) Then
                                    amount = amount + 1
                                End If
                            Next i2
                            myPlayer.Durability = myPlayer.Durability - amount
                            msg = myPlayer.ShipName & "の船体に" & CStr(amount) & "のダメージ"

                            crew = myPlayer.Crew
                            amount = 1
                            For i = 1 To crew
                                If Calc.RandomBetween(myShipType.RequiredSkill, myShipType.RequiredSkill + myPlayer.Crew) <= Calc.RandomBetween(myMonster.Attack \ 4, myMonster.Attack \ 2) Then
                                    amount = amount + 1
                                End If
                            Next i
                            If myPlayer.Crew < amount Then amount = myPlayer.Crew
                            myPlayer.Crew = myPlayer.Crew - amount : myPlayer.InjuredCrew = myPlayer.InjuredCrew + amount
                            If amount > 0 Then
                                msg = msg & vbCrLf & myPlayer.ShipName & "の船員" & CStr(amount) & "人が怪我をしました"
                            End If

                            ' When the monster strikes first, the crew answers only if the ship is
                            ' still afloat and crewed.
                            If myPlayer.Durability > 0 AndAlso myPlayer.Crew > 0 Then
                                amount = 0
                                For i = 1 To myPlayer.Crew
                                    If Calc.RandomBetween(1, 100) + (3 - boardingRatio) * bonusStep >= Calc.RandomBetween(CInt(Fix(myMonster.Evasion * boardingRatio / 3)), CInt(Fix(myMonster.Evasion * boardingRatio * 2))) Then
                                        amount = amount + 1
                                        If Calc.RandomBetween(1, 100) <= (3 - boardingRatio) * 10 Then
                                            amount = amount + 1
                                        End If
                                    End If
                                Next i
                                If amount = 0 Then amount = 1
                                myMonster.HitPoints = myMonster.HitPoints - amount
                                msg = msg & vbCrLf & myMonster.Name & "に" & CStr(amount) & "のダメージ"
                            End If
                        End If
                    Case 0
                        Dim evaded As Boolean = False
                        ' Boarding a diving monster: it slips away when the 1 to 100 draw is a
                        ' multiple of 4, which is 25 of the 100 values. A good helmsman can cancel
                        ' that escape with the roll on the next lines.
                        If Calc.RandomBetween(1, 100) Mod 4 = 0 Then evaded = True
                        ' This maneuver uses divisor 5, so it is stronger than in fleet rounds.
                        ' Example: helmsman 50 and Handling 4 give 40, a roll of 13 to 40, against
                        ' Id × 5 to Id × 25.
                        Dim maneuver As Integer = CInt(Fix(GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) / 5 * myShipType.Handling))
                        If evaded = True Then
                            If Calc.RandomBetween(maneuver \ 3, maneuver) >= Calc.RandomBetween(myMonsterRecord.Id * 5, myMonsterRecord.Id * 25) Then
                                evaded = False
                            End If
                        End If

                        If evaded = False Then
                            amount = 0
                            For i = 1 To myPlayer.Crew
                                ' The roll floor is 5 instead of 1, which slightly favours hits
                                ' against a diving monster.
                                If Calc.RandomBetween(5, 100) + (3 - boardingRatio) * bonusStep >= Calc.RandomBetween(CInt(Fix(myMonster.Evasion * boardingRatio / 3)), CInt(Fix(myMonster.Evasion * boardingRatio * 2))) Then
                                    amount = amount + 1
                                    If Calc.RandomBetween(1, 100) <= (3 - boardingRatio) * 10 Then
                                        amount = amount + 1
                                    End If
                                End If
                            Next i
                            If amount = 0 Then amount = 1
                            myMonster.HitPoints = myMonster.HitPoints - amount
                            msg = myMonster.Name & "に" & CStr(amount) & "のダメージ"
                        Else
                            msg = myMonster.Name & "に避けられた"
                        End If
                End Select

            Case 1
                Select Case enemyAction
                    Case 1
                        Dim cannon As Territory
                        cannon = GameData.Index.GetCannon(myPlayer.CannonId)
                        ' Gunnery on a charging monster: the base hit is RandomBetween(Power \ 2,
                        ' Power), at least 1, plus one extra roll per shot. A shot lands when the
                        ' gunner's roll of skill \ 3 to skill beats Id × 2 to Id × 12.
                        amount = Calc.RandomBetween(cannon.Power \ 2, cannon.Power)
                        If amount = 0 Then amount = 1
                        Dim shots As Integer
                        If myPlayer.Cannons > myPlayer.Shots Then
                            shots = myPlayer.Shots
                        Else
                            shots = myPlayer.Cannons
                        End If
                        Dim i2 As Integer
                        For i2 = 1 To shots
                            Dim skill As Integer = GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Gunner)
                            If Calc.RandomBetween(skill \ 3, skill) >= Calc.RandomBetween(myMonster.Id * 2, myMonster.Id * 12) Then
                                If myPlayer.HasPowderRoom = True Then
                                    amount = amount + Calc.RandomBetween(2, CInt(Fix(cannon.Power * 1.5)))
                                Else
                                    amount = amount + Calc.RandomBetween(1, cannon.Power)
                                End If
                            End If
                        Next i2
                        myMonster.HitPoints = myMonster.HitPoints - amount
                        msg = myMonster.Name & "に" & CStr(amount) & "のダメージ"
                    ' Shells cannot reach a diving monster.
                    Case 0
                        msg = myMonster.Name & "に砲弾は当たらなかった"
                End Select

            Case 2
                Select Case enemyAction
                    Case 1
                        ' Turning away from a charge uses the same chance as boarding a dive, the
                        ' one-in-four draw that a good helmsman can cancel. Here evaded protects
                        ' the player, and when it is False the full hull and crew counterattack
                        ' applies.
                        Dim maneuver As Integer = CInt(Fix(GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) / 5 * myShipType.Handling))
                        Dim evaded As Boolean = False
                        If Calc.RandomBetween(1, 100) Mod 4 = 0 Then evaded = True
                        If evaded = True Then
                            If Calc.RandomBetween(maneuver \ 3, maneuver) >= Calc.RandomBetween(myMonsterRecord.Id * 5, myMonsterRecord.Id * 25) Then
                                evaded = False
                            End If
                        End If
                        If evaded = False Then
                            amount = 1 + myMonster.Attack \ 6
                            Dim i2 As Integer
                            For i2 = 1 To 2 + myMonster.Attack \ 8
                                If Calc.RandomBetween(myShipType.MaxDurability \ 4, myShipType.MaxDurability \ 2) <= Calc.RandomBetween(myMonster.Attack \ 4, myMonster.Attack \ 2) Then
                                    amount = amount + 1
                                End If
                            Next i2
                            myPlayer.Durability = myPlayer.Durability - amount
                            msg = myPlayer.ShipName & "の船体に" & CStr(amount) & "のダメージ"
                            crew = myPlayer.Crew
                            amount = 1
                            For i = 1 To crew
                                If Calc.RandomBetween(myShipType.RequiredSkill, myShipType.RequiredSkill + myPlayer.Crew) <= Calc.RandomBetween(myMonster.Attack \ 4, myMonster.Attack \ 2) Then
                                    amount = amount + 1
                                End If
                            Next i
                            If myPlayer.Crew < amount Then amount = myPlayer.Crew
                            myPlayer.Crew = myPlayer.Crew - amount : myPlayer.InjuredCrew = myPlayer.InjuredCrew + amount

                            If amount > 0 Then
                                msg = msg & vbCrLf & myPlayer.ShipName & "の船員" & CStr(amount) & "人が怪我をしました"
                            End If
                        Else
                            msg = myMonster.Name & "の突進を避けました"
                        End If
                    Case 0
                        ' Turning against a dive: nothing happens to either side.
                        msg = "お互いに警戒しています"
                End Select
        End Select

        Dim over As Boolean = False
        Using g = Graphics.FromImage(Disp.Image)
            Dim frame As Integer
            For frame = 1 To frames
                g.DrawImage(GameData.Images.GetImage("海背景"), 0, 200, New Rectangle(0, 200, 1120, 430), GraphicsUnit.Pixel)
                Select Case myAction
                    Case 0
                        DrawShipArc(g, frame)
                        If frame = myShipArc.Range \ myShipArc.Step Then
                            GameData.Books.Play("白兵") '//白兵音
                        End If
                        If frame >= myShipArc.Range * 2 \ myShipArc.Step Then over = True
                    Case 1
                        If frame <= myShipArc.Range \ myShipArc.Step Then
                            DrawShipArc(g, frame)
                        ElseIf enemyAction = 0 AndAlso frame < myShipArc.Range \ myShipArc.Step + 7 Then
                            If frame = myShipArc.Range \ myShipArc.Step + 1 Then
                                GameData.Books.Play("発射") '//発射音
                            End If
                            DrawShipArc(g, frame, False)
                            Dim shotA As Point
                            shotA.X = myShipArc.OriginX + myShipArc.Position.X + (frame - myShipArc.Range \ myShipArc.Step + 1) * 55
                            shotA.Y = myShipArc.OriginY + myShipArc.Position.Y + (frame - myShipArc.Range \ myShipArc.Step + 1) * 25
                            g.DrawImage(GameData.Images.GetImage("砲弾1"), shotA.X, shotA.Y, New Rectangle(0, 0, 10, 10), GraphicsUnit.Pixel)
                        ElseIf frame < myShipArc.Range \ myShipArc.Step + 5 Then
                            If frame = myShipArc.Range \ myShipArc.Step + 1 Then
                                GameData.Books.Play("発射") '//発射音
                            End If
                            DrawShipArc(g, frame, False)
                            Dim shotC As Point
                            shotC.X = myShipArc.OriginX + myShipArc.Position.X + (frame - myShipArc.Range \ myShipArc.Step + 1) * 40
                            shotC.Y = myShipArc.OriginY + myShipArc.Position.Y + (frame - myShipArc.Range \ myShipArc.Step + 1) * 15
                            g.DrawImage(GameData.Images.GetImage("砲弾1"), shotC.X, shotC.Y, New Rectangle(0, 0, 10, 10), GraphicsUnit.Pixel)
                        Else
                            over = True
                            DrawShipArc(g, frame)
                        End If
                    Case 2
                        DrawShipArc(g, frame)
                        If frame >= myShipArc.Range * 2 \ myShipArc.Step Then over = True
                End Select

                Select Case enemyAction
                    Case 0
                        ' Dive timeline: the full sprite shows on frames 1 to 7, sinks in three
                        ' slices on frames 8 to 10, is absent until frame 22, and resurfaces from
                        ' frame 23 if still alive.
                        If frame <= 7 Then
                            DrawMonster(g)
                        ElseIf frame <= 10 Then
                            DrawMonsterDive(g, frame - 7)
                        ElseIf frame > 22 AndAlso myMonster.HitPoints > 0 Then
                            DrawMonsterSurface(g, frame - 23)
                        End If
                    Case 1
                        ' Charge timeline: the monster moves on frames 1 to 12 (360 \ 30) and
                        ' sinks over the next 5 frames where the charge ended. It resurfaces at
                        ' home only after frame 29, which happens only when the player's animation
                        ' runs that long, such as a 72-frame turn.
                        If frame <= myMonsterArc.Range \ myMonsterArc.Step Then
                            DrawMonsterCharge(g, frame)
                        ElseIf frame <= myMonsterArc.Range \ myMonsterArc.Step + 5 Then
                            DrawMonsterDive(g, frame - myMonsterArc.Range \ myMonsterArc.Step)
                        ElseIf frame > (myMonsterArc.Range \ myMonsterArc.Step) * 2 + 5 AndAlso myMonster.HitPoints > 0 Then
                            DrawMonsterSurface(g, frame - ((myMonsterArc.Range \ myMonsterArc.Step) * 2 + 2))
                        End If
                        ' The impact sound plays only when the player was turning and the charge
                        ' reaches its last forward frame.
                        If myAction = 2 AndAlso frame = myMonsterArc.Range \ myMonsterArc.Step Then
                            GameData.Books.Play("hit79") '//hit79
                        End If
                End Select
                If over = True Then DrawMessage(g, msg)
                Disp.Refresh()

                System.Threading.Thread.Sleep(50)
                Application.DoEvents()
            Next frame
            If myAction = 1 Then
                myPlayer.Shots = myPlayer.Shots - myPlayer.Cannons
                If myPlayer.Shots <= 0 Then
                    myCommandButtons(1).Active = False
                End If
            End If
            If myPlayer.Crew = 0 Then
                myCommandButtons(0).Active = False
            End If
            g.DrawImage(GameData.Images.GetImage("海背景"), 0, 200, New Rectangle(0, 200, 1120, 430), GraphicsUnit.Pixel)
            DrawShip(g)
            ' A defeated monster is left off the closing frame. Its info panel is still redrawn
            ' with the final figures.
            If myMonster.HitPoints > 0 Then
                DrawMonster(g)
            End If
            DrawShipInfo(g)
            DrawMonsterInfo(g)
            Disp.Refresh()
            System.Threading.Thread.Sleep(30)
            Application.DoEvents()
        End Using
    End Sub

    ''' <summary>
    ''' Draws the charging monster, then moves it Step pixels left. Position.Y is never assigned for
    ''' the monster, so it keeps its default of 0 and the charge runs level along the waterline.
    ''' </summary>
    Private Sub DrawMonsterCharge(ByRef g As Graphics, frame As Integer)
        myMonsterArc.Position.X = myMonsterArc.Progress
        Dim imageSize As Size = GameData.Images.GetImageSize(myMonster.Name)
        g.DrawImage(GameData.Images.GetImage(myMonster.Name), myMonsterArc.OriginX + myMonsterArc.Position.X - imageSize.Width \ 2, myMonsterArc.OriginY + myMonsterArc.Position.Y - imageSize.Height \ 2, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
        myMonsterArc.Progress = myMonsterArc.Progress - myMonsterArc.Step
        If myMonsterArc.Progress = myMonsterArc.Range Then
            myMonsterArc.IsMovingForward = True
        End If
    End Sub
    ''' <summary>
    ''' Reveals the monster at its home spot in fifths, rising from the waterline: frame 0 shows
    ''' nothing and frame 5 or later shows the full sprite.
    ''' </summary>
    Private Sub DrawMonsterSurface(ByRef g As Graphics, frame As Integer)
        myMonsterArc.Position.X = 0
        Dim imageSize As Size = GameData.Images.GetImageSize(myMonster.Name)
        If frame <= 5 Then
            ' The slice height is rounded up so that five slices cover the whole image. For
            ' example, a height of 93 gives 19-pixel slices.
            Dim rowHeight As Integer = imageSize.Height \ 5
            If imageSize.Height Mod 5 <> 0 Then
                rowHeight = rowHeight + 1
            End If
            Dim shown As Integer = rowHeight * frame
            ' Only the top shown rows of the image are drawn, with their bottom edge on the
            ' waterline, so the monster appears to rise out of the water.
            g.DrawImage(GameData.Images.GetImage(myMonster.Name), myMonsterArc.OriginX + myMonsterArc.Position.X - imageSize.Width \ 2, myMonsterArc.OriginY + myMonsterArc.Position.Y - imageSize.Height \ 2 + imageSize.Height - shown, New Rectangle(0, 0, imageSize.Width, shown), GraphicsUnit.Pixel)
        Else
            DrawMonster(g)
        End If
    End Sub
    ''' <summary>
    ''' Sinks the monster at its current Progress, which is home for a dive and the far end of the
    ''' path after a charge. Each frame hides one more fifth by drawing fewer top rows, shifted down
    ''' so the bottom stays on the waterline.
    ''' </summary>
    Private Sub DrawMonsterDive(ByRef g As Graphics, frame As Integer)
        myMonsterArc.Position.X = myMonsterArc.Progress
        Dim rowHeight As Integer
        Dim hidden As Integer
        Dim imageSize As Size = GameData.Images.GetImageSize(myMonster.Name)
        rowHeight = imageSize.Height \ 5
        If imageSize.Height Mod 5 <> 0 Then
            rowHeight = rowHeight + 1
        End If
        hidden = rowHeight * frame
        g.DrawImage(GameData.Images.GetImage(myMonster.Name), myMonsterArc.OriginX + myMonsterArc.Position.X - imageSize.Width \ 2, myMonsterArc.OriginY + myMonsterArc.Position.Y - imageSize.Height \ 2 + hidden, New Rectangle(0, 0, imageSize.Width, imageSize.Height - hidden), GraphicsUnit.Pixel)
        If frame = 5 Then
            myMonsterArc.IsReversed = True
        End If
    End Sub

    ''' <summary>
    ''' Player counterpart of DrawEnemyArc, with the same ellipse, parking and advance rules. It
    ''' uses GetShipDirection, so the image suffix matches the player's orientation.
    ''' </summary>
    Private Sub DrawShipArc(ByRef g As Graphics, frame As Integer, Optional advance As Boolean = True)
        Dim height As Integer
        ' Same height formula as the enemy arc. Example for the turn: Range 180, ArcHeight 80 and
        ' Progress 100 give 80 × sqrt(32400 − 10000) / 180 = 66.
        height = CInt(Fix(myShipArc.ArcHeight * Math.Sqrt(Math.Pow(myShipArc.Range, 2) - Math.Pow(myShipArc.Progress, 2)) / myShipArc.Range))
        myShipArc.Position.X = myShipArc.Progress : myShipArc.Position.Y = height
        If height = 0 Then myShipArc.IsReversed = Not myShipArc.IsReversed
        If myShipArc.IsReversed = True Then myShipArc.Position.Y = -myShipArc.Position.Y
        myShipArc.Angle = Math.Atan2(myShipArc.Position.Y, myShipArc.Position.X)

        Dim imageName As String = myShipType.Name & GetShipDirection(myShipArc.Angle)
        Dim imageSize As Size
        imageSize = GameData.Images.GetImageSize(imageName)
        If myShipArc.PreviousPosition.X = myShipArc.Position.X AndAlso myShipArc.PreviousPosition.Y = myShipArc.Position.Y Then
            g.DrawImage(GameData.Images.GetImage(imageName), myShipArc.OriginX + myShipArc.PreviousPosition.X - imageSize.Width \ 2, myShipArc.OriginY + myShipArc.PreviousPosition.Y - imageSize.Height \ 2, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
            Exit Sub
        End If
        g.DrawImage(GameData.Images.GetImage(imageName), myShipArc.OriginX + myShipArc.Position.X - imageSize.Width \ 2, myShipArc.OriginY + myShipArc.Position.Y - imageSize.Height \ 2, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
        If myShipArc.PreviousPosition.X = 0 AndAlso myShipArc.PreviousPosition.Y = 0 Then myShipArc.PreviousPosition = myShipArc.Position

        If advance = True Then
            If myShipArc.IsMovingForward = False Then
                myShipArc.Progress = myShipArc.Progress + myShipArc.Step
                If myShipArc.Progress >= myShipArc.Range Then myShipArc.IsMovingForward = True
            Else
                myShipArc.Progress = myShipArc.Progress - myShipArc.Step
                If myShipArc.Progress <= -myShipArc.Range Then myShipArc.IsMovingForward = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Repaints the entire 1120 by 630 sea image, wiping every panel and sprite. Callers redraw
    ''' whatever should remain.
    ''' </summary>
    Private Sub DrawBackground(ByRef g As Graphics)
        g.DrawImage(GameData.Images.GetImage("海背景"), 0, 0, New Rectangle(0, 0, 1120, 630), GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Player status panel at (310, 40). The sea patch is restored before the panel art so the old
    ''' figures disappear. It shows name, cannon type and count, durability, handling, shots, crew
    ''' and injured crew.
    ''' </summary>
    Private Sub DrawShipInfo(ByRef g As Graphics)
        Dim left As Integer = 310
        Dim top As Integer = 40
        Dim panel As Rectangle = New Rectangle(left, top, 250, 128)
        g.DrawImage(GameData.Images.GetImage("海背景"), left, top, panel, GraphicsUnit.Pixel)
        Dim weapon As Territory
        g.DrawImage(GameData.Images.GetImage("海戦情報"), left, top, New Rectangle(0, 0, panel.Width, panel.Height), GraphicsUnit.Pixel)
        Calc.DrawText(g, myPlayer.ShipName, myPersonFont1, New RectangleF(left + 20, top + 5, 220, 45), Color.White, StringAlignment.Center, StringAlignment.Center, False)
        ' CannonId 0 means no cannon, so the cannon lookup is skipped and a fixed "none" caption
        ' is shown.
        If myPlayer.CannonId > 0 Then
            weapon = GameData.Index.GetCannon(myPlayer.CannonId)
            Calc.DrawText(g, weapon.Name & " " & CStr(myPlayer.Cannons) & "門", myPersonFont1, New RectangleF(left + 20, top + 50, 220, 25), Color.White, StringAlignment.Center, StringAlignment.Far, False)
        Else
            Calc.DrawText(g, "大砲なし", myPersonFont1, New RectangleF(left + 20, top + 50, 220, 25), Color.White, StringAlignment.Center, StringAlignment.Far, False)
        End If
        Calc.DrawText(g, myPlayer.Durability, myPersonFont2, New RectangleF(left + 20, top + 75, 60, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        Calc.DrawText(g, CStr(myShipType.Handling), myPersonFont2, New RectangleF(left + 110, top + 75, 30, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        Calc.DrawText(g, myPlayer.Shots, myPersonFont2, New RectangleF(left + 185, top + 75, 45, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        Calc.DrawText(g, myPlayer.Crew, myPersonFont2, New RectangleF(left + 40, top + 100, 40, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        Calc.DrawText(g, myPlayer.InjuredCrew, myPersonFont2, New RectangleF(left + 140, top + 100, 40, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
    End Sub

    ''' <summary>
    ''' Resting player sprite, facing east. It clears a 100-pixel square first, then draws the image
    ''' centred on PlayerX with its bottom on BaseY.
    ''' </summary>
    Private Sub DrawShip(ByRef g As Graphics)
        Dim area As Rectangle = New Rectangle(230, 400, 100, 100)
        Dim imageName As String = myShipType.Name & "東"
        Dim imageSize As Size = GameData.Images.GetImageSize(imageName)
        g.DrawImage(GameData.Images.GetImage("海背景"), area.Left, area.Top, area, GraphicsUnit.Pixel)
        g.DrawImage(GameData.Images.GetImage(imageName), PlayerX - imageSize.Width \ 2, BaseY - imageSize.Height, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
    End Sub
    ''' <summary>
    ''' Resting enemy sprite, drawn with its west-facing image so it faces the player.
    ''' </summary>
    Private Sub DrawEnemyShip(ByRef g As Graphics)
        Dim area As Rectangle = New Rectangle(750, 400, 100, 100)
        Dim imageName As String = myEnemyShipType.Name & "西"
        Dim imageSize As Size = GameData.Images.GetImageSize(imageName)
        g.DrawImage(GameData.Images.GetImage("海背景"), area.Left, area.Top, area, GraphicsUnit.Pixel)
        g.DrawImage(GameData.Images.GetImage(imageName), EnemyX - imageSize.Width \ 2, BaseY - imageSize.Height, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
    End Sub
    ''' <summary>
    ''' Resting monster sprite. It clears a larger 200-pixel square because monster images can
    ''' exceed the ship box.
    ''' </summary>
    Private Sub DrawMonster(ByRef g As Graphics)
        Dim area As Rectangle = New Rectangle(700, 300, 200, 200)
        Dim imageSize As Size = GameData.Images.GetImageSize(myMonster.Name)
        g.DrawImage(GameData.Images.GetImage("海背景"), area.Left, area.Top, area, GraphicsUnit.Pixel)
        g.DrawImage(GameData.Images.GetImage(myMonster.Name), EnemyX - imageSize.Width \ 2, BaseY - imageSize.Height, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Enemy panel at (620, 40). The name, cannon and handling are always shown, while durability,
    ''' shots and crew figures are shown only when the matching myIntel slot is 1, and otherwise
    ''' read as unknown.
    ''' </summary>
    Private Sub DrawEnemyShipInfo(ByRef g As Graphics)
        Dim left As Integer = 620
        Dim top As Integer = 40
        Dim weapon As Territory
        Dim panel As Rectangle = New Rectangle(left, top, 250, 128)
        g.DrawImage(GameData.Images.GetImage("海背景"), left, top, panel, GraphicsUnit.Pixel)
        g.DrawImage(GameData.Images.GetImage("海戦情報"), left, top, New Rectangle(0, 0, panel.Width, panel.Height), GraphicsUnit.Pixel)
        Calc.DrawText(g, myEnemyFleet.Name, myPersonFont1, New RectangleF(left + 20, top + 5, 220, 45), Color.White, StringAlignment.Center, StringAlignment.Center, False)

        weapon = GameData.Index.GetCannon(myEnemyFleet.CannonId)
        Calc.DrawText(g, weapon.Name & " " & CStr(myEnemyFleet.Cannons) & "門", myPersonFont1, New RectangleF(left + 20, top + 50, 220, 25), Color.White, StringAlignment.Center, StringAlignment.Far, False)

        If myIntel(0).GetValue = 1 Then
            Calc.DrawText(g, myEnemyFleet.Durability, myPersonFont2, New RectangleF(left + 20, top + 75, 60, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        Else
            Calc.DrawText(g, "不明", myPersonFont2, New RectangleF(left + 20, top + 75, 60, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        End If
        Calc.DrawText(g, myEnemyFleet.Handling, myPersonFont2, New RectangleF(left + 110, top + 75, 30, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)

        If myIntel(1).GetValue = 1 Then
            Calc.DrawText(g, myEnemyFleet.Shots, myPersonFont2, New RectangleF(left + 185, top + 75, 45, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        Else
            Calc.DrawText(g, "不明", myPersonFont2, New RectangleF(left + 185, top + 75, 45, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        End If

        If myIntel(2).GetValue = 1 Then
            Calc.DrawText(g, myEnemyFleet.Crew, myPersonFont2, New RectangleF(left + 40, top + 100, 40, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Calc.DrawText(g, CStr(myEnemyFleet.InjuredCrew), myPersonFont2, New RectangleF(left + 140, top + 100, 40, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        Else
            Calc.DrawText(g, "不明", myPersonFont2, New RectangleF(left + 40, top + 100, 40, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Calc.DrawText(g, "不明", myPersonFont2, New RectangleF(left + 140, top + 100, 40, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        End If
    End Sub

    ''' <summary>
    ''' Monster panel: the sprite sits 10 pixels above the panel's bottom. When intel slot 0 is set,
    ''' a health bar is drawn, and when slot 1 is set, the exact hit points are printed.
    ''' </summary>
    Private Sub DrawMonsterInfo(ByRef g As Graphics)
        Dim left As Integer = 620
        Dim top As Integer = 40
        Dim panel As Rectangle = New Rectangle(left, top, 250, 140)
        Dim imageSize As Size = GameData.Images.GetImageSize(myMonster.Name)
        g.DrawImage(GameData.Images.GetImage("海背景"), left, top, panel, GraphicsUnit.Pixel)
        g.DrawImage(GameData.Images.GetImage(myMonster.Name), left, top + panel.Height - imageSize.Height - 10, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
        If myIntel(0).GetValue = 1 Then
            ' The bar is a 100 by 10 bitmap filled with a red-to-aqua gradient. Only its left
            ' barWidth pixels are copied, so the visible colour shifts toward aqua as health
            ' rises.
            Dim bar As Bitmap = New Bitmap(100, 10)
            Using barGraphics = Graphics.FromImage(bar)
                Dim brush As System.Drawing.Drawing2D.LinearGradientBrush = New System.Drawing.Drawing2D.LinearGradientBrush(barGraphics.VisibleClipBounds, Color.Red, Color.Aqua, System.Drawing.Drawing2D.LinearGradientMode.Horizontal)
                barGraphics.FillRectangle(brush, barGraphics.VisibleClipBounds)
                brush.Dispose()
            End Using
            ' The width is proportional to remaining health. Example: 30 of 120 HP gives 25
            ' pixels. A living monster gets at least 1 pixel, and overhealing is capped at the
            ' full 100.
            Dim barWidth As Integer = CInt(Fix(myMonster.HitPoints / myMonsterRecord.HitPoints * bar.Width))
            If barWidth = 0 AndAlso myMonster.HitPoints > 0 Then
                barWidth = 1
            ElseIf barWidth > bar.Width Then
                barWidth = bar.Width
            End If
            g.DrawImage(bar, left, top + panel.Height - bar.Height, New Rectangle(0, 0, barWidth, bar.Height), GraphicsUnit.Pixel)
            Calc.DrawFrame(g, New Point(left, top + panel.Height - bar.Height), New Point(left + barWidth - 1, top + panel.Height - 1), 1, Color.Gold)
            bar.Dispose()
        End If
        If myIntel(1).GetValue = 1 Then
            Calc.DrawText(g, myMonster.HitPoints, myInfoFont1, New RectangleF(left, top + panel.Height - 30, imageSize.Width, 20), Color.White, StringAlignment.Center, StringAlignment.Far, False)
        End If
    End Sub

    ''' <summary>
    ''' Prints text centred in a 600 by 80 box over the scene and shows it at once. A positive
    ''' waitMilliseconds blocks for that long so the player can read it before the next step.
    ''' </summary>
    Private Sub DrawMessage(ByRef g As Graphics, text As String, Optional waitMilliseconds As Integer = 0)
        Calc.DrawText(g, text, myInfoFont1, New RectangleF(260, 200, 600, 80), Color.White, StringAlignment.Center, StringAlignment.Center, False)
        Disp.Refresh()
        Application.DoEvents()
        If waitMilliseconds > 0 Then System.Threading.Thread.Sleep(waitMilliseconds)
    End Sub

    ''' <summary>
    ''' Starts a battle with pirate ship enemyId. It resets buttons and counters, builds the enemy
    ''' fleet from its record and ship type, reveals some enemy figures according to strategist
    ''' skill, picks the fleet's first action, draws the opening scene and enables input.
    ''' </summary>
    Public Sub StartFleetBattle(ByRef player As PlayerStats, enemyId As Integer, returnMode As Integer)
        Dim record As ElevenFieldRecord
        Dim weapon As Territory
        Dim order() As Integer
        Dim rank As Integer
        Dim i As Integer
        ' The buttons keep state between battles, so each one is reset and reactivated before the
        ' checks below turn some off again.
        For i = 0 To myCommandButtons.Length - 1
            myCommandButtons(i).ResetState()
            myCommandButtons(i).Active = True
        Next i
        myFleeCount.SetValue(0)
        GameData.Books.Play("海戦")
        myIsFleetBattle = True
        myPlayer = player
        ' All five one-use tactics become available again and all intel is hidden until the rank
        ' roll below.
        For i = 0 To myTacticUses.Length - 1
            myTacticUses(i).SetValue(1)
        Next i
        For i = 0 To myIntel.Length - 1
            myIntel(i).SetValue(0)
        Next i
        ' No cannon type (CannonId 0) or no shots disables gunnery from the start. No crew
        ' disables boarding.
        If myPlayer.CannonId = 0 OrElse myPlayer.Shots = 0 Then
            myCommandButtons(1).Active = False
        End If
        If myPlayer.Crew = 0 Then
            myCommandButtons(0).Active = False
        End If
        myReturnMode = returnMode
        record = GameData.Index.GetPirateShip(enemyId)
        myEnemyFleet = Nothing
        myEnemyFleet = New EnemyFleet("ID" & CStr(enemyId), record.Name)
        myEnemyShipType = GameData.Index.GetShipType(record.ShipTypeId)
        weapon = GameData.Index.GetCannon(record.CannonId)
        With myEnemyFleet
            .CannonId = record.CannonId
            .Cannons = record.Cannons
            .GunnerySkill = record.GunnerySkill
            .BoardingSkill = record.BoardingSkill
            ' Ammunition and crew scale with the ship's rooms. For example, 3 shot rooms at 20
            ' shots per room give 60 shots. Durability starts at the type's maximum.
            .Shots = record.ShotRooms * myEnemyShipType.ShotsPerRoom
            .Crew = record.CrewRooms * myEnemyShipType.CrewPerRoom
            .Durability = myEnemyShipType.MaxDurability
            .CannonPower = weapon.Power
            .Handling = myEnemyShipType.Handling
            .Id = enemyId
            .Level = record.Level
            .ShipTypeId = record.ShipTypeId
        End With
        ' Intel rank from strategist bonus and size class. Example: class 2 with a bonus of 250
        ' reaches ">= 200", rank 2, so two of the three hidden figures are revealed. Class 1 needs
        ' only 50 for rank 1, class 3 needs 150.
        rank = 0
        Select Case myEnemyShipType.SizeClass
            Case 1
                Select Case GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist)
                    Case Is >= 200 : rank = 3
                    Case Is >= 100 : rank = 2
                    Case Is >= 50 : rank = 1
                End Select
            Case 2
                Select Case GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist)
                    Case Is >= 400 : rank = 3
                    Case Is >= 200 : rank = 2
                    Case Is >= 100 : rank = 1
                End Select
            Case 3
                Select Case GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist)
                    Case Is >= 600 : rank = 3
                    Case Is >= 300 : rank = 2
                    Case Is >= 150 : rank = 1
                End Select
        End Select
        ' The indices from Calc.Sequence(0, 2) are put through Calc.Shuffle, and the first rank
        ' entries are revealed, so which figures a given rank uncovers varies per battle.
        order = Calc.Shuffle(Calc.Sequence(0, 2), 0)
        For i = 0 To rank - 1
            myIntel(order(i)).SetValue(1)
        Next i
        ' The player's ship type must be loaded before the drawing below, which reads its name and
        ' handling.
        myShipType = GameData.Index.GetShipType(myPlayer.ShipTypeId)
        ' The enemy's first action is fixed before the scene appears, so a tactic chosen on the
        ' first click already plays against it.
        ChooseFleetAction()
        Using g = Graphics.FromImage(Disp.Image)
            DrawBackground(g)
            DrawShipInfo(g)
            DrawEnemyShipInfo(g)
            DrawShip(g)
            DrawEnemyShip(g)
        End Using
        ' Bringing Disp to the front and enabling it makes the command buttons usable.
        With Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub

    ''' <summary>
    ''' Starts a battle with sea monster enemyId. It resets buttons and counters, refills the bait
    ''' stocks, copies the monster record into myMonster, reveals health information depending on a
    ''' rolled threshold, picks the monster's first action and draws the scene.
    ''' </summary>
    Public Sub StartSingleBattle(ByRef player As PlayerStats, enemyId As Integer, returnMode As Integer)
        Dim threshold As Integer
        Dim i As Integer
        For i = 0 To myCommandButtons.Length - 1
            myCommandButtons(i).ResetState()
            myCommandButtons(i).Active = True
        Next i
        myFleeCount.SetValue(0)
        GameData.Books.Play("海戦")
        myIsFleetBattle = False
        ' Bait stocks for this battle: 5 false baits and 3 scatter baits. Only ShortRest's slot is
        ' re-armed, because the other one-use tactics are fleet-only.
        myBaitUses(0).SetValue(5)
        myBaitUses(1).SetValue(3)
        myTacticUses(0).SetValue(1)
        myPlayer = player
        If myPlayer.CannonId = 0 OrElse myPlayer.Shots = 0 Then
            myCommandButtons(1).Active = False
        End If
        If myPlayer.Crew = 0 Then
            myCommandButtons(0).Active = False
        End If
        myReturnMode = returnMode
        myPlayer = player
        myShipType = GameData.Index.GetShipType(myPlayer.ShipTypeId)
        myMonsterRecord = GameData.Index.GetSeaMonster(enemyId)
        ' myMonster is a fresh copy filled from the record, so hit-point losses leave
        ' myMonsterRecord at full value for the ratio checks.
        myMonster = Nothing
        myMonster = New EnemyShip(myMonsterRecord.Name)
        With myMonster
            .Id = enemyId
            .Attack = myMonsterRecord.Attack
            .Evasion = myMonsterRecord.Evasion
            .HitPoints = myMonsterRecord.HitPoints
            .Name = myMonsterRecord.Name
            .SizeClass = myMonsterRecord.SizeClass
        End With
        For i = 0 To myIntel.Length - 1
            myIntel(i).SetValue(0)
        Next i
        ' Intel threshold: Id × 7..10 plus Id² \ 4..7. Example: Id 4, rolling 8 and 5, gives 32 +
        ' 3 = 35. A strategist bonus of 35 reveals the health bar, and 35 × 1.25 = 43.75 or more
        ' also reveals the exact hit points.
        threshold = CInt(myMonsterRecord.Id * Calc.RandomBetween(7, 10) + myMonsterRecord.Id ^ 2 \ Calc.RandomBetween(4, 7))
        If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) >= threshold Then
            myIntel(0).SetValue(1)
        End If
        If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) >= threshold * 1.25 Then
            myIntel(1).SetValue(1)
        End If
        ' The first monster action is rolled before the scene is drawn, as in fleet battles.
        ChooseMonsterAction()
        Using g = Graphics.FromImage(Disp.Image)
            DrawBackground(g)
            DrawShipInfo(g)
            DrawShip(g)
            DrawMonster(g)
            DrawMonsterInfo(g)
        End Using
        With Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub

    ''' <summary>
    ''' Builds the screen once for a host form: a disabled full-size PictureBox painted with the
    ''' sea, four command buttons on it, and the counter objects. Battles then reuse all of these
    ''' through the start methods.
    ''' </summary>
    Public Sub New(ByRef owner As Form)
        '初期化処理
        Disp = New PictureBox
        '背景のビットマップ
        Dim Back As Bitmap
        Back = New Bitmap(owner.Width, owner.Height)
        Back.SetResolution(96.012F, 96.012F)
        Using g = Graphics.FromImage(Back)
            g.DrawImage(GameData.Images.GetImage("海背景"), 0, 0, New Rectangle(0, 0, Back.Width, Back.Height), GraphicsUnit.Pixel)
        End Using
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = Back
            ' Disp starts disabled, so the buttons do nothing until a start method enables it.
            .Enabled = False
            .Visible = True
        End With
        ' The picture box covers the whole form and is brought to the front when a battle starts.
        owner.Controls.Add(Disp)

        Dim captions() As String = New String() {"白兵", "砲撃", "旋回", "計略"}
        Dim i As Integer
        For i = 0 To myCommandButtons.Length - 1
            ' Buttons are stacked 40 pixels apart from (25, 25) and take the sea image as their
            ' background.
            myCommandButtons(i) = New ActionButton(New Point(25, 25 + i * 40), New Size(150, 25))
            With myCommandButtons(i)
                .FontSize = 14
                .SetBackground(Disp.Image)
                .Caption = captions(i)
                ' Value carries the index i, which matches the action codes 0 to 3 that
                ' myButtonClick switches on.
                .Value = i
                .Visible = True
                AddHandler .Clicked, AddressOf myButtonClick
            End With
            Disp.Controls.Add(myCommandButtons(i))
        Next i
        ' Counters are created empty here. The start methods give them their per-battle values.
        For i = 0 To myTacticUses.Length - 1
            myTacticUses(i) = New Counter("王国見聞録", 0, "")
        Next i
        For i = 0 To myBaitUses.Length - 1
            myBaitUses(i) = New Counter("王国見聞録", 0, "")
        Next i
        For i = 0 To myIntel.Length - 1
            myIntel(i) = New Counter("王国見聞録", 0, "")
        Next i
        myFleeCount = New Counter("王国見聞録", 0, "")
        myFleetAction = New Counter("王国見聞録", 0, "")
        myMonsterAction = New Counter("王国見聞録", 0, "")
    End Sub

    ''' <summary>
    ''' Picks the fleet's hidden next action. With shots it draws from 0 to 2; without shots it
    ''' chooses boarding or turning by whether the 1 to 100 draw is even, so gunnery is not picked
    ''' then.
    ''' </summary>
    Private Sub ChooseFleetAction()
        If myEnemyFleet.Shots > 0 Then
            myFleetAction.SetValue(Calc.RandomBetween(0, 2))
        ElseIf Calc.RandomBetween(1, 100) Mod 2 = 0 Then
            myFleetAction.SetValue(0)
        Else
            myFleetAction.SetValue(2)
        End If
    End Sub

    ''' <summary>
    ''' Picks the monster's hidden next action: 0 dives, 1 charges.
    ''' </summary>
    Private Sub ChooseMonsterAction()
        myMonsterAction.SetValue(Calc.RandomBetween(0, 1))
    End Sub

    ''' <summary>
    ''' Handles a command button. For actions 0 to 2 it plays a round against the enemy's planned
    ''' action. For action 3 it shows the tactic list and applies the chosen tactic, which may end
    ''' the battle, skip the round, or override one or both actions. After the round it checks for
    ''' defeat or victory, or else plans the next enemy action and may show a strategist hint.
    ''' </summary>
    Private Sub myButtonClick(ByVal clickedAction As Integer)
        Dim healed As Integer
        Dim isEscaped As Boolean = False
        Dim msg As String
        Dim myAction As Integer = clickedAction
        msg = ""
        ' Disabling Disp disables its child buttons, so no second click can start a round while
        ' this one runs.
        Disp.Enabled = False
        Dim selected As Tactic
        Dim enemyAction As Integer
        Dim i As Integer
        If myIsFleetBattle Then
            enemyAction = CInt(myFleetAction.GetValue)
            Select Case clickedAction
                Case 3
                    ' Cancelling returns an empty string. ShowSelect has already re-enabled Disp,
                    ' so returning leaves the planned enemy action unchanged and the screen
                    ' usable.
                    Dim ret As String = ShowSelect("どの計略を使いますか?", GetTacticList(), "計略", "ID", False, True)
                    If ret = "" Then Exit Sub
                    selected = CType(CInt(ret), Tactic)
                    Select Case selected
                        Case Tactic.Flee
                            ' A flee succeeds on the rate roll, after four earlier failures, or
                            ' whenever the fleet had planned to turn. On failure the round becomes
                            ' the player turning against an enemy boarding, and the failure count
                            ' grows.
                            If GetSuccessRate(selected) >= Calc.RandomBetween(1, 100) OrElse myFleeCount.GetValue >= 4 OrElse myFleetAction.GetValue = 2 Then
                                isEscaped = True
                                msg = GetTacticName(selected) & "に成功した"
                            Else
                                myAction = 2
                                enemyAction = 0
                                msg = GetTacticName(selected) & "に失敗した"
                                myFleeCount.AddValue(1)
                            End If
                        ' Taunt forces turning against enemy gunnery on success, which always
                        ' dodges. On failure it forces turning against an enemy boarding.
                        Case Tactic.Taunt
                            If GetSuccessRate(selected) >= Calc.RandomBetween(1, 100) Then
                                myAction = 2
                                enemyAction = 1
                                msg = GetTacticName(selected) & "に成功した"
                            Else
                                myAction = 2
                                enemyAction = 0
                                msg = GetTacticName(selected) & "に失敗した"
                            End If
                        ' PowerStrike forces a boarding exchange on success. On failure the player
                        ' boards while the enemy fires.
                        Case Tactic.PowerStrike
                            If GetSuccessRate(selected) >= Calc.RandomBetween(1, 100) Then
                                myAction = 0
                                enemyAction = 0
                                msg = GetTacticName(selected) & "に成功した"
                            Else
                                myAction = 0
                                enemyAction = 1
                                msg = GetTacticName(selected) & "に失敗した"
                            End If
                        Case Tactic.Truce
                            Dim cost As Integer
                            cost = GetTruceCost()
                            ' If the player can afford the cost, success pays it in full. Failure
                            ' costs cost / 3..10, for example 83000 / 5 = 16600.
                            If cost <= GameData.Text.Money Then
                                If GetSuccessRate(selected) >= Calc.RandomBetween(1, 100) Then
                                    isEscaped = True
                                    msg = CStr(cost) & "エニス払って停戦した"
                                Else
                                    cost = CInt(cost / Calc.RandomBetween(3, 10))
                                    msg = "停戦交渉に失敗した" & vbCrLf & CStr(cost) & "エニスを奪われた"
                                End If
                                GameData.Text.SubtractMoney(cost)
                            Else
                                ' If the player cannot afford the cost, success hands over all the
                                ' money shown. Failure takes the smaller of cost / 3..10 and the
                                ' player's money, so money never goes below zero.
                                If GetSuccessRate(selected) >= Calc.RandomBetween(1, 100) Then
                                    isEscaped = True
                                    msg = CStr(GameData.Text.Money) & "エニス払って停戦した"
                                Else
                                    msg = "停戦交渉に失敗した" & vbCrLf & "相手の要求" & CStr(cost) & "エニスに届かなかった"
                                    cost = Math.Min(CInt(cost / Calc.RandomBetween(3, 10)), GameData.Text.Money)
                                    msg = msg & vbCrLf & CStr(cost) & "エニス奪われた"
                                End If
                                GameData.Text.SubtractMoney(Math.Min(cost, GameData.Text.Money))
                            End If
                            ' No round is fought after a truce attempt that did not end the
                            ' battle. The scene is redrawn with the outcome, a new enemy action is
                            ' planned, and control returns to the player.
                            If isEscaped = False Then
                                Using g = Graphics.FromImage(Disp.Image)
                                    DrawBackground(g)
                                    DrawShipInfo(g)
                                    DrawEnemyShipInfo(g)
                                    DrawShip(g)
                                    DrawEnemyShip(g)
                                    DrawMessage(g, msg, 1000)
                                    Disp.Refresh()
                                End Using
                                ChooseFleetAction()
                                ' The strategist hint is shown only when someone holds the
                                ' strategist role. It is certain when the bonus beats Level² ×
                                ' 10..30 (for Level 2, 40 to 120), and otherwise certain on an
                                ' even 1 to 100 draw.
                                If GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Strategist) <> "なし" Then
                                    Dim isSure As Boolean = False
                                    If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) >= Calc.RandomBetween(CInt(myEnemyFleet.Level ^ 2 * 10), CInt(myEnemyFleet.Level ^ 2 * 30)) Then
                                        isSure = True
                                    ElseIf Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                        isSure = True
                                    End If
                                    ' An uncertain hint names one of the two actions the fleet did
                                    ' not choose, picked by a coin flip. When the fleet has no
                                    ' shots, it names the one that is not gunnery.
                                    If isSure = False Then
                                        Select Case myFleetAction.GetValue
                                            Case 0
                                                If myEnemyFleet.Shots > 0 Then
                                                    If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                                        msg = "参謀の提言 " & myEnemyFleet.Name & "は旋回と予想"
                                                    Else
                                                        msg = "参謀の提言 " & myEnemyFleet.Name & "は砲撃と予想"
                                                    End If
                                                Else
                                                    msg = "参謀の提言 " & myEnemyFleet.Name & "は旋回と予想"
                                                End If
                                            Case 1
                                                If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                                    msg = "参謀の提言 " & myEnemyFleet.Name & "は白兵と予想"
                                                Else
                                                    msg = "参謀の提言 " & myEnemyFleet.Name & "は旋回と予想"
                                                End If
                                            Case 2
                                                If myEnemyFleet.Shots > 0 Then
                                                    If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                                        msg = "参謀の提言 " & myEnemyFleet.Name & "は砲撃と予想"
                                                    Else
                                                        msg = "参謀の提言 " & myEnemyFleet.Name & "は白兵と予想"
                                                    End If
                                                Else
                                                    msg = "参謀の提言 " & myEnemyFleet.Name & "は白兵と予想"
                                                End If
                                        End Select
                                    Else
                                        ' A certain hint names the action actually planned in
                                        ' myFleetAction.
                                        Select Case myFleetAction.GetValue
                                            Case 0
                                                msg = "参謀の提言 " & myEnemyFleet.Name & "は白兵と予想"
                                            Case 1
                                                msg = "参謀の提言 " & myEnemyFleet.Name & "は砲撃と予想"
                                            Case 2
                                                msg = "参謀の提言 " & myEnemyFleet.Name & "は旋回と予想"
                                        End Select
                                    End If
                                Else
                                    msg = ""
                                End If
                                If msg <> "" Then
                                    Using g = Graphics.FromImage(Disp.Image)
                                        DrawBackground(g)
                                        DrawShipInfo(g)
                                        DrawEnemyShipInfo(g)
                                        DrawShip(g)
                                        DrawEnemyShip(g)
                                        DrawMessage(g, msg)
                                    End Using
                                End If
                                Disp.Enabled = True
                                Exit Sub
                            End If
                        ' Each injured crew member recovers when doctor bonus \ 3 reaches a 1 to
                        ' 100 roll. A bonus of 90 gives about 30%. At least one recovers, but
                        ' never more than are injured.
                        Case Tactic.ShortRest
                            For i = 1 To myPlayer.InjuredCrew
                                If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Doctor) \ 3 >= Calc.RandomBetween(1, 100) Then
                                    healed = healed + 1
                                End If
                            Next i
                            If healed = 0 Then healed = 1
                            If healed > myPlayer.InjuredCrew Then healed = myPlayer.InjuredCrew
                            myPlayer.Crew = myPlayer.Crew + healed
                            myPlayer.InjuredCrew = myPlayer.InjuredCrew - healed
                            ' Slot 0 is cleared so that ShortRest disappears from the list for the
                            ' rest of the battle.
                            myTacticUses(0).SetValue(0)
                            msg = CStr(healed) & "人の船員の怪我が回復した"
                            ' Healing can give a crewless ship its crew back, so the boarding
                            ' button is re-evaluated here.
                            If myPlayer.Crew = 0 Then
                                myCommandButtons(0).Active = False
                            Else
                                myCommandButtons(0).Active = True
                            End If
                            Using g = Graphics.FromImage(Disp.Image)
                                DrawBackground(g)
                                DrawShipInfo(g)
                                DrawEnemyShipInfo(g)
                                DrawShip(g)
                                DrawEnemyShip(g)
                                DrawMessage(g, msg, 1000)
                                Disp.Refresh()
                            End Using
                            ' ShortRest also skips the fight: the enemy plans a fresh action and
                            ' the hint logic repeats before input is re-enabled.
                            ChooseFleetAction()
                            If GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Strategist) <> "なし" Then
                                Dim isSure As Boolean = False
                                If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) >= Calc.RandomBetween(CInt(myEnemyFleet.Level ^ 2 * 10), CInt(myEnemyFleet.Level ^ 2 * 30)) Then
                                    isSure = True
                                ElseIf Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                    isSure = True
                                End If
                                If isSure = False Then
                                    Select Case myFleetAction.GetValue
                                        Case 0
                                            If myEnemyFleet.Shots > 0 Then
                                                If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                                    msg = "参謀の提言 " & myEnemyFleet.Name & "は旋回と予想"
                                                Else
                                                    msg = "参謀の提言 " & myEnemyFleet.Name & "は砲撃と予想"
                                                End If
                                            Else
                                                msg = "参謀の提言 " & myEnemyFleet.Name & "は旋回と予想"
                                            End If
                                        Case 1
                                            If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                                msg = "参謀の提言 " & myEnemyFleet.Name & "は白兵と予想"
                                            Else
                                                msg = "参謀の提言 " & myEnemyFleet.Name & "は旋回と予想"
                                            End If
                                        Case 2
                                            If myEnemyFleet.Shots > 0 Then
                                                If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                                    msg = "参謀の提言 " & myEnemyFleet.Name & "は砲撃と予想"
                                                Else
                                                    msg = "参謀の提言 " & myEnemyFleet.Name & "は白兵と予想"
                                                End If
                                            Else
                                                msg = "参謀の提言 " & myEnemyFleet.Name & "は白兵と予想"
                                            End If
                                    End Select
                                Else
                                    Select Case myFleetAction.GetValue
                                        Case 0
                                            msg = "参謀の提言 " & myEnemyFleet.Name & "は白兵と予想"
                                        Case 1
                                            msg = "参謀の提言 " & myEnemyFleet.Name & "は砲撃と予想"
                                        Case 2
                                            msg = "参謀の提言 " & myEnemyFleet.Name & "は旋回と予想"
                                    End Select
                                End If
                            Else
                                msg = ""
                            End If
                            If msg <> "" Then
                                Using g = Graphics.FromImage(Disp.Image)
                                    DrawBackground(g)
                                    DrawShipInfo(g)
                                    DrawEnemyShipInfo(g)
                                    DrawShip(g)
                                    DrawEnemyShip(g)
                                    DrawMessage(g, msg)
                                End Using
                            End If
                            Disp.Enabled = True
                            Exit Sub
                        ' Smokescreen ends the battle as an escape without any roll.
                        Case Tactic.Smokescreen
                            isEscaped = True
                            msg = GetTacticName(selected) & "に成功した"
                        Case Tactic.FalseSurrender
                            myAction = 1
                            enemyAction = 0
                            ' Slot 2 is FalseSurrender's (7 − 5). The round becomes player gunnery
                            ' against an enemy boarding.
                            myTacticUses(2).SetValue(0)
                            msg = GetTacticName(selected) & "に成功した"
                        Case Tactic.FalseBombardment
                            myAction = 0
                            enemyAction = 2
                            ' Slot 3 is FalseBombardment's (8 − 5). The round becomes a boarding
                            ' against a turning enemy, which still goes through the enemy's
                            ' evasion roll.
                            myTacticUses(3).SetValue(0)
                            msg = GetTacticName(selected) & "に成功した"
                        Case Tactic.Decoy
                            myAction = 2
                            enemyAction = 1
                            ' Slot 4 is Decoy's (9 − 5). The player turns while the enemy is made
                            ' to fire, so the shot is dodged.
                            myTacticUses(4).SetValue(0)
                            msg = GetTacticName(selected) & "に成功した"
                    End Select
            End Select

            ' Plain commands and tactics that changed the actions reach here. The buttons are
            ' hidden during the animation, and any tactic message is shown for a second first.
            If isEscaped = False Then
                For i = 0 To myCommandButtons.Length - 1
                    myCommandButtons(i).Visible = False
                Next i
                If msg <> "" Then
                    Using g = Graphics.FromImage(Disp.Image)
                        DrawBackground(g)
                        DrawShipInfo(g)
                        DrawEnemyShipInfo(g)
                        DrawShip(g)
                        DrawEnemyShip(g)
                        DrawMessage(g, msg, 1000)
                        Disp.Refresh()
                    End Using
                End If
                PlayFleetRound(myAction, enemyAction)
                For i = 0 To myCommandButtons.Length - 1
                    myCommandButtons(i).Visible = True
                Next i
                ' Defeat is checked first, so if both ships break in the same round the player
                ' loses. Durability is pinned to 0 for the caller.
                If myPlayer.Durability <= 0 OrElse myPlayer.Crew = 0 Then
                    myPlayer.Durability = 0
                    ShowMessage(myEnemyFleet.Name & "に敗北した", False)
                    RaiseEvent BattleEnded(myReturnMode, False)
                ElseIf myEnemyFleet.Durability <= 0 OrElse myEnemyFleet.Crew = 0 Then
                    ' Wiping out the crew captures the pirate ship: half the ship type's price
                    ' plus each cannon's price times the count. Example: a 10000 ship and 4
                    ' cannons at 500 pay 5000 + 2000 = 7000. Sinking it pays nothing.
                    If myEnemyFleet.Crew = 0 Then
                        Dim seatype As ProfileRecord = GameData.Index.GetShipType(myEnemyFleet.ShipTypeId)
                        Dim reward As Integer = seatype.Price \ 2
                        Dim weapon As Territory = GameData.Index.GetCannon(myEnemyFleet.CannonId)
                        reward = reward + weapon.Price * myEnemyFleet.Cannons
                        GameData.Text.AddMoney(reward)
                        ShowMessage(myEnemyFleet.Name & "に勝利した" & vbCrLf & "海賊船を売って" & CStr(reward) & "エニスを入手", False)
                    Else
                        ShowMessage(myEnemyFleet.Name & "に勝利した", False)
                    End If
                    RaiseEvent BattleEnded(myReturnMode, True)
                Else
                    ' The battle goes on: a new enemy action is planned and the hint logic runs
                    ' again. The hint is drawn over the last round frame without a full redraw.
                    ChooseFleetAction()
                    If GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Strategist) <> "なし" Then
                        Dim isSure As Boolean = False
                        If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) >= Calc.RandomBetween(CInt(myEnemyFleet.Level ^ 2 * 10), CInt(myEnemyFleet.Level ^ 2 * 30)) Then
                            isSure = True
                        ElseIf Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                            isSure = True
                        End If
                        If isSure = False Then
                            Select Case myFleetAction.GetValue
                                Case 0
                                    If myEnemyFleet.Shots > 0 Then
                                        If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                            msg = "参謀の提言 " & myEnemyFleet.Name & "は旋回と予想"
                                        Else
                                            msg = "参謀の提言 " & myEnemyFleet.Name & "は砲撃と予想"
                                        End If
                                    Else
                                        msg = "参謀の提言 " & myEnemyFleet.Name & "は旋回と予想"
                                    End If
                                Case 1
                                    If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                        msg = "参謀の提言 " & myEnemyFleet.Name & "は白兵と予想"
                                    Else
                                        msg = "参謀の提言 " & myEnemyFleet.Name & "は旋回と予想"
                                    End If
                                Case 2
                                    If myEnemyFleet.Shots > 0 Then
                                        If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                            msg = "参謀の提言 " & myEnemyFleet.Name & "は砲撃と予想"
                                        Else
                                            msg = "参謀の提言 " & myEnemyFleet.Name & "は白兵と予想"
                                        End If
                                    Else
                                        msg = "参謀の提言 " & myEnemyFleet.Name & "は白兵と予想"
                                    End If
                            End Select
                        Else
                            Select Case myFleetAction.GetValue
                                Case 0
                                    msg = "参謀の提言 " & myEnemyFleet.Name & "は白兵と予想"
                                Case 1
                                    msg = "参謀の提言 " & myEnemyFleet.Name & "は砲撃と予想"
                                Case 2
                                    msg = "参謀の提言 " & myEnemyFleet.Name & "は旋回と予想"
                            End Select
                        End If
                    Else
                        msg = ""
                    End If
                    If msg <> "" Then
                        Using g = Graphics.FromImage(Disp.Image)
                            DrawMessage(g, msg)
                        End Using
                    End If
                    Disp.Enabled = True
                End If
            Else
                ' Escape path: the success message is shown for a second, then a dialog with no
                ' text waits for the player before BattleEnded reports won = False.
                Using g = Graphics.FromImage(Disp.Image)
                    DrawBackground(g)
                    DrawShipInfo(g)
                    DrawEnemyShipInfo(g)
                    DrawShip(g)
                    DrawEnemyShip(g)
                    DrawMessage(g, msg, 1000)
                End Using
                ShowMessage("", False)
                RaiseEvent BattleEnded(myReturnMode, False)
            End If
        Else
            ' Monster branch: the same structure, with the monster's planned action and the
            ' monster-only tactics.
            enemyAction = CInt(myMonsterAction.GetValue)
            Select Case clickedAction
                Case 3
                    Dim ret As String = ShowSelect("どの計略を使いますか?", GetTacticList(), "計略", "ID", False, True)
                    If ret = "" Then Exit Sub
                    selected = CType(CInt(ret), Tactic)
                    Select Case selected
                        Case Tactic.Flee
                            ' A flee from a monster succeeds on the rate roll, after four
                            ' failures, or whenever the monster was about to dive. On failure the
                            ' player turns against a charge.
                            If GetSuccessRate(selected) >= Calc.RandomBetween(1, 100) OrElse myFleeCount.GetValue >= 4 OrElse myMonsterAction.GetValue = 0 Then
                                isEscaped = True
                                msg = GetTacticName(selected) & "に成功した"
                            Else
                                myAction = 2
                                enemyAction = 1
                                msg = GetTacticName(selected) & "に失敗した"
                                myFleeCount.AddValue(1)
                            End If
                        ' Intimidate forces a boarding against a dive on success, and a boarding
                        ' against a charge on failure.
                        Case Tactic.Intimidate
                            If GetSuccessRate(selected) >= Calc.RandomBetween(1, 100) Then
                                myAction = 0
                                enemyAction = 0
                                msg = GetTacticName(selected) & "に成功した"
                            Else
                                myAction = 0
                                enemyAction = 1
                                msg = GetTacticName(selected) & "に失敗した"
                            End If
                        ' FalseBait gives gunnery against a charge on success. On failure the
                        ' monster dives and the shells miss. A bait is used up either way.
                        Case Tactic.FalseBait
                            If GetSuccessRate(selected) >= Calc.RandomBetween(1, 100) Then
                                myAction = 1
                                enemyAction = 1
                                msg = GetTacticName(selected) & "に成功した"
                            Else
                                myAction = 1
                                enemyAction = 0
                                msg = GetTacticName(selected) & "に失敗した"
                            End If
                            myBaitUses(0).Subtract(1)
                        Case Tactic.ScatterBait
                            ' ScatterBait shares the flee counter: it succeeds after four failed
                            ' attempts of either kind, and otherwise exposes the player to a
                            ' charge while turning.
                            If GetSuccessRate(selected) >= Calc.RandomBetween(1, 100) OrElse myFleeCount.GetValue >= 4 Then
                                isEscaped = True
                                msg = GetTacticName(selected) & "に成功した"
                            Else
                                myAction = 2
                                enemyAction = 1
                                msg = GetTacticName(selected) & "に失敗した"
                                myFleeCount.AddValue(1)
                            End If
                            myBaitUses(1).Subtract(1)
                        ' Same healing rules as in fleet battles. Afterwards the monster plans
                        ' again and no round is fought.
                        Case Tactic.ShortRest
                            For i = 1 To myPlayer.InjuredCrew
                                If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Doctor) \ 3 >= Calc.RandomBetween(1, 100) Then
                                    healed = healed + 1
                                End If
                            Next i
                            If healed = 0 Then healed = 1
                            If healed > myPlayer.InjuredCrew Then healed = myPlayer.InjuredCrew
                            myPlayer.Crew = myPlayer.Crew + healed
                            myPlayer.InjuredCrew = myPlayer.InjuredCrew - healed
                            myTacticUses(0).SetValue(0)
                            msg = CStr(healed) & "人の船員の怪我が回復した"
                            If myPlayer.Crew = 0 Then
                                myCommandButtons(0).Active = False
                            Else
                                myCommandButtons(0).Active = True
                            End If
                            Using g = Graphics.FromImage(Disp.Image)
                                DrawBackground(g)
                                DrawShipInfo(g)
                                DrawShip(g)
                                DrawMonster(g)
                                DrawMonsterInfo(g)
                                DrawMessage(g, msg, 1000)
                                Disp.Refresh()
                            End Using
                            ChooseMonsterAction()
                            If GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Strategist) <> "なし" Then
                                Dim isSure As Boolean = False
                                ' The certainty threshold for the monster hint is Id × 10..30,
                                ' with the same coin-flip fallback as the fleet hint.
                                If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) >= Calc.RandomBetween(myMonster.Id * 10, myMonster.Id * 30) Then
                                    isSure = True
                                ElseIf Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                    isSure = True
                                End If
                                ' With only two monster actions, an uncertain hint swaps the
                                ' labels, so it names the action the monster did not choose.
                                If isSure = False Then
                                    Select Case myMonsterAction.GetValue
                                        Case 1
                                            msg = "参謀の提言 " & myMonster.Name & "は潜ると予想"
                                        Case 0
                                            msg = "参謀の提言 " & myMonster.Name & "は突撃と予想"
                                    End Select
                                Else
                                    Select Case myMonsterAction.GetValue
                                        Case 0
                                            msg = "参謀の提言 " & myMonster.Name & "は潜ると予想"
                                        Case 1
                                            msg = "参謀の提言 " & myMonster.Name & "は突撃と予想"
                                    End Select
                                End If
                            Else
                                msg = ""
                            End If
                            If msg <> "" Then
                                Using g = Graphics.FromImage(Disp.Image)
                                    DrawBackground(g)
                                    DrawShipInfo(g)
                                    DrawShip(g)
                                    DrawMonster(g)
                                    DrawMonsterInfo(g)
                                    DrawMessage(g, msg)
                                End Using
                            End If
                            Disp.Enabled = True
                            Exit Sub
                    End Select
            End Select

            If isEscaped = False Then
                For i = 0 To myCommandButtons.Length - 1
                    myCommandButtons(i).Visible = False
                Next i
                If msg <> "" Then
                    Using g = Graphics.FromImage(Disp.Image)
                        DrawBackground(g)
                        DrawShipInfo(g)
                        DrawShip(g)
                        DrawMonster(g)
                        DrawMonsterInfo(g)
                        DrawMessage(g, msg, 1000)
                    End Using
                End If
                PlayMonsterRound(myAction, enemyAction)
                For i = 0 To myCommandButtons.Length - 1
                    myCommandButtons(i).Visible = True
                Next i
                ' In return mode 1, running out of crew or hull loses the battle. Mode 2 counts
                ' only the hull. For other modes the player's losses do not end the battle here.
                If myReturnMode = 1 Then
                    If myPlayer.Durability <= 0 OrElse myPlayer.Crew <= 0 Then
                        ShowMessage(myMonster.Name & "に敗北した", False)
                        RaiseEvent BattleEnded(myReturnMode, False)
                        Exit Sub
                    End If
                End If
                If myReturnMode = 2 AndAlso myPlayer.Durability <= 0 Then
                    ShowMessage(myMonster.Name & "に敗北した", False)
                    RaiseEvent BattleEnded(myReturnMode, False)
                ElseIf myMonster.HitPoints <= 0 Then
                    ShowMessage(myMonster.Name & "に勝利した", False)
                    RaiseEvent BattleEnded(myReturnMode, True)
                Else
                    ' The monster plans its next action and the hint logic repeats before input is
                    ' re-enabled.
                    ChooseMonsterAction()
                    If GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Strategist) <> "なし" Then
                        Dim isSure As Boolean = False
                        If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) >= Calc.RandomBetween(myMonster.Id * 10, myMonster.Id * 30) Then
                            isSure = True
                        ElseIf Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                            isSure = True
                        End If
                        If isSure = False Then
                            Select Case myMonsterAction.GetValue
                                Case 1
                                    msg = "参謀の提言 " & myMonster.Name & "は潜ると予想"
                                Case 0
                                    msg = "参謀の提言 " & myMonster.Name & "は突撃と予想"
                            End Select
                        Else
                            Select Case myMonsterAction.GetValue
                                Case 0
                                    msg = "参謀の提言 " & myMonster.Name & "は潜ると予想"
                                Case 1
                                    msg = "参謀の提言 " & myMonster.Name & "は突撃と予想"
                            End Select
                        End If
                    Else
                        msg = ""
                    End If
                    If msg <> "" Then
                        Using g = Graphics.FromImage(Disp.Image)
                            DrawMessage(g, msg)
                        End Using
                    End If
                    Disp.Enabled = True
                End If
            Else
                ' Escaping a monster follows the same message, empty dialog and BattleEnded(False)
                ' sequence as escaping a fleet.
                Using g = Graphics.FromImage(Disp.Image)
                    DrawBackground(g)
                    DrawShipInfo(g)
                    DrawShip(g)
                    DrawMonster(g)
                    DrawMonsterInfo(g)
                    DrawMessage(g, msg, 1000)
                End Using
                ShowMessage("", False)
                RaiseEvent BattleEnded(myReturnMode, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows text in a dialog centred over a dimmed snapshot of the screen and blocks until it
    ''' closes. It returns whether the dialog was accepted and re-enables Disp afterwards.
    ''' </summary>
    Private Function ShowMessage(text As String, Optional asQuestion As Boolean = False) As Boolean
        Disp.Enabled = False
        Dim back As Bitmap
        Dim pos As Point
        Dim dialogSize As Size = New Size(640, 320)
        pos = New Point((Disp.Width - dialogSize.Width) \ 2, (Disp.Height - dialogSize.Height) \ 2)
        Dim result As Boolean
        ' The current screen is captured, then darkened and framed in gold inside the dialog area,
        ' so the dialog appears to float over the battle.
        back = Overlays.CaptureImage(Disp)
        Calc.FillShade(back, pos, dialogSize, Color.Black, 50)
        Calc.DrawFrame(back, pos, dialogSize, Color.Gold, 1)
        ' The flag must be set before the dialog exists, because cMSG_Closed clears it and ends
        ' the loop below.
        myWaiting = True
        cMSG = New Overlays.ConfirmDialog(GameData.MainForm, pos, dialogSize, back, "はい", "いいえ")
        cMSG.ShowMessage(text, False, False, 10)
        Application.DoEvents()
        ' Polls every 100 ms and pumps messages so the dialog can be used while this method stays
        ' on the call stack. The loop ends only through cMSG_Closed.
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While myWaiting
        Application.DoEvents()
        ' The answer is read after the loop and before CloseDialog, while cMSG still holds it.
        result = cMSG.IsAccepted()
        Disp.BringToFront()
        cMSG.CloseDialog()
        cMSG = Nothing
        back.Dispose()
        Disp.Enabled = True
        Return result
    End Function

    ''' <summary>
    ''' Shows a selection list (800 by 450) over the dimmed screen and blocks like ShowMessage. It
    ''' returns the keyName value of the chosen row, which is the tactic id here, or an empty string
    ''' when cancelled.
    ''' </summary>
    Private Function ShowSelect(text As String, items As ArrayList, header As String, keyName As String, Optional multiSelect As Boolean = False, Optional allowCancel As Boolean = True) As String
        Disp.Enabled = False
        Dim back As Bitmap
        Dim pos As Point
        Dim dialogSize As Size = New Size(800, 450)
        pos = New Point((Disp.Width - dialogSize.Width) \ 2, (Disp.Height - dialogSize.Height) \ 2)
        Dim ret As String
        back = Overlays.CaptureImage(Disp)
        Calc.FillShade(back, pos, dialogSize, Color.Black, 50)
        Calc.DrawFrame(back, pos, dialogSize, Color.Gold, 1)
        myWaiting = True
        cMSG = New Overlays.ConfirmDialog(GameData.MainForm, pos, dialogSize, back, "はい", "いいえ")
        cMSG.ShowMessage(text, items, header, keyName, multiSelect, allowCancel, 16)
        Application.DoEvents()
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While myWaiting
        ' Only an accepted dialog yields a value. Declining gives the empty string that callers
        ' treat as cancel.
        If cMSG.IsAccepted() Then
            ret = cMSG.SelectValue()
        Else
            ret = ""
        End If
        cMSG.CloseDialog()
        cMSG = Nothing
        Disp.Enabled = True
        back.Dispose()
        Disp.BringToFront()
        Return ret
    End Function

    Private Sub Disp_Click(sender As Object, e As EventArgs) Handles Disp.Click
    End Sub

    ''' <summary>
    ''' Closing the dialog ends whichever wait loop in ShowMessage or ShowSelect is currently
    ''' polling myWaiting.
    ''' </summary>
    Private Sub cMSG_Closed() Handles cMSG.Closed
        myWaiting = False
    End Sub
End Class
