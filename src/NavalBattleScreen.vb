Public Class NavalBattleScreen
    '海戦制御用のクラスです
    Public Delegate Sub BattleEndedHandler(ReturnFLG As Integer, ResultFLG As Boolean)
    Public Event BattleEnded As BattleEndedHandler

    Private WithEvents Disp As PictureBox
    Private myPersonnel As PlayerStats
    Private mySeaship As ProfileRecord
    Private myEnemyShip As EnemyFleet
    Private myEnemySeatype As ProfileRecord
    Private myPersonFont1 As Font = New Font("MS UI Gothic", 14)
    Private myPersonFont2 As Font = New Font("MS UI Gothic", 12)
    Private myInfoFont1 As Font = New Font("MS UI Gothic", 16, FontStyle.Bold)
    Private Const EnemyX As Integer = 800
    Private Const PlayerX As Integer = 280
    Private Const BaseY As Integer = 500
    Private myEnemy As EnemyShip
    Private myEnemyBase As RecordLine
    Private myPart(3) As ActionButton
    Private myShipArc As ArcPath
    Private myEnemyArc As ArcPath
    Private myMonsterArc As ArcPath
    Private myTacticUses(4) As Counter
    Private myBaitUses(1) As Counter
    Private myIntel(2) As Counter
    Private myFleeCount As Counter
    Private myFleetAction As Counter
    Private myMonsterAction As Counter
    Private WithEvents cMSG As Overlays.ConfirmDialog
    Private myWaiting As Boolean = False
    Private myReturnFLG As Integer
    Private myIsWar As Boolean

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

    Private Structure ArcPath
        Dim Position As Point
        Dim PreviousPosition As Point
        Dim Angle As Double
        Dim OriginX As Integer
        Dim OriginY As Integer
        Dim IsMovingForward As Boolean
        Dim IsReversed As Boolean
        Dim Progress As Integer
        Dim Range As Integer
        Dim ArcHeight As Integer
        Dim [Step] As Integer
    End Structure

    Private Function GetTacticName(e As Tactic) As String
        Dim name As String = ""
        Select Case e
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

    Private Sub GetTacticDescription(e As Tactic, ByRef success As String, ByRef failure As String)
        Select Case e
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

    Private Function GetTacticList() As ArrayList
        Dim item As Row
        Dim list As ArrayList = New ArrayList
        item = New Row(6)
        With item
            .SetCell(0, CStr(0)) : .SetCell(1, GetTacticName(Tactic.Flee)) : .SetCell(2, "") : .SetCell(3, CStr(GetSuccessRate(Tactic.Flee))) : .SetCell(4, "") : .SetCell(5, "") : .SetCell(6, CStr(1))
        End With
        list.Add(item)

        Dim rate As Integer
        Dim limit As String
        limit = ""
        rate = 0
        Dim desc(1) As String
        If myIsWar = True Then
            Dim i As Integer
            Dim Flag As Boolean
            For i = Tactic.Taunt To Tactic.Decoy
                Flag = False
                Select Case i
                    Case Tactic.Taunt, Tactic.PowerStrike, Tactic.Truce
                        If GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Strategist) <> "なし" Then
                            If i = Tactic.PowerStrike Then
                                If myPersonnel.Crew > 0 Then Flag = True
                            ElseIf i = Tactic.Truce Then
                                If GameData.Text.Money > 0 Then Flag = True
                            Else
                                Flag = True
                            End If
                            rate = GetSuccessRate(CType(i, Tactic))
                            limit = "無制限"
                        End If
                    Case Tactic.ShortRest
                        If myPersonnel.HasInfirmary = True AndAlso GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Doctor) <> "なし" Then
                            If myTacticUses(i - 5).GetValue = 1 Then
                                If myPersonnel.InjuredCrew > 0 Then
                                    Flag = True
                                    limit = "1"
                                    rate = 100
                                End If
                            End If
                        End If
                    Case Tactic.Smokescreen, Tactic.FalseSurrender, Tactic.FalseBombardment, Tactic.Decoy
                        If myPersonnel.HasWorkshop Then
                            If myTacticUses(i - 5).GetValue = 1 Then
                                If i = Tactic.FalseSurrender Then
                                    If myPersonnel.Shots > 0 Then
                                        Flag = True
                                    End If
                                ElseIf i = Tactic.FalseBombardment Then
                                    If myPersonnel.Crew > 0 Then
                                        Flag = True
                                    End If
                                Else
                                    Flag = True
                                End If
                                limit = "1"
                                rate = 100
                            End If
                        End If
                End Select
                If Flag = True Then
                    Call GetTacticDescription(CType(i, Tactic), desc(0), desc(1))
                    item = New Row(6)
                    With item
                        .SetCell(0, CStr(0)) : .SetCell(1, GetTacticName(CType(i, Tactic))) : .SetCell(2, limit) : .SetCell(3, CStr(rate)) : .SetCell(4, desc(0)) : .SetCell(5, desc(1)) : .SetCell(6, CStr(i))
                    End With
                    list.Add(item)
                End If
            Next i
        Else
            If myPersonnel.HasInfirmary = True AndAlso GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Doctor) <> "なし" Then
                If myTacticUses(0).GetValue = 1 Then
                    If myPersonnel.InjuredCrew > 0 Then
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
            Dim Flag As Boolean
            For i = Tactic.FalseBait To Tactic.Intimidate
                Flag = False
                Select Case i
                    Case Tactic.FalseBait
                        If myPersonnel.HasWorkshop AndAlso myBaitUses(i - 10).GetValue > 0 Then
                            If i = Tactic.FalseBait AndAlso myPersonnel.Shots > 0 Then
                                Flag = True
                            End If
                            rate = GetSuccessRate(CType(i, Tactic))
                            limit = CStr(myBaitUses(i - 10).GetValue)
                        End If
                    Case Tactic.ScatterBait
                        If myPersonnel.HasGalley AndAlso myBaitUses(i - 10).GetValue > 0 Then
                            Flag = True
                            rate = GetSuccessRate(CType(i, Tactic))
                            limit = CStr(myBaitUses(i - 10).GetValue)
                        End If
                    Case Tactic.Intimidate
                        If myPersonnel.HasWorkshop AndAlso myPersonnel.Crew > 0 Then
                            Flag = True
                        End If
                        rate = GetSuccessRate(CType(i, Tactic))
                        limit = "無制限"
                End Select
                If Flag = True Then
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

    Private Function GetTruceCost() As Integer
        Dim retv As Integer
        retv = 5000 * Calc.RandomBetween(CInt(myEnemySeatype.SizeClass ^ 2), CInt(myEnemySeatype.SizeClass ^ 3)) + myEnemyShip.Durability * 1000 + myEnemyShip.Crew * 100
        Return retv
    End Function

    Private Function GetSuccessRate(e As Tactic) As Integer
        Dim retv As Integer = 100
        Dim cf As Integer = GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) \ 5
        Select Case e
            Case Tactic.Flee
                retv = 20
                If myIsWar = True Then
                    Select Case myEnemySeatype.SizeClass
                        Case 1
                            Select Case cf
                                Case Is <= 20 : retv = retv + 5
                                Case Is <= 50 : retv = retv + 10
                                Case Is <= 100 : retv = retv + 20
                                Case Is <= 200 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                        Case 2
                            Select Case cf
                                Case Is <= 50 : retv = retv + 5
                                Case Is <= 100 : retv = retv + 10
                                Case Is <= 200 : retv = retv + 20
                                Case Is <= 350 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                        Case 3
                            Select Case cf
                                Case Is <= 100 : retv = retv + 5
                                Case Is <= 200 : retv = retv + 10
                                Case Is <= 350 : retv = retv + 20
                                Case Is <= 600 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                    End Select
                Else
                    Select Case myEnemy.SizeClass
                        Case 1
                            Select Case cf
                                Case Is <= 10 : retv = retv + 5
                                Case Is <= 30 : retv = retv + 10
                                Case Is <= 75 : retv = retv + 20
                                Case Is <= 125 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                        Case 2
                            Select Case cf
                                Case Is <= 20 : retv = retv + 5
                                Case Is <= 50 : retv = retv + 10
                                Case Is <= 100 : retv = retv + 20
                                Case Is <= 200 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                        Case 3
                            Select Case cf
                                Case Is <= 50 : retv = retv + 5
                                Case Is <= 100 : retv = retv + 10
                                Case Is <= 200 : retv = retv + 20
                                Case Is <= 350 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                        Case 4
                            Select Case cf
                                Case Is <= 100 : retv = retv + 5
                                Case Is <= 200 : retv = retv + 10
                                Case Is <= 350 : retv = retv + 20
                                Case Is <= 600 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                        Case 5
                            Select Case cf
                                Case Is <= 150 : retv = retv + 5
                                Case Is <= 250 : retv = retv + 10
                                Case Is <= 450 : retv = retv + 20
                                Case Is <= 750 : retv = retv + 30
                                Case Else : retv = retv + 45
                            End Select
                    End Select
                    If myEnemyBase.HitPoints > myEnemy.HitPoints Then
                        Dim ratio As Double
                        ratio = myEnemy.HitPoints / myEnemyBase.HitPoints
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
            Case Tactic.Taunt
                retv = 40
                Select Case myEnemySeatype.SizeClass
                    Case 1
                        Select Case cf
                            Case Is <= 35 : retv = retv + 5
                            Case Is <= 70 : retv = retv + 10
                            Case Is <= 125 : retv = retv + 20
                            Case Is <= 250 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 2
                        Select Case cf
                            Case Is <= 70 : retv = retv + 5
                            Case Is <= 125 : retv = retv + 10
                            Case Is <= 250 : retv = retv + 20
                            Case Is <= 400 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 3
                        Select Case cf
                            Case Is <= 125 : retv = retv + 5
                            Case Is <= 250 : retv = retv + 10
                            Case Is <= 400 : retv = retv + 20
                            Case Is <= 700 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                End Select
            Case Tactic.PowerStrike
                retv = 30
                Select Case myEnemySeatype.SizeClass
                    Case 1
                        Select Case cf
                            Case Is <= 30 : retv = retv + 5
                            Case Is <= 65 : retv = retv + 10
                            Case Is <= 115 : retv = retv + 20
                            Case Is <= 220 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 2
                        Select Case cf
                            Case Is <= 65 : retv = retv + 5
                            Case Is <= 115 : retv = retv + 10
                            Case Is <= 220 : retv = retv + 20
                            Case Is <= 375 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 3
                        Select Case cf
                            Case Is <= 115 : retv = retv + 5
                            Case Is <= 220 : retv = retv + 10
                            Case Is <= 375 : retv = retv + 20
                            Case Is <= 650 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                End Select
            Case Tactic.Truce
                retv = 50
                Select Case myEnemySeatype.SizeClass
                    Case 1
                        Select Case cf
                            Case Is <= 25 : retv = retv + 5
                            Case Is <= 55 : retv = retv + 10
                            Case Is <= 110 : retv = retv + 20
                            Case Is <= 210 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 2
                        Select Case cf
                            Case Is <= 55 : retv = retv + 5
                            Case Is <= 110 : retv = retv + 10
                            Case Is <= 210 : retv = retv + 20
                            Case Is <= 360 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 3
                        Select Case cf
                            Case Is <= 110 : retv = retv + 5
                            Case Is <= 210 : retv = retv + 10
                            Case Is <= 360 : retv = retv + 20
                            Case Is <= 625 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                End Select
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
                retv = 65
                Select Case myEnemy.SizeClass
                    Case 1
                        Select Case cf
                            Case Is <= 10 : retv = retv + 5
                            Case Is <= 30 : retv = retv + 10
                            Case Is <= 75 : retv = retv + 20
                            Case Is <= 125 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 2
                        Select Case cf
                            Case Is <= 20 : retv = retv + 5
                            Case Is <= 50 : retv = retv + 10
                            Case Is <= 100 : retv = retv + 20
                            Case Is <= 200 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 3
                        Select Case cf
                            Case Is <= 50 : retv = retv + 5
                            Case Is <= 100 : retv = retv + 10
                            Case Is <= 200 : retv = retv + 20
                            Case Is <= 350 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 4
                        Select Case cf
                            Case Is <= 100 : retv = retv + 5
                            Case Is <= 200 : retv = retv + 10
                            Case Is <= 350 : retv = retv + 20
                            Case Is <= 600 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 5
                        Select Case cf
                            Case Is <= 150 : retv = retv + 5
                            Case Is <= 250 : retv = retv + 10
                            Case Is <= 450 : retv = retv + 20
                            Case Is <= 750 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                End Select
            Case Tactic.ScatterBait
                retv = 40
                Select Case myEnemy.SizeClass
                    Case 1
                        Select Case cf
                            Case Is <= 10 : retv = retv + 5
                            Case Is <= 30 : retv = retv + 10
                            Case Is <= 75 : retv = retv + 20
                            Case Is <= 125 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 2
                        Select Case cf
                            Case Is <= 20 : retv = retv + 5
                            Case Is <= 50 : retv = retv + 10
                            Case Is <= 100 : retv = retv + 20
                            Case Is <= 200 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 3
                        Select Case cf
                            Case Is <= 50 : retv = retv + 5
                            Case Is <= 100 : retv = retv + 10
                            Case Is <= 200 : retv = retv + 20
                            Case Is <= 350 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 4
                        Select Case cf
                            Case Is <= 100 : retv = retv + 5
                            Case Is <= 200 : retv = retv + 10
                            Case Is <= 350 : retv = retv + 20
                            Case Is <= 600 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 5
                        Select Case cf
                            Case Is <= 150 : retv = retv + 5
                            Case Is <= 250 : retv = retv + 10
                            Case Is <= 450 : retv = retv + 20
                            Case Is <= 750 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                End Select
                If myEnemyBase.HitPoints > myEnemy.HitPoints Then
                    Dim ratio As Double
                    ratio = myEnemy.HitPoints / myEnemyBase.HitPoints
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
            Case Tactic.Intimidate
                retv = 50
                Select Case myEnemy.SizeClass
                    Case 1
                        Select Case cf
                            Case Is <= 10 : retv = retv + 5
                            Case Is <= 30 : retv = retv + 10
                            Case Is <= 75 : retv = retv + 20
                            Case Is <= 125 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 2
                        Select Case cf
                            Case Is <= 20 : retv = retv + 5
                            Case Is <= 50 : retv = retv + 10
                            Case Is <= 100 : retv = retv + 20
                            Case Is <= 200 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 3
                        Select Case cf
                            Case Is <= 50 : retv = retv + 5
                            Case Is <= 100 : retv = retv + 10
                            Case Is <= 200 : retv = retv + 20
                            Case Is <= 350 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 4
                        Select Case cf
                            Case Is <= 100 : retv = retv + 5
                            Case Is <= 200 : retv = retv + 10
                            Case Is <= 350 : retv = retv + 20
                            Case Is <= 600 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                    Case 5
                        Select Case cf
                            Case Is <= 150 : retv = retv + 5
                            Case Is <= 250 : retv = retv + 10
                            Case Is <= 450 : retv = retv + 20
                            Case Is <= 750 : retv = retv + 30
                            Case Else : retv = retv + 45
                        End Select
                End Select
        End Select
        If retv > 100 Then retv = 100
        Return retv
    End Function

    Private Function GetShipDirection(e As Double) As String
        Dim degree As Double = e * 180 / Math.PI
        Select Case degree
            Case 10 To 170 : Return "東"
            Case -170 To -10 : Return "西"
            Case -10 To 10 : Return "北"
            Case Else : Return "南"
        End Select
    End Function
    Private Function GetEnemyDirection(e As Double) As String
        Dim degree As Double = e * 180 / Math.PI
        Select Case degree
            Case 10 To 170 : Return "西"
            Case -170 To -10 : Return "東"
            Case -10 To 10 : Return "北"
            Case Else : Return "南"
        End Select
    End Function

    Private Sub SetupShipTurn()
        Dim shipSize As Size
        shipSize = GameData.Images.GetImageSize(mySeaship.Name & "東")
        myShipArc.IsMovingForward = False : myShipArc.IsReversed = False : myShipArc.Angle = 0
        myShipArc.Progress = 40 : myShipArc.PreviousPosition.X = 0 : myShipArc.PreviousPosition.Y = 0 : myShipArc.Range = 180 : myShipArc.ArcHeight = 80
        myShipArc.OriginX = PlayerX - myShipArc.Progress
        myShipArc.OriginY = BaseY - myShipArc.ArcHeight - shipSize.Height \ 2
        myShipArc.Step = 10
    End Sub
    Private Sub SetupEnemyTurn()
        Dim shipSize As Size
        shipSize = GameData.Images.GetImageSize(myEnemySeatype.Name & "東")
        myEnemyArc.IsMovingForward = True : myEnemyArc.IsReversed = False : myEnemyArc.Angle = 0
        myEnemyArc.Progress = -40 : myEnemyArc.PreviousPosition.X = 0 : myEnemyArc.PreviousPosition.Y = 0 : myEnemyArc.Range = 180 : myEnemyArc.ArcHeight = 80
        myEnemyArc.OriginX = EnemyX - myEnemyArc.Progress
        myEnemyArc.OriginY = BaseY - myEnemyArc.ArcHeight - shipSize.Height \ 2
        myEnemyArc.Step = 10
    End Sub
    Private Sub SetupShipBoarding()
        Dim shipSize As Size
        shipSize = GameData.Images.GetImageSize(mySeaship.Name & "東")
        myShipArc.IsMovingForward = False : myShipArc.IsReversed = False : myShipArc.Angle = 0
        myShipArc.Progress = -120 : myShipArc.PreviousPosition.X = 0 : myShipArc.PreviousPosition.Y = 0 : myShipArc.Range = 300 : myShipArc.ArcHeight = 40
        myShipArc.OriginX = PlayerX - myShipArc.Progress
        myShipArc.OriginY = BaseY - myShipArc.ArcHeight - shipSize.Height \ 2
        myShipArc.Step = 30
    End Sub
    Private Sub SetupEnemyBoarding()
        Dim shipSize As Size
        shipSize = GameData.Images.GetImageSize(myEnemySeatype.Name & "東")
        myEnemyArc.IsMovingForward = True : myEnemyArc.IsReversed = False : myEnemyArc.Angle = 0
        myEnemyArc.Progress = 120 : myEnemyArc.PreviousPosition.X = 0 : myEnemyArc.PreviousPosition.Y = 0 : myEnemyArc.Range = 300 : myEnemyArc.ArcHeight = 40
        myEnemyArc.OriginX = EnemyX - myEnemyArc.Progress
        myEnemyArc.OriginY = BaseY - myEnemyArc.ArcHeight - shipSize.Height \ 2
        myEnemyArc.Step = 30
    End Sub
    Private Sub SetupShipGunnery()
        Dim shipSize As Size
        shipSize = GameData.Images.GetImageSize(mySeaship.Name & "東")
        myShipArc.IsMovingForward = False : myShipArc.IsReversed = False : myShipArc.Angle = 0
        myShipArc.Progress = 0 : myShipArc.PreviousPosition.X = 0 : myShipArc.PreviousPosition.Y = 0 : myShipArc.Range = 60 : myShipArc.ArcHeight = 100
        myShipArc.OriginX = PlayerX - myShipArc.Progress
        myShipArc.OriginY = BaseY - myShipArc.ArcHeight - shipSize.Height \ 2
        myShipArc.Step = 10
    End Sub
    Private Sub SetupEnemyGunnery()
        Dim shipSize As Size
        shipSize = GameData.Images.GetImageSize(myEnemySeatype.Name & "東")
        myEnemyArc.IsMovingForward = True : myEnemyArc.IsReversed = False : myEnemyArc.Angle = 0
        myEnemyArc.Progress = 0 : myEnemyArc.PreviousPosition.X = 0 : myEnemyArc.PreviousPosition.Y = 0 : myEnemyArc.Range = 60 : myEnemyArc.ArcHeight = 100
        myEnemyArc.OriginX = EnemyX - myEnemyArc.Progress
        myEnemyArc.OriginY = BaseY - myEnemyArc.ArcHeight - shipSize.Height \ 2
        myEnemyArc.Step = 10
    End Sub
    Private Sub SetupMonsterCharge()
        Dim monsterSize As Size
        monsterSize = GameData.Images.GetImageSize(myEnemy.Name)
        myMonsterArc.Step = 30 : myMonsterArc.Progress = 0 : myMonsterArc.IsMovingForward = False : myMonsterArc.PreviousPosition.X = 0 : myMonsterArc.PreviousPosition.Y = 0
        myMonsterArc.Range = 360 : myMonsterArc.OriginX = EnemyX : myMonsterArc.OriginY = BaseY - monsterSize.Height \ 2
    End Sub
    Private Sub SetupMonsterDive()
        Dim monsterSize As Size
        monsterSize = GameData.Images.GetImageSize(myEnemy.Name)
        myMonsterArc.Step = 0 : myMonsterArc.Progress = 0 : myMonsterArc.IsMovingForward = False : myMonsterArc.PreviousPosition.X = 0 : myMonsterArc.PreviousPosition.Y = 0
        myMonsterArc.Range = 0 : myMonsterArc.OriginX = EnemyX : myMonsterArc.OriginY = BaseY - monsterSize.Height \ 2
    End Sub

    Private Function GetShipGunDamage() As Integer
        Dim retv As Integer
        Dim Damage As Integer
        Dim arms As Integer
        Damage = 0
        arms = 0
        Dim repi As Integer
        Dim sr As Territory
        sr = GameData.Index.GetCannon(myPersonnel.CannonId)
        Damage = Calc.RandomBetween(sr.Power \ 2, sr.Power)
        If Damage = 0 Then Damage = 1
        If myPersonnel.Cannons > myPersonnel.Shots Then
            arms = myPersonnel.Shots
        Else
            arms = myPersonnel.Cannons
        End If
        repi = GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Gunner)
        Dim rst As Integer = myEnemySeatype.Handling * mySeaship.RequiredSkill

        Dim i As Integer
        For i = 1 To arms
            If Calc.RandomBetween(repi \ 5, repi) >= Calc.RandomBetween(rst \ 5, CInt(rst * 1.5)) Then
                If myPersonnel.HasPowderRoom = True Then
                    Damage = Damage + Calc.RandomBetween(2, CInt(Fix(sr.Power * 1.5)))
                Else
                    Damage = Damage + Calc.RandomBetween(1, sr.Power)
                End If
            End If
        Next i
        retv = Damage
        Return retv
    End Function
    Private Function GetEnemyGunDamage() As Integer
        Dim retv As Integer
        Dim Damage As Integer
        Dim arms As Integer
        Damage = 0
        arms = 0
        Dim repi As Integer
        Dim sr As Territory
        sr = GameData.Index.GetCannon(myEnemyShip.CannonId)
        Damage = Calc.RandomBetween(sr.Power \ 2, sr.Power)
        If Damage = 0 Then Damage = 1

        If myEnemyShip.Shots < myEnemyShip.Cannons Then
            arms = myEnemyShip.Shots
        Else
            arms = myEnemyShip.Cannons
        End If
        repi = myEnemyShip.GunnerySkill
        Dim rst As Integer = mySeaship.Handling * myEnemySeatype.RequiredSkill

        Dim i As Integer
        For i = 1 To arms
            If Calc.RandomBetween(repi \ 5, repi) >= Calc.RandomBetween(rst \ 5, CInt(rst * 1.5)) Then
                Damage = Damage + Calc.RandomBetween(1, sr.Power)
            End If
        Next i
        retv = Damage
        Return retv
    End Function
    Private Function GetEnemyCrewLoss() As Integer
        Dim retv As Integer
        Dim Damage As Integer
        Damage = 0
        Dim repi As Double = GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Swordsman) / myEnemyShip.BoardingSkill
        If repi > 3 Then
            repi = 3
        ElseIf repi < 0.3 Then
            repi = 0.3
        End If

        Damage = 0
        Dim i As Integer
        For i = 1 To myPersonnel.Crew
            If Calc.RandomBetween(1, 100) <= 10 * repi Then
                Damage = Damage + 1
            End If
        Next i
        If Damage = 0 Then
            Damage = 1
        ElseIf Damage > myEnemyShip.Crew Then
            Damage = myEnemyShip.Crew
        End If
        retv = Damage
        Return retv
    End Function
    Private Function GetShipCrewLoss() As Integer
        Dim retv As Integer
        Dim Damage As Integer
        Damage = 0

        Dim repi As Double = myEnemyShip.BoardingSkill / GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Swordsman)
        If repi > 3 Then
            repi = 3
        ElseIf repi < 0.3 Then
            repi = 0.3
        End If

        Damage = 0
        Dim i As Integer
        For i = 1 To myEnemyShip.Crew
            If Calc.RandomBetween(1, 100) <= 10 * repi Then
                Damage = Damage + 1
            End If
        Next i
        If Damage = 0 Then
            Damage = 1
        ElseIf Damage > myPersonnel.Crew Then
            Damage = myPersonnel.Crew
        End If
        retv = Damage
        Return retv
    End Function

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
                        If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Swordsman) >= myEnemyShip.BoardingSkill Then
                            amount = GetEnemyCrewLoss()
                            myEnemyShip.Crew = myEnemyShip.Crew - amount
                            msg = myEnemyShip.Name & "の" & CStr(amount) & "人が怪我しました"
                            If myEnemyShip.Crew > 0 Then
                                amount = GetShipCrewLoss()
                                myPersonnel.Crew = myPersonnel.Crew - amount
                                myPersonnel.InjuredCrew = myPersonnel.InjuredCrew + amount
                                msg = msg & vbCrLf & myPersonnel.ShipName & "の" & CStr(amount) & "人が怪我しました"
                            End If
                        Else
                            amount = GetShipCrewLoss()
                            myPersonnel.Crew = myPersonnel.Crew - amount
                            myPersonnel.InjuredCrew = myPersonnel.InjuredCrew + amount
                            msg = myPersonnel.ShipName & "の" & CStr(amount) & "人が怪我しました"
                            If myPersonnel.Crew > 0 Then
                                amount = GetEnemyCrewLoss()
                                myEnemyShip.Crew = myEnemyShip.Crew - amount
                                msg = msg & vbCrLf & myEnemyShip.Name & "の" & CStr(amount) & "人が怪我しました"
                            End If
                        End If
                    Case 1
                        If myEnemyShip.Shots > 0 Then
                            amount = GetEnemyGunDamage()
                            myPersonnel.Durability = myPersonnel.Durability - amount
                            msg = myPersonnel.ShipName & "の船体に" & CStr(amount) & "のダメージ"
                        Else
                            msg = myEnemyShip.Name & "は砲弾がない"
                        End If
                    Case 2
                        Dim mod1 As Integer = CInt(Fix(GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) / 10 * mySeaship.Handling))
                        Dim f1 As Boolean = False
                        Select Case myEnemySeatype.SizeClass
                            Case 1
                                If Calc.RandomBetween(mod1 \ 3, mod1) < myEnemySeatype.Handling * Calc.RandomBetween(2, 4) Then f1 = True
                            Case 2
                                If Calc.RandomBetween(mod1 \ 3, mod1) < myEnemySeatype.Handling * Calc.RandomBetween(3, 7) Then f1 = True
                            Case 3
                                If Calc.RandomBetween(mod1 \ 3, mod1) < myEnemySeatype.Handling * Calc.RandomBetween(5, 12) Then f1 = True
                        End Select
                        If f1 = False Then
                            amount = GetEnemyCrewLoss()
                            myEnemyShip.Crew = myEnemyShip.Crew - amount
                            msg = myEnemyShip.Name & "の船員" & CStr(amount) & "人が怪我しました"
                        Else
                            msg = myPersonnel.ShipName & "の攻撃は避けられた"
                        End If
                End Select

            Case 1
                Select Case enemyAction
                    Case 0
                        amount = GetShipGunDamage()
                        myEnemyShip.Durability = myEnemyShip.Durability - amount
                        msg = myEnemyShip.Name & "の船体に" & CStr(amount) & "のダメージ"
                    Case 1
                        Dim sr As Territory
                        sr = GameData.Index.GetCannon(myPersonnel.CannonId)
                        If sr.Power >= myEnemyShip.CannonPower Then
                            amount = GetShipGunDamage()
                            myEnemyShip.Durability = myEnemyShip.Durability - amount
                            msg = myEnemyShip.Name & "の船体に" & CStr(amount) & "のダメージ"
                            If myEnemyShip.Durability > 0 AndAlso myEnemyShip.Shots > 0 Then
                                amount = GetEnemyGunDamage()
                                myPersonnel.Durability = myPersonnel.Durability - amount
                                msg = msg & vbCrLf & myPersonnel.ShipName & "の船体に" & CStr(amount) & "のダメージ"
                            ElseIf myEnemyShip.Shots <= 0 AndAlso myEnemyShip.Durability > 0 Then
                                msg = msg & vbCrLf & myEnemyShip.Name & "は砲弾がない"
                            End If
                        Else
                            If myEnemyShip.Shots > 0 Then
                                amount = GetEnemyGunDamage()
                                myPersonnel.Durability = myPersonnel.Durability - amount
                                msg = myPersonnel.ShipName & "の船体に" & CStr(amount) & "のダメージ"
                            Else
                                msg = myEnemyShip.Name & "は砲弾がない"
                            End If
                            If myPersonnel.Crew > 0 AndAlso myPersonnel.Durability > 0 Then
                                amount = GetShipGunDamage()
                                myEnemyShip.Durability = myEnemyShip.Durability - amount
                                msg = msg & vbCrLf & myEnemyShip.Name & "の船体に" & CStr(amount) & "のダメージ"
                            End If
                        End If
                    Case 2
                        msg = myEnemyShip.Name & "に当たらなかった"
                End Select

            Case 2
                Select Case enemyAction
                    Case 0
                        Dim mod1 As Integer = CInt(Fix(GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) / 15 * mySeaship.Handling))
                        Dim f1 As Boolean = False
                        Select Case myEnemySeatype.SizeClass
                            Case 1
                                If Calc.RandomBetween(mod1 \ 3, mod1) >= myEnemySeatype.Handling * Calc.RandomBetween(2, 10) Then f1 = True
                            Case 2
                                If Calc.RandomBetween(mod1 \ 3, mod1) >= myEnemySeatype.Handling * Calc.RandomBetween(10, 25) Then f1 = True
                            Case 3
                                If Calc.RandomBetween(mod1 \ 3, mod1) >= myEnemySeatype.Handling * Calc.RandomBetween(15, 40) Then f1 = True
                        End Select

                        If f1 = False Then
                            amount = GetShipCrewLoss()
                            myPersonnel.Crew = myPersonnel.Crew - amount
                            myPersonnel.InjuredCrew = myPersonnel.InjuredCrew + amount
                            msg = myPersonnel.ShipName & "の船員" & CStr(amount) & "人が怪我した"
                        Else
                            msg = myPersonnel.ShipName & "は攻撃を避けた"
                        End If
                    Case 1
                        msg = myPersonnel.ShipName & "は避けた"
                    Case 2
                        msg = "お互いに旋回した"
                End Select
        End Select

        Dim over As Boolean = False
        Using g = Graphics.FromImage(Disp.Image)
            Dim i As Integer
            For i = 1 To frames
                g.DrawImage(GameData.Images.GetImage("海背景"), 0, 200, New Rectangle(0, 200, 1120, 430), GraphicsUnit.Pixel)
                Select Case myAction
                    Case 0
                        DrawShipArc(g, i)
                        If i = myShipArc.Range \ myShipArc.Step AndAlso enemyAction <> 1 Then
                            GameData.Books.Play("白兵") '//白兵音
                        End If
                        If i >= myShipArc.Range * 2 \ myShipArc.Step Then over = True
                    Case 1
                        If i <= myShipArc.Range \ myShipArc.Step Then
                            DrawShipArc(g, i)
                        ElseIf enemyAction = 1 AndAlso i < myShipArc.Range \ myShipArc.Step + 7 Then
                            If i = myShipArc.Range \ myShipArc.Step + 1 Then
                                GameData.Books.Play("発射") '//発射音
                            End If
                            DrawShipArc(g, i, False)
                            Dim shotA As Point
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
                            If myEnemyShip.Shots > 0 Then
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
                            If myEnemyShip.Shots > 0 Then
                                g.DrawImage(GameData.Images.GetImage("砲弾1"), shotD.X, shotD.Y, New Rectangle(0, 0, 10, 10), GraphicsUnit.Pixel)
                            End If
                        Else
                            DrawEnemyArc(g, i)
                        End If
                    Case 2
                        DrawEnemyArc(g, i)
                End Select
                If over Then DrawMessage(g, msg)

                Disp.Refresh()
                System.Threading.Thread.Sleep(50)
                Application.DoEvents()
            Next i

            If myAction = 1 Then
                myPersonnel.Shots = myPersonnel.Shots - myPersonnel.Cannons
                If myPersonnel.Shots <= 0 Then myPart(1).Active = False
            End If

            If myPersonnel.Crew = 0 Then
                myPart(0).Active = False
            End If

            If enemyAction = 1 Then
                myEnemyShip.Shots = myEnemyShip.Shots - myEnemyShip.Cannons
            End If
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

    Private Sub DrawEnemyArc(ByRef e As Graphics, frame As Integer, Optional advance As Boolean = True)
        Dim height As Integer
        height = CInt(Fix(myEnemyArc.ArcHeight * Math.Sqrt(Math.Pow(myEnemyArc.Range, 2) - Math.Pow(myEnemyArc.Progress, 2)) / myEnemyArc.Range))
        myEnemyArc.Position.X = myEnemyArc.Progress : myEnemyArc.Position.Y = height
        If height = 0 Then myEnemyArc.IsReversed = Not myEnemyArc.IsReversed
        If myEnemyArc.IsReversed = True Then myEnemyArc.Position.Y = -myEnemyArc.Position.Y
        myEnemyArc.Angle = Math.Atan2(myEnemyArc.Position.Y, myEnemyArc.Position.X)

        Dim p As String = myEnemySeatype.Name & GetEnemyDirection(myEnemyArc.Angle)
        Dim imageSize As Size
        imageSize = GameData.Images.GetImageSize(p)
        If myEnemyArc.PreviousPosition.X = myEnemyArc.Position.X AndAlso myEnemyArc.PreviousPosition.Y = myEnemyArc.Position.Y Then
            e.DrawImage(GameData.Images.GetImage(p), myEnemyArc.OriginX + myEnemyArc.PreviousPosition.X - imageSize.Width \ 2, myEnemyArc.OriginY + myEnemyArc.PreviousPosition.Y - imageSize.Height \ 2, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
            Exit Sub
        End If
        e.DrawImage(GameData.Images.GetImage(p), myEnemyArc.OriginX + myEnemyArc.Position.X - imageSize.Width \ 2, myEnemyArc.OriginY + myEnemyArc.Position.Y - imageSize.Height \ 2, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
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

    Private Sub PlayMonsterRound(myAction As Integer, enemyAction As Integer)
        Dim monsterFrames As Integer
        Dim bonusStep As Integer
        Dim crew As Integer
        Dim amount As Integer
        Dim cz As Double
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
                monsterFrames = 25
            Case 1
                SetupMonsterCharge()
                monsterFrames = myMonsterArc.Range \ (myMonsterArc.Step * 2) + 15
        End Select

        frames = 0
        If monsterFrames >= shipFrames Then
            frames = monsterFrames
        ElseIf shipFrames > monsterFrames Then
            frames = shipFrames
        End If

        cz = (myEnemy.Attack * 2) / GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Swordsman)
        If cz > 3 Then
            cz = 3
        ElseIf cz < 0.3 Then
            cz = 0.3
        End If
        bonusStep = 5

        Select Case myAction
            Case 0
                Select Case enemyAction
                    Case 1
                        If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Swordsman) >= myEnemy.Attack * 2 Then
                            amount = 0
                            For i = 1 To myPersonnel.Crew
                                If Calc.RandomBetween(1, 100) + (3 - cz) * bonusStep >= Calc.RandomBetween(CInt(Fix(myEnemy.Evasion * cz / 3)), CInt(Fix(myEnemy.Evasion * cz * 2))) Then
                                    amount = amount + 1
                                    If Calc.RandomBetween(1, 100) <= (3 - cz) * 10 Then
                                        amount = amount + 1
                                    End If
                                End If
                            Next i
                            If amount = 0 Then amount = 1
                            myEnemy.HitPoints = myEnemy.HitPoints - amount
                            msg = myEnemy.Name & "に" & CStr(amount) & "のダメージ"

                            If myEnemy.HitPoints > 0 Then
                                '反撃
                                amount = 1 + myEnemy.Attack \ 6
                                Dim i2 As Integer
                                For i2 = 1 To 2 + myEnemy.Attack \ 8
                                    If Calc.RandomBetween(mySeaship.MaxDurability \ 4, mySeaship.MaxDurability \ 2) <= Calc.RandomBetween(myEnemy.Attack \ 4, myEnemy.Attack \ 2) Then
                                        amount = amount + 1
                                    End If
                                Next i2
                                myPersonnel.Durability = myPersonnel.Durability - amount
                                msg = msg & vbCrLf & myPersonnel.ShipName & "の船体に" & CStr(amount) & "のダメージ"

                                crew = myPersonnel.Crew
                                amount = 1
                                For i = 1 To crew
                                    If Calc.RandomBetween(mySeaship.RequiredSkill, mySeaship.RequiredSkill + myPersonnel.Crew) <= Calc.RandomBetween(myEnemy.Attack \ 4, myEnemy.Attack \ 2) Then
                                        amount = amount + 1
                                    End If
                                Next i
                                If myPersonnel.Crew < amount Then amount = myPersonnel.Crew
                                myPersonnel.Crew = myPersonnel.Crew - amount : myPersonnel.InjuredCrew = myPersonnel.InjuredCrew + amount
                                If amount > 0 Then
                                    msg = msg & vbCrLf & myPersonnel.ShipName & "の船員" & CStr(amount) & "人が怪我をしました"
                                End If
                            End If
                        Else
                            amount = 1 + myEnemy.Attack \ 6
                            Dim i2 As Integer
                            For i2 = 1 To 2 + myEnemy.Attack \ 8
                                If Calc.RandomBetween(mySeaship.MaxDurability \ 4, mySeaship.MaxDurability \ 2) <= Calc.RandomBetween(myEnemy.Attack \ 4, myEnemy.Attack \ 2) Then
                                    amount = amount + 1
                                End If
                            Next i2
                            myPersonnel.Durability = myPersonnel.Durability - amount
                            msg = myPersonnel.ShipName & "の船体に" & CStr(amount) & "のダメージ"

                            crew = myPersonnel.Crew
                            amount = 1
                            For i = 1 To crew
                                If Calc.RandomBetween(mySeaship.RequiredSkill, mySeaship.RequiredSkill + myPersonnel.Crew) <= Calc.RandomBetween(myEnemy.Attack \ 4, myEnemy.Attack \ 2) Then
                                    amount = amount + 1
                                End If
                            Next i
                            If myPersonnel.Crew < amount Then amount = myPersonnel.Crew
                            myPersonnel.Crew = myPersonnel.Crew - amount : myPersonnel.InjuredCrew = myPersonnel.InjuredCrew + amount
                            If amount > 0 Then
                                msg = msg & vbCrLf & myPersonnel.ShipName & "の船員" & CStr(amount) & "人が怪我をしました"
                            End If

                            If myPersonnel.Durability > 0 AndAlso myPersonnel.Crew > 0 Then
                                amount = 0
                                For i = 1 To myPersonnel.Crew
                                    If Calc.RandomBetween(1, 100) + (3 - cz) * bonusStep >= Calc.RandomBetween(CInt(Fix(myEnemy.Evasion * cz / 3)), CInt(Fix(myEnemy.Evasion * cz * 2))) Then
                                        amount = amount + 1
                                        If Calc.RandomBetween(1, 100) <= (3 - cz) * 10 Then
                                            amount = amount + 1
                                        End If
                                    End If
                                Next i
                                If amount = 0 Then amount = 1
                                myEnemy.HitPoints = myEnemy.HitPoints - amount
                                msg = msg & vbCrLf & myEnemy.Name & "に" & CStr(amount) & "のダメージ"
                            End If
                        End If
                    Case 0
                        Dim Hit As Boolean = False
                        If Calc.RandomBetween(1, 100) Mod 4 = 0 Then Hit = True
                        Dim mod1 As Integer = CInt(Fix(GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) / 5 * mySeaship.Handling))
                        If Hit = True Then
                            If Calc.RandomBetween(mod1 \ 3, mod1) >= Calc.RandomBetween(myEnemyBase.Id * 5, myEnemyBase.Id * 25) Then
                                Hit = False
                            End If
                        End If

                        If Hit = False Then
                            amount = 0
                            For i = 1 To myPersonnel.Crew
                                If Calc.RandomBetween(5, 100) + (3 - cz) * bonusStep >= Calc.RandomBetween(CInt(Fix(myEnemy.Evasion * cz / 3)), CInt(Fix(myEnemy.Evasion * cz * 2))) Then
                                    amount = amount + 1
                                    If Calc.RandomBetween(1, 100) <= (3 - cz) * 10 Then
                                        amount = amount + 1
                                    End If
                                End If
                            Next i
                            If amount = 0 Then amount = 1
                            myEnemy.HitPoints = myEnemy.HitPoints - amount
                            msg = myEnemy.Name & "に" & CStr(amount) & "のダメージ"
                        Else
                            msg = myEnemy.Name & "に避けられた"
                        End If
                End Select

            Case 1
                Select Case enemyAction
                    Case 1
                        Dim sr As Territory
                        sr = GameData.Index.GetCannon(myPersonnel.CannonId)
                        amount = Calc.RandomBetween(sr.Power \ 2, sr.Power)
                        If amount = 0 Then amount = 1
                        Dim shots As Integer
                        If myPersonnel.Cannons > myPersonnel.Shots Then
                            shots = myPersonnel.Shots
                        Else
                            shots = myPersonnel.Cannons
                        End If
                        Dim i2 As Integer
                        For i2 = 1 To shots
                            Dim skill As Integer = GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Gunner)
                            If Calc.RandomBetween(skill \ 3, skill) >= Calc.RandomBetween(myEnemy.Id * 2, myEnemy.Id * 12) Then
                                If myPersonnel.HasPowderRoom = True Then
                                    amount = amount + Calc.RandomBetween(2, CInt(Fix(sr.Power * 1.5)))
                                Else
                                    amount = amount + Calc.RandomBetween(1, sr.Power)
                                End If
                            End If
                        Next i2
                        myEnemy.HitPoints = myEnemy.HitPoints - amount
                        msg = myEnemy.Name & "に" & CStr(amount) & "のダメージ"
                    Case 0
                        msg = myEnemy.Name & "に砲弾は当たらなかった"
                End Select

            Case 2
                Select Case enemyAction
                    Case 1
                        Dim mod1 As Integer = CInt(Fix(GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Helmsman) / 5 * mySeaship.Handling))
                        Dim Hit As Boolean = False
                        If Calc.RandomBetween(1, 100) Mod 4 = 0 Then Hit = True
                        If Hit = True Then
                            If Calc.RandomBetween(mod1 \ 3, mod1) >= Calc.RandomBetween(myEnemyBase.Id * 5, myEnemyBase.Id * 25) Then
                                Hit = False
                            End If
                        End If
                        If Hit = False Then
                            amount = 1 + myEnemy.Attack \ 6
                            Dim i2 As Integer
                            For i2 = 1 To 2 + myEnemy.Attack \ 8
                                If Calc.RandomBetween(mySeaship.MaxDurability \ 4, mySeaship.MaxDurability \ 2) <= Calc.RandomBetween(myEnemy.Attack \ 4, myEnemy.Attack \ 2) Then
                                    amount = amount + 1
                                End If
                            Next i2
                            myPersonnel.Durability = myPersonnel.Durability - amount
                            msg = myPersonnel.ShipName & "の船体に" & CStr(amount) & "のダメージ"
                            crew = myPersonnel.Crew
                            amount = 1
                            For i = 1 To crew
                                If Calc.RandomBetween(mySeaship.RequiredSkill, mySeaship.RequiredSkill + myPersonnel.Crew) <= Calc.RandomBetween(myEnemy.Attack \ 4, myEnemy.Attack \ 2) Then
                                    amount = amount + 1
                                End If
                            Next i
                            If myPersonnel.Crew < amount Then amount = myPersonnel.Crew
                            myPersonnel.Crew = myPersonnel.Crew - amount : myPersonnel.InjuredCrew = myPersonnel.InjuredCrew + amount

                            If amount > 0 Then
                                msg = msg & vbCrLf & myPersonnel.ShipName & "の船員" & CStr(amount) & "人が怪我をしました"
                            End If
                        Else
                            msg = myEnemy.Name & "の突進を避けました"
                        End If
                    Case 0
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
                        If frame <= 7 Then
                            DrawMonster(g)
                        ElseIf frame <= 10 Then
                            DrawMonsterDive(g, frame - 7)
                        ElseIf frame > 22 AndAlso myEnemy.HitPoints > 0 Then
                            DrawMonsterSurface(g, frame - 23)
                        End If
                    Case 1
                        If frame <= myMonsterArc.Range \ myMonsterArc.Step Then
                            DrawMonsterCharge(g, frame)
                        ElseIf frame <= myMonsterArc.Range \ myMonsterArc.Step + 5 Then
                            DrawMonsterDive(g, frame - myMonsterArc.Range \ myMonsterArc.Step)
                        ElseIf frame > (myMonsterArc.Range \ myMonsterArc.Step) * 2 + 5 AndAlso myEnemy.HitPoints > 0 Then
                            DrawMonsterSurface(g, frame - ((myMonsterArc.Range \ myMonsterArc.Step) * 2 + 2))
                        End If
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
                myPersonnel.Shots = myPersonnel.Shots - myPersonnel.Cannons
                If myPersonnel.Shots <= 0 Then
                    myPart(1).Active = False
                End If
            End If
            If myPersonnel.Crew = 0 Then
                myPart(0).Active = False
            End If
            g.DrawImage(GameData.Images.GetImage("海背景"), 0, 200, New Rectangle(0, 200, 1120, 430), GraphicsUnit.Pixel)
            DrawShip(g)
            If myEnemy.HitPoints > 0 Then
                DrawMonster(g)
            End If
            DrawShipInfo(g)
            DrawMonsterInfo(g)
            Disp.Refresh()
            System.Threading.Thread.Sleep(30)
            Application.DoEvents()
        End Using
    End Sub

    Private Sub DrawMonsterCharge(ByRef e As Graphics, frame As Integer)
        myMonsterArc.Position.X = myMonsterArc.Progress
        Dim sr As Size = GameData.Images.GetImageSize(myEnemy.Name)
        e.DrawImage(GameData.Images.GetImage(myEnemy.Name), myMonsterArc.OriginX + myMonsterArc.Position.X - sr.Width \ 2, myMonsterArc.OriginY + myMonsterArc.Position.Y - sr.Height \ 2, New Rectangle(0, 0, sr.Width, sr.Height), GraphicsUnit.Pixel)
        myMonsterArc.Progress = myMonsterArc.Progress - myMonsterArc.Step
        If myMonsterArc.Progress = myMonsterArc.Range Then
            myMonsterArc.IsMovingForward = True
        End If
    End Sub
    Private Sub DrawMonsterSurface(ByRef e As Graphics, frame As Integer)
        myMonsterArc.Position.X = 0
        Dim sr As Size = GameData.Images.GetImageSize(myEnemy.Name)
        If frame <= 5 Then
            Dim rowHeight As Integer = sr.Height \ 5
            If sr.Height Mod 5 <> 0 Then
                rowHeight = rowHeight + 1
            End If
            Dim shown As Integer = rowHeight * frame
            e.DrawImage(GameData.Images.GetImage(myEnemy.Name), myMonsterArc.OriginX + myMonsterArc.Position.X - sr.Width \ 2, myMonsterArc.OriginY + myMonsterArc.Position.Y - sr.Height \ 2 + sr.Height - shown, New Rectangle(0, 0, sr.Width, shown), GraphicsUnit.Pixel)
        Else
            DrawMonster(e)
        End If
    End Sub
    Private Sub DrawMonsterDive(ByRef e As Graphics, frame As Integer)
        myMonsterArc.Position.X = myMonsterArc.Progress
        Dim rowHeight As Integer
        Dim hidden As Integer
        Dim sr As Size = GameData.Images.GetImageSize(myEnemy.Name)
        rowHeight = sr.Height \ 5
        If sr.Height Mod 5 <> 0 Then
            rowHeight = rowHeight + 1
        End If
        hidden = rowHeight * frame
        e.DrawImage(GameData.Images.GetImage(myEnemy.Name), myMonsterArc.OriginX + myMonsterArc.Position.X - sr.Width \ 2, myMonsterArc.OriginY + myMonsterArc.Position.Y - sr.Height \ 2 + hidden, New Rectangle(0, 0, sr.Width, sr.Height - hidden), GraphicsUnit.Pixel)
        If frame = 5 Then
            myMonsterArc.IsReversed = True
        End If
    End Sub

    Private Sub DrawShipArc(ByRef e As Graphics, frame As Integer, Optional advance As Boolean = True)
        Dim height As Integer
        height = CInt(Fix(myShipArc.ArcHeight * Math.Sqrt(Math.Pow(myShipArc.Range, 2) - Math.Pow(myShipArc.Progress, 2)) / myShipArc.Range))
        myShipArc.Position.X = myShipArc.Progress : myShipArc.Position.Y = height
        If height = 0 Then myShipArc.IsReversed = Not myShipArc.IsReversed
        If myShipArc.IsReversed = True Then myShipArc.Position.Y = -myShipArc.Position.Y
        myShipArc.Angle = Math.Atan2(myShipArc.Position.Y, myShipArc.Position.X)

        Dim p As String = mySeaship.Name & GetShipDirection(myShipArc.Angle)
        Dim imageSize As Size
        imageSize = GameData.Images.GetImageSize(p)
        If myShipArc.PreviousPosition.X = myShipArc.Position.X AndAlso myShipArc.PreviousPosition.Y = myShipArc.Position.Y Then
            e.DrawImage(GameData.Images.GetImage(p), myShipArc.OriginX + myShipArc.PreviousPosition.X - imageSize.Width \ 2, myShipArc.OriginY + myShipArc.PreviousPosition.Y - imageSize.Height \ 2, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
            Exit Sub
        End If
        e.DrawImage(GameData.Images.GetImage(p), myShipArc.OriginX + myShipArc.Position.X - imageSize.Width \ 2, myShipArc.OriginY + myShipArc.Position.Y - imageSize.Height \ 2, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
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

    Private Sub DrawBackground(ByRef e As Graphics)
        e.DrawImage(GameData.Images.GetImage("海背景"), 0, 0, New Rectangle(0, 0, 1120, 630), GraphicsUnit.Pixel)
    End Sub

    Private Sub DrawShipInfo(ByRef e As Graphics)
        Dim left As Integer = 310
        Dim top As Integer = 40
        Dim panel As Rectangle = New Rectangle(left, top, 250, 128)
        e.DrawImage(GameData.Images.GetImage("海背景"), left, top, panel, GraphicsUnit.Pixel)
        Dim weapon As Territory
        e.DrawImage(GameData.Images.GetImage("海戦情報"), left, top, New Rectangle(0, 0, panel.Width, panel.Height), GraphicsUnit.Pixel)
        Calc.DrawText(e, myPersonnel.ShipName, myPersonFont1, New RectangleF(left + 20, top + 5, 220, 45), Color.White, StringAlignment.Center, StringAlignment.Center, False)
        If myPersonnel.CannonId > 0 Then
            weapon = GameData.Index.GetCannon(myPersonnel.CannonId)
            Calc.DrawText(e, weapon.Name & " " & CStr(myPersonnel.Cannons) & "門", myPersonFont1, New RectangleF(left + 20, top + 50, 220, 25), Color.White, StringAlignment.Center, StringAlignment.Far, False)
        Else
            Calc.DrawText(e, "大砲なし", myPersonFont1, New RectangleF(left + 20, top + 50, 220, 25), Color.White, StringAlignment.Center, StringAlignment.Far, False)
        End If
        Calc.DrawText(e, myPersonnel.Durability, myPersonFont2, New RectangleF(left + 20, top + 75, 60, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        Calc.DrawText(e, CStr(mySeaship.Handling), myPersonFont2, New RectangleF(left + 110, top + 75, 30, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        Calc.DrawText(e, myPersonnel.Shots, myPersonFont2, New RectangleF(left + 185, top + 75, 45, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        Calc.DrawText(e, myPersonnel.Crew, myPersonFont2, New RectangleF(left + 40, top + 100, 40, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        Calc.DrawText(e, myPersonnel.InjuredCrew, myPersonFont2, New RectangleF(left + 140, top + 100, 40, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
    End Sub

    Private Sub DrawShip(ByRef e As Graphics)
        Dim area As Rectangle = New Rectangle(230, 400, 100, 100)
        Dim p As String = mySeaship.Name & "東"
        Dim imageSize As Size = GameData.Images.GetImageSize(p)
        e.DrawImage(GameData.Images.GetImage("海背景"), area.Left, area.Top, area, GraphicsUnit.Pixel)
        e.DrawImage(GameData.Images.GetImage(p), PlayerX - imageSize.Width \ 2, BaseY - imageSize.Height, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
    End Sub
    Private Sub DrawEnemyShip(ByRef e As Graphics)
        Dim area As Rectangle = New Rectangle(750, 400, 100, 100)
        Dim p As String = myEnemySeatype.Name & "西"
        Dim imageSize As Size = GameData.Images.GetImageSize(p)
        e.DrawImage(GameData.Images.GetImage("海背景"), area.Left, area.Top, area, GraphicsUnit.Pixel)
        e.DrawImage(GameData.Images.GetImage(p), EnemyX - imageSize.Width \ 2, BaseY - imageSize.Height, New Rectangle(0, 0, imageSize.Width, imageSize.Height), GraphicsUnit.Pixel)
    End Sub
    Private Sub DrawMonster(ByRef e As Graphics)
        Dim area As Rectangle = New Rectangle(700, 300, 200, 200)
        Dim sr As Size = GameData.Images.GetImageSize(myEnemy.Name)
        e.DrawImage(GameData.Images.GetImage("海背景"), area.Left, area.Top, area, GraphicsUnit.Pixel)
        e.DrawImage(GameData.Images.GetImage(myEnemy.Name), EnemyX - sr.Width \ 2, BaseY - sr.Height, New Rectangle(0, 0, sr.Width, sr.Height), GraphicsUnit.Pixel)
    End Sub

    Private Sub DrawEnemyShipInfo(ByRef e As Graphics)
        Dim left As Integer = 620
        Dim top As Integer = 40
        Dim weapon As Territory
        Dim panel As Rectangle = New Rectangle(left, top, 250, 128)
        e.DrawImage(GameData.Images.GetImage("海背景"), left, top, panel, GraphicsUnit.Pixel)
        e.DrawImage(GameData.Images.GetImage("海戦情報"), left, top, New Rectangle(0, 0, panel.Width, panel.Height), GraphicsUnit.Pixel)
        Calc.DrawText(e, myEnemyShip.Name, myPersonFont1, New RectangleF(left + 20, top + 5, 220, 45), Color.White, StringAlignment.Center, StringAlignment.Center, False)

        weapon = GameData.Index.GetCannon(myEnemyShip.CannonId)
        Calc.DrawText(e, weapon.Name & " " & CStr(myEnemyShip.Cannons) & "門", myPersonFont1, New RectangleF(left + 20, top + 50, 220, 25), Color.White, StringAlignment.Center, StringAlignment.Far, False)

        If myIntel(0).GetValue = 1 Then
            Calc.DrawText(e, myEnemyShip.Durability, myPersonFont2, New RectangleF(left + 20, top + 75, 60, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        Else
            Calc.DrawText(e, "不明", myPersonFont2, New RectangleF(left + 20, top + 75, 60, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        End If
        Calc.DrawText(e, myEnemyShip.Handling, myPersonFont2, New RectangleF(left + 110, top + 75, 30, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)

        If myIntel(1).GetValue = 1 Then
            Calc.DrawText(e, myEnemyShip.Shots, myPersonFont2, New RectangleF(left + 185, top + 75, 45, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        Else
            Calc.DrawText(e, "不明", myPersonFont2, New RectangleF(left + 185, top + 75, 45, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        End If

        If myIntel(2).GetValue = 1 Then
            Calc.DrawText(e, myEnemyShip.Crew, myPersonFont2, New RectangleF(left + 40, top + 100, 40, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Calc.DrawText(e, CStr(myEnemyShip.InjuredCrew), myPersonFont2, New RectangleF(left + 140, top + 100, 40, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        Else
            Calc.DrawText(e, "不明", myPersonFont2, New RectangleF(left + 40, top + 100, 40, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Calc.DrawText(e, "不明", myPersonFont2, New RectangleF(left + 140, top + 100, 40, 25), Color.White, StringAlignment.Far, StringAlignment.Far, False)
        End If
    End Sub

    Private Sub DrawMonsterInfo(ByRef e As Graphics)
        Dim left As Integer = 620
        Dim top As Integer = 40
        Dim panel As Rectangle = New Rectangle(left, top, 250, 140)
        Dim sr As Size = GameData.Images.GetImageSize(myEnemy.Name)
        e.DrawImage(GameData.Images.GetImage("海背景"), left, top, panel, GraphicsUnit.Pixel)
        e.DrawImage(GameData.Images.GetImage(myEnemy.Name), left, top + panel.Height - sr.Height - 10, New Rectangle(0, 0, sr.Width, sr.Height), GraphicsUnit.Pixel)
        If myIntel(0).GetValue = 1 Then
            Dim bar As Bitmap = New Bitmap(100, 10)
            Using barGraphics = Graphics.FromImage(bar)
                Dim brush As System.Drawing.Drawing2D.LinearGradientBrush = New System.Drawing.Drawing2D.LinearGradientBrush(barGraphics.VisibleClipBounds, Color.Red, Color.Aqua, System.Drawing.Drawing2D.LinearGradientMode.Horizontal)
                barGraphics.FillRectangle(brush, barGraphics.VisibleClipBounds)
                brush.Dispose()
            End Using
            Dim barWidth As Integer = CInt(Fix(myEnemy.HitPoints / myEnemyBase.HitPoints * bar.Width))
            If barWidth = 0 AndAlso myEnemy.HitPoints > 0 Then
                barWidth = 1
            ElseIf barWidth > bar.Width Then
                barWidth = bar.Width
            End If
            e.DrawImage(bar, left, top + panel.Height - bar.Height, New Rectangle(0, 0, barWidth, bar.Height), GraphicsUnit.Pixel)
            Calc.DrawFrame(e, New Point(left, top + panel.Height - bar.Height), New Point(left + barWidth - 1, top + panel.Height - 1), 1, Color.Gold)
            bar.Dispose()
        End If
        If myIntel(1).GetValue = 1 Then
            Calc.DrawText(e, myEnemy.HitPoints, myInfoFont1, New RectangleF(left, top + panel.Height - 30, sr.Width, 20), Color.White, StringAlignment.Center, StringAlignment.Far, False)
        End If
    End Sub

    Private Sub DrawMessage(ByRef e As Graphics, TextData As String, Optional slp As Integer = 0)
        Calc.DrawText(e, TextData, myInfoFont1, New RectangleF(260, 200, 600, 80), Color.White, StringAlignment.Center, StringAlignment.Center, False)
        Disp.Refresh()
        Application.DoEvents()
        If slp > 0 Then System.Threading.Thread.Sleep(slp)
    End Sub

    Public Sub StartFleetBattle(ByRef player As PlayerStats, enemyId As Integer, returnFLG As Integer)
        Dim record As ElevenFieldRecord
        Dim weapon As Territory
        Dim order() As Integer
        Dim rank As Integer
        Dim i As Integer
        For i = 0 To myPart.Length - 1
            myPart(i).ResetState()
            myPart(i).Active = True
        Next i
        myFleeCount.SetValue(0)
        GameData.Books.Play("海戦")
        myIsWar = True
        myPersonnel = player
        For i = 0 To myTacticUses.Length - 1
            myTacticUses(i).SetValue(1)
        Next i
        For i = 0 To myIntel.Length - 1
            myIntel(i).SetValue(0)
        Next i
        If myPersonnel.CannonId = 0 OrElse myPersonnel.Shots = 0 Then
            myPart(1).Active = False
        End If
        If myPersonnel.Crew = 0 Then
            myPart(0).Active = False
        End If
        myReturnFLG = returnFLG
        record = GameData.Index.GetPirateShip(enemyId)
        myEnemyShip = Nothing
        myEnemyShip = New EnemyFleet("ID" & CStr(enemyId), record.Name)
        myEnemySeatype = GameData.Index.GetShipType(record.ShipTypeId)
        weapon = GameData.Index.GetCannon(record.CannonId)
        With myEnemyShip
            .CannonId = record.CannonId
            .Cannons = record.Cannons
            .GunnerySkill = record.GunnerySkill
            .BoardingSkill = record.BoardingSkill
            .Shots = record.ShotRooms * myEnemySeatype.ShotsPerRoom
            .Crew = record.CrewRooms * myEnemySeatype.CrewPerRoom
            .Durability = myEnemySeatype.MaxDurability
            .CannonPower = weapon.Power
            .Handling = myEnemySeatype.Handling
            .Id = enemyId
            .Level = record.Level
            .ShipTypeId = record.ShipTypeId
        End With
        rank = 0
        Select Case myEnemySeatype.SizeClass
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
        order = Calc.Shuffle(Calc.Sequence(0, 2), 0)
        For i = 0 To rank - 1
            myIntel(order(i)).SetValue(1)
        Next i
        mySeaship = GameData.Index.GetShipType(myPersonnel.ShipTypeId)
        Using g = Graphics.FromImage(Disp.Image)
            DrawBackground(g)
            DrawShipInfo(g)
            DrawEnemyShipInfo(g)
            DrawShip(g)
            DrawEnemyShip(g)
        End Using
        With Disp
            .BringToFront()
            .Enabled = True
        End With
    End Sub

    Public Sub StartSingleBattle(ByRef player As PlayerStats, enemyId As Integer, returnFLG As Integer)
        Dim threshold As Integer
        Dim i As Integer
        For i = 0 To myPart.Length - 1
            myPart(i).ResetState()
            myPart(i).Active = True
        Next i
        myFleeCount.SetValue(0)
        GameData.Books.Play("海戦")
        myIsWar = False
        myBaitUses(0).SetValue(5)
        myBaitUses(1).SetValue(3)
        myTacticUses(0).SetValue(1)
        myPersonnel = player
        If myPersonnel.CannonId = 0 OrElse myPersonnel.Shots = 0 Then
            myPart(1).Active = False
        End If
        If myPersonnel.Crew = 0 Then
            myPart(0).Active = False
        End If
        myReturnFLG = returnFLG
        myPersonnel = player
        mySeaship = GameData.Index.GetShipType(myPersonnel.ShipTypeId)
        myEnemyBase = GameData.Index.GetSeaMonster(enemyId)
        myEnemy = Nothing
        myEnemy = New EnemyShip(myEnemyBase.Name)
        With myEnemy
            .Id = enemyId
            .Attack = myEnemyBase.Attack
            .Evasion = myEnemyBase.Evasion
            .HitPoints = myEnemyBase.HitPoints
            .Name = myEnemyBase.Name
            .SizeClass = myEnemyBase.SizeClass
        End With
        For i = 0 To myIntel.Length - 1
            myIntel(i).SetValue(0)
        Next i
        threshold = CInt(myEnemyBase.Id * Calc.RandomBetween(7, 10) + myEnemyBase.Id ^ 2 \ Calc.RandomBetween(4, 7))
        If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) >= threshold Then
            myIntel(0).SetValue(1)
        End If
        If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) >= threshold * 1.25 Then
            myIntel(1).SetValue(1)
        End If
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

    Public Sub New(ByRef owner As Form)
        '初期化処理
        Disp = New PictureBox
        '背景のビットマップ
        Dim Back As Bitmap
        Back = New Bitmap(owner.Width, owner.Height)
        Back.SetResolution(96.012F, 96.012F)
        Using MG = Graphics.FromImage(Back)
            MG.DrawImage(GameData.Images.GetImage("海背景"), 0, 0, New Rectangle(0, 0, Back.Width, Back.Height), GraphicsUnit.Pixel)
        End Using
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = Back
            .Enabled = False
            .Visible = True
        End With
        owner.Controls.Add(Disp)

        Dim captions() As String = New String() {"白兵", "砲撃", "旋回", "計略"}
        Dim i As Integer
        For i = 0 To myPart.Length - 1
            myPart(i) = New ActionButton(New Point(25, 25 + i * 40), New Size(150, 25))
            With myPart(i)
                .FontSize = 14
                .SetBackground(Disp.Image)
                .Caption = captions(i)
                .Value = i
                .Visible = True
                AddHandler .Clicked, AddressOf myButtonClick
            End With
            Disp.Controls.Add(myPart(i))
        Next i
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

    Private Sub ChooseFleetAction()
        If myEnemyShip.Shots > 0 Then
            myFleetAction.SetValue(Calc.RandomBetween(0, 2))
        ElseIf Calc.RandomBetween(1, 100) Mod 2 = 0 Then
            myFleetAction.SetValue(0)
        Else
            myFleetAction.SetValue(2)
        End If
    End Sub

    Private Sub ChooseMonsterAction()
        myMonsterAction.SetValue(Calc.RandomBetween(0, 1))
    End Sub

    Private Sub myButtonClick(ByVal e As Integer)
        Dim healed As Integer
        Dim isEscaped As Boolean = False
        Dim msg As String
        Dim myAction As Integer = e
        msg = ""
        Disp.Enabled = False
        Dim selected As Tactic
        Dim enemyAction As Integer
        Dim i As Integer
        If myIsWar Then
            enemyAction = CInt(myFleetAction.GetValue)
            Select Case e
                Case 3
                    Dim ret As String = ShowSelect("どの計略を使いますか?", GetTacticList(), "計略", "ID", False, True)
                    If ret = "" Then Exit Sub
                    selected = CType(CInt(ret), Tactic)
                    Select Case selected
                        Case Tactic.Flee
                            If GetSuccessRate(selected) >= Calc.RandomBetween(1, 100) OrElse myFleeCount.GetValue >= 4 OrElse myFleetAction.GetValue = 2 Then
                                isEscaped = True
                                msg = GetTacticName(selected) & "に成功した"
                            Else
                                myAction = 2
                                enemyAction = 0
                                msg = GetTacticName(selected) & "に失敗した"
                                myFleeCount.AddValue(1)
                            End If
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
                                If GetSuccessRate(selected) >= Calc.RandomBetween(1, 100) Then
                                    isEscaped = True
                                    msg = CStr(GameData.Text.Money) & "エニス払って停戦した"
                                Else
                                    msg = "停戦交渉に失敗した" & vbCrLf & "相手の要求" & CStr(cost) & "エニスに届かなかった"
                                    cost = CInt(cost / Calc.RandomBetween(3, 10))
                                    msg = msg & vbCrLf & CStr(cost) & "エニス奪われた"
                                End If
                                GameData.Text.SubtractMoney(GameData.Text.Money)
                            End If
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
                                If GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Strategist) <> "なし" Then
                                    Dim isSure As Boolean = False
                                    If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) >= Calc.RandomBetween(CInt(myEnemyShip.Level ^ 2 * 10), CInt(myEnemyShip.Level ^ 2 * 30)) Then
                                        isSure = True
                                    ElseIf Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                        isSure = True
                                    End If
                                    If isSure = False Then
                                        Select Case myFleetAction.GetValue
                                            Case 0
                                                If myEnemyShip.Shots > 0 Then
                                                    If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                                        msg = "参謀の提言 " & myEnemyShip.Name & "は旋回と予想"
                                                    Else
                                                        msg = "参謀の提言 " & myEnemyShip.Name & "は砲撃と予想"
                                                    End If
                                                Else
                                                    msg = "参謀の提言 " & myEnemyShip.Name & "は旋回と予想"
                                                End If
                                            Case 1
                                                If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                                    msg = "参謀の提言 " & myEnemyShip.Name & "は白兵と予想"
                                                Else
                                                    msg = "参謀の提言 " & myEnemyShip.Name & "は旋回と予想"
                                                End If
                                            Case 2
                                                If myEnemyShip.Shots > 0 Then
                                                    If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                                        msg = "参謀の提言 " & myEnemyShip.Name & "は砲撃と予想"
                                                    Else
                                                        msg = "参謀の提言 " & myEnemyShip.Name & "は白兵と予想"
                                                    End If
                                                Else
                                                    msg = "参謀の提言 " & myEnemyShip.Name & "は白兵と予想"
                                                End If
                                        End Select
                                    Else
                                        Select Case myFleetAction.GetValue
                                            Case 0
                                                msg = "参謀の提言 " & myEnemyShip.Name & "は白兵と予想"
                                            Case 1
                                                msg = "参謀の提言 " & myEnemyShip.Name & "は砲撃と予想"
                                            Case 2
                                                msg = "参謀の提言 " & myEnemyShip.Name & "は旋回と予想"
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
                        Case Tactic.ShortRest
                            For i = 1 To myPersonnel.InjuredCrew
                                If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Doctor) \ 3 >= Calc.RandomBetween(1, 100) Then
                                    healed = healed + 1
                                End If
                            Next i
                            If healed = 0 Then healed = 1
                            If healed > myPersonnel.InjuredCrew Then healed = myPersonnel.InjuredCrew
                            myPersonnel.Crew = myPersonnel.Crew + healed
                            myPersonnel.InjuredCrew = myPersonnel.InjuredCrew - healed
                            myTacticUses(0).SetValue(0)
                            msg = CStr(healed) & "人の船員の怪我が回復した"
                            If myPersonnel.Crew = 0 Then
                                myPart(0).Active = False
                            Else
                                myPart(0).Active = True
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
                            ChooseFleetAction()
                            If GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Strategist) <> "なし" Then
                                Dim isSure As Boolean = False
                                If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) >= Calc.RandomBetween(CInt(myEnemyShip.Level ^ 2 * 10), CInt(myEnemyShip.Level ^ 2 * 30)) Then
                                    isSure = True
                                ElseIf Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                    isSure = True
                                End If
                                If isSure = False Then
                                    Select Case myFleetAction.GetValue
                                        Case 0
                                            If myEnemyShip.Shots > 0 Then
                                                If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                                    msg = "参謀の提言 " & myEnemyShip.Name & "は旋回と予想"
                                                Else
                                                    msg = "参謀の提言 " & myEnemyShip.Name & "は砲撃と予想"
                                                End If
                                            Else
                                                msg = "参謀の提言 " & myEnemyShip.Name & "は旋回と予想"
                                            End If
                                        Case 1
                                            If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                                msg = "参謀の提言 " & myEnemyShip.Name & "は白兵と予想"
                                            Else
                                                msg = "参謀の提言 " & myEnemyShip.Name & "は旋回と予想"
                                            End If
                                        Case 2
                                            If myEnemyShip.Shots > 0 Then
                                                If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                                    msg = "参謀の提言 " & myEnemyShip.Name & "は砲撃と予想"
                                                Else
                                                    msg = "参謀の提言 " & myEnemyShip.Name & "は白兵と予想"
                                                End If
                                            Else
                                                msg = "参謀の提言 " & myEnemyShip.Name & "は白兵と予想"
                                            End If
                                    End Select
                                Else
                                    Select Case myFleetAction.GetValue
                                        Case 0
                                            msg = "参謀の提言 " & myEnemyShip.Name & "は白兵と予想"
                                        Case 1
                                            msg = "参謀の提言 " & myEnemyShip.Name & "は砲撃と予想"
                                        Case 2
                                            msg = "参謀の提言 " & myEnemyShip.Name & "は旋回と予想"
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
                        Case Tactic.Smokescreen
                            isEscaped = True
                            msg = GetTacticName(selected) & "に成功した"
                        Case Tactic.FalseSurrender
                            myAction = 1
                            enemyAction = 0
                            myTacticUses(2).SetValue(0)
                            msg = GetTacticName(selected) & "に成功した"
                        Case Tactic.FalseBombardment
                            myAction = 0
                            enemyAction = 2
                            myTacticUses(3).SetValue(0)
                            msg = GetTacticName(selected) & "に成功した"
                        Case Tactic.Decoy
                            myAction = 2
                            enemyAction = 1
                            myTacticUses(4).SetValue(0)
                            msg = GetTacticName(selected) & "に成功した"
                    End Select
            End Select

            If isEscaped = False Then
                For i = 0 To myPart.Length - 1
                    myPart(i).Visible = False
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
                For i = 0 To myPart.Length - 1
                    myPart(i).Visible = True
                Next i
                If myPersonnel.Durability <= 0 OrElse myPersonnel.Crew = 0 Then
                    myPersonnel.Durability = 0
                    ShowMessage(myEnemyShip.Name & "に敗北した", False)
                    RaiseEvent BattleEnded(myReturnFLG, False)
                ElseIf myEnemyShip.Durability <= 0 OrElse myEnemyShip.Crew = 0 Then
                    If myEnemyShip.Crew = 0 Then
                        Dim seatype As ProfileRecord = GameData.Index.GetShipType(myEnemyShip.ShipTypeId)
                        Dim reward As Integer = seatype.Price \ 2
                        Dim weapon As Territory = GameData.Index.GetCannon(myEnemyShip.CannonId)
                        reward = reward + weapon.Price * myEnemyShip.Cannons
                        GameData.Text.AddMoney(reward)
                        ShowMessage(myEnemyShip.Name & "に勝利した" & vbCrLf & "海賊船を売って" & CStr(reward) & "エニスを入手", False)
                    Else
                        ShowMessage(myEnemyShip.Name & "に勝利した", False)
                    End If
                    RaiseEvent BattleEnded(myReturnFLG, True)
                Else
                    ChooseFleetAction()
                    If GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Strategist) <> "なし" Then
                        Dim isSure As Boolean = False
                        If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) >= Calc.RandomBetween(CInt(myEnemyShip.Level ^ 2 * 10), CInt(myEnemyShip.Level ^ 2 * 30)) Then
                            isSure = True
                        ElseIf Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                            isSure = True
                        End If
                        If isSure = False Then
                            Select Case myFleetAction.GetValue
                                Case 0
                                    If myEnemyShip.Shots > 0 Then
                                        If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                            msg = "参謀の提言 " & myEnemyShip.Name & "は旋回と予想"
                                        Else
                                            msg = "参謀の提言 " & myEnemyShip.Name & "は砲撃と予想"
                                        End If
                                    Else
                                        msg = "参謀の提言 " & myEnemyShip.Name & "は旋回と予想"
                                    End If
                                Case 1
                                    If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                        msg = "参謀の提言 " & myEnemyShip.Name & "は白兵と予想"
                                    Else
                                        msg = "参謀の提言 " & myEnemyShip.Name & "は旋回と予想"
                                    End If
                                Case 2
                                    If myEnemyShip.Shots > 0 Then
                                        If Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                            msg = "参謀の提言 " & myEnemyShip.Name & "は砲撃と予想"
                                        Else
                                            msg = "参謀の提言 " & myEnemyShip.Name & "は白兵と予想"
                                        End If
                                    Else
                                        msg = "参謀の提言 " & myEnemyShip.Name & "は白兵と予想"
                                    End If
                            End Select
                        Else
                            Select Case myFleetAction.GetValue
                                Case 0
                                    msg = "参謀の提言 " & myEnemyShip.Name & "は白兵と予想"
                                Case 1
                                    msg = "参謀の提言 " & myEnemyShip.Name & "は砲撃と予想"
                                Case 2
                                    msg = "参謀の提言 " & myEnemyShip.Name & "は旋回と予想"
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
                Using g = Graphics.FromImage(Disp.Image)
                    DrawBackground(g)
                    DrawShipInfo(g)
                    DrawEnemyShipInfo(g)
                    DrawShip(g)
                    DrawEnemyShip(g)
                    DrawMessage(g, msg, 1000)
                End Using
                ShowMessage("", False)
                RaiseEvent BattleEnded(myReturnFLG, False)
            End If
        Else
            enemyAction = CInt(myMonsterAction.GetValue)
            Select Case e
                Case 3
                    Dim ret As String = ShowSelect("どの計略を使いますか?", GetTacticList(), "計略", "ID", False, True)
                    If ret = "" Then Exit Sub
                    selected = CType(CInt(ret), Tactic)
                    Select Case selected
                        Case Tactic.Flee
                            If GetSuccessRate(selected) >= Calc.RandomBetween(1, 100) OrElse myFleeCount.GetValue >= 4 OrElse myMonsterAction.GetValue = 0 Then
                                isEscaped = True
                                msg = GetTacticName(selected) & "に成功した"
                            Else
                                myAction = 2
                                enemyAction = 1
                                msg = GetTacticName(selected) & "に失敗した"
                                myFleeCount.AddValue(1)
                            End If
                        Case Tactic.Intimidate
                            myAction = 0
                            enemyAction = 0
                            msg = GetTacticName(selected) & "に成功した"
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
                        Case Tactic.ShortRest
                            For i = 1 To myPersonnel.InjuredCrew
                                If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Doctor) \ 3 >= Calc.RandomBetween(1, 100) Then
                                    healed = healed + 1
                                End If
                            Next i
                            If healed = 0 Then healed = 1
                            If healed > myPersonnel.InjuredCrew Then healed = myPersonnel.InjuredCrew
                            myPersonnel.Crew = myPersonnel.Crew + healed
                            myPersonnel.InjuredCrew = myPersonnel.InjuredCrew - healed
                            myTacticUses(0).SetValue(0)
                            msg = CStr(healed) & "人の船員の怪我が回復した"
                            If myPersonnel.Crew = 0 Then
                                myPart(0).Active = False
                            Else
                                myPart(0).Active = True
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
                                If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) >= Calc.RandomBetween(myEnemy.Id * 10, myEnemy.Id * 30) Then
                                    isSure = True
                                ElseIf Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                                    isSure = True
                                End If
                                If isSure = False Then
                                    Select Case myMonsterAction.GetValue
                                        Case 1
                                            msg = "参謀の提言 " & myEnemy.Name & "は潜ると予想"
                                        Case 0
                                            msg = "参謀の提言 " & myEnemy.Name & "は突撃と予想"
                                    End Select
                                Else
                                    Select Case myMonsterAction.GetValue
                                        Case 0
                                            msg = "参謀の提言 " & myEnemy.Name & "は潜ると予想"
                                        Case 1
                                            msg = "参謀の提言 " & myEnemy.Name & "は突撃と予想"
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
                For i = 0 To myPart.Length - 1
                    myPart(i).Visible = False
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
                For i = 0 To myPart.Length - 1
                    myPart(i).Visible = True
                Next i
                If myReturnFLG = 1 Then
                    If myPersonnel.Durability <= 0 OrElse myPersonnel.Crew <= 0 Then
                        ShowMessage(myEnemy.Name & "に敗北した", False)
                        RaiseEvent BattleEnded(myReturnFLG, False)
                        Exit Sub
                    End If
                End If
                If myReturnFLG = 2 AndAlso myPersonnel.Durability <= 0 Then
                    ShowMessage(myEnemy.Name & "に敗北した", False)
                    RaiseEvent BattleEnded(myReturnFLG, False)
                ElseIf myEnemy.HitPoints <= 0 Then
                    ShowMessage(myEnemy.Name & "に勝利した", False)
                    RaiseEvent BattleEnded(myReturnFLG, True)
                Else
                    ChooseMonsterAction()
                    If GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Strategist) <> "なし" Then
                        Dim isSure As Boolean = False
                        If GameData.Progress.GetRoleBonus(PartyRoster.ShipRole.Strategist) >= Calc.RandomBetween(myEnemy.Id * 10, myEnemy.Id * 30) Then
                            isSure = True
                        ElseIf Calc.RandomBetween(1, 100) Mod 2 = 0 Then
                            isSure = True
                        End If
                        If isSure = False Then
                            Select Case myMonsterAction.GetValue
                                Case 1
                                    msg = "参謀の提言 " & myEnemy.Name & "は潜ると予想"
                                Case 0
                                    msg = "参謀の提言 " & myEnemy.Name & "は突撃と予想"
                            End Select
                        Else
                            Select Case myMonsterAction.GetValue
                                Case 0
                                    msg = "参謀の提言 " & myEnemy.Name & "は潜ると予想"
                                Case 1
                                    msg = "参謀の提言 " & myEnemy.Name & "は突撃と予想"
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
                Using g = Graphics.FromImage(Disp.Image)
                    DrawBackground(g)
                    DrawShipInfo(g)
                    DrawShip(g)
                    DrawMonster(g)
                    DrawMonsterInfo(g)
                    DrawMessage(g, msg, 1000)
                End Using
                ShowMessage("", False)
                RaiseEvent BattleEnded(myReturnFLG, False)
            End If
        End If
    End Sub

    Private Function ShowMessage(text As String, Optional asQuestion As Boolean = False) As Boolean
        Disp.Enabled = False
        Dim back As Bitmap
        Dim pos As Point
        Dim dialogSize As Size = New Size(640, 320)
        pos = New Point((Disp.Width - dialogSize.Width) \ 2, (Disp.Height - dialogSize.Height) \ 2)
        Dim result As Boolean
        back = Overlays.CaptureImage(Disp)
        Calc.FillShade(back, pos, dialogSize, Color.Black, 50)
        Calc.DrawFrame(back, pos, dialogSize, Color.Gold, 1)
        myWaiting = True
        cMSG = New Overlays.ConfirmDialog(GameData.MainForm, pos, dialogSize, back, "はい", "いいえ")
        cMSG.ShowMessage(text, False, False, 10)
        Application.DoEvents()
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While myWaiting
        Application.DoEvents()
        result = cMSG.IsAccepted()
        Disp.BringToFront()
        cMSG.CloseDialog()
        cMSG = Nothing
        back.Dispose()
        Disp.Enabled = True
        Return result
    End Function

    Private Function ShowSelect(text As String, items As ArrayList, header As String, keyName As String, Optional option1 As Boolean = False, Optional option2 As Boolean = True) As String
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
        cMSG.ShowMessage(text, items, header, keyName, option1, option2, 16)
        Application.DoEvents()
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While myWaiting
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

    Private Sub cMSG_Closed() Handles cMSG.Closed
        myWaiting = False
    End Sub
End Class
