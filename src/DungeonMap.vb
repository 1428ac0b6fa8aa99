' Runs one dungeon floor inside a Windows Forms PictureBox. LoadFloor builds a maze of 96-pixel
' cells and places stairs, boxes, floor items, traps and monsters. It paints the static layers
' into MANMainMap and the discovered layout into MANMiniMap. Each key press, or each click on one
' of the player's nine 32-pixel subcells, goes through MoveChara or CheckCell, then MoveMonsters
' and NotifyPassing, and ShowMAP composes the 768×576 view. Battles, pickups, traps and stairs are
' raised as events, and a MonsterDefeated handler reports back through SetTurnContinues before the
' raising method reads FLGContinue. Cells are 1-based, and the player's floor cell is MANTop +
' MANPlyRow, MANLft + MANPlyCol.
Imports System.Drawing.Imaging

''' <summary>
''' The view shows 8 columns by 6 rows of cells. MANTop and MANLft count the floor rows and columns
''' that lie above and to the left of it.
''' </summary>
Public Class DungeonMap
  ''' <summary>
  ''' ActionStarted and ActionFinished bracket RunFloorEvent, RunTrapEffect, ProcessKeyDown and each
  ''' accepted click.
  ''' </summary>
  Public Event ActionStarted As ActionStartedHandler          '行動開始時
  Public Event ActionFinished As ActionFinishedHandler        '行動終了時
  ''' <summary>
  ''' Raised by NotifyPassing with True when the cell had already been passed before this visit, and
  ''' with False on the first pass.
  ''' </summary>
  Public Event ExplorationChanged As ExplorationChangedHandler 'セルを通過した時
  ''' <summary>
  ''' Raised by CheckCell for a floor item, or for a box whose Content is above 0. It carries the
  ''' entry's category and its Content value.
  ''' </summary>
  Public Event ItemPicked As ItemPickedHandler                'アイテムを拾った時
  ''' <summary>
  ''' Raised by MoveChara on stepping onto a trap, where FLGChecked tells whether the trap had been
  ''' revealed before, and by CheckCell with FLGChecked True. The third argument is the trap entry's
  ''' Content.
  ''' </summary>
  Public Event TrapTriggered As TrapTriggeredHandler          '罠にかかった時
  ''' <summary>
  ''' Raised by CheckCell on the stairs cell after it disables the display and sets FLGStairs, which
  ''' keeps the monsters from moving after that action.
  ''' </summary>
  Public Event StairsUsed As EncounterStartedHandler    '階段を使用した時
  ''' <summary>
  ''' Raised while FLGContinue is False. A handler that lets the player win must call
  ''' SetTurnContinues(True); only then is the monster removed. The second argument is True from
  ''' BattleMonster and False from JumpToMonster.
  ''' </summary>
  Public Event MonsterDefeated As MonsterDefeatedHandler      'モンスターと遭遇した時
  ''' <summary>
  ''' Raised when the monster turn after an action leaves FLGContinue False: from KeyDownMain after
  ''' the examine key, and from Disp_MouseClick.
  ''' </summary>
  Public Event IdleTurnPassed As IdleTurnHandler

  ''' <summary>
  ''' Created in New and added to the host control. Its Image is the 768×576 frame that every
  ''' drawing routine paints into, and its mouse handlers below drive pointer input.
  ''' </summary>
  Private WithEvents Disp As PictureBox

#Region "フィールド"
  ''' <summary>
  ''' Floor size in cells, set by LoadFloor. Floor coordinates run from 1 to these values.
  ''' </summary>
  Private MANRowCount As Integer
  Private MANColCount As Integer
  ''' <summary>
  ''' Floor cell under the mouse pointer; Disp_MouseLeave resets both to 0.
  ''' </summary>
  Private MANMouseRow As Integer
  Private MANMouseCol As Integer
  ''' <summary>
  ''' Player position inside the view, 1 to 6 for rows and 1 to 8 for columns. Add MANTop or MANLft
  ''' to get the floor cell.
  ''' </summary>
  Private MANPlyRow As Integer
  Private MANPlyCol As Integer
  ''' <summary>
  ''' Rows and columns scrolled off above and to the left of the view. Times 96 they give the source
  ''' offset into MANMainMap for each frame.
  ''' </summary>
  Private MANTop As Integer
  Private MANLft As Integer
  ''' <summary>
  ''' Subcell of the pointer, 1 to 3 each way, on the player's cell, or 0 when the pointer is
  ''' elsewhere. Disp_MouseClick acts on these values.
  ''' </summary>
  Private MANPointX As Integer
  Private MANPointY As Integer
  ''' <summary>
  ''' True while a key or click action runs, so Disp_MouseMove skips its pointer redraws.
  ''' </summary>
  Private MANFLGBusy As Boolean = False
  ''' <summary>
  ''' The whole floor at 96 pixels per cell, holding tiles, stairs, boxes, floor items and revealed
  ''' traps but no sprites. Frames crop the view out of it.
  ''' </summary>
  Private MANMainMap As Bitmap
  ''' <summary>
  ''' The minimap at 12 pixels per cell. It is transparent except for cells drawn on their first
  ''' visit.
  ''' </summary>
  Private MANMiniMap As Bitmap
  ''' <summary>
  ''' Statistics objects, one per cell, found by linear search on Row and Column or on Index.
  ''' </summary>
  Private MANCellList As New ArrayList
  ''' <summary>
  ''' Five-line message log with the oldest line at index 0 and the newest at 4. MANLogTips holds
  ''' the matching icon image key, or an empty string.
  ''' </summary>
  Private MANLogLines(4) As String
  Private MANLogTips(4) As String
  ''' <summary>
  ''' Text drawn at the bottom right by MANDrawFootMessage. MoveChara clears it at the start of each
  ''' step.
  ''' </summary>
  Private MANFootMessage As String = ""
  Private REPTurn As Counter
  ''' <summary>
  ''' REPLit at 1 means the floor is lit: the mask is skipped and monster moves animate. REPDetected
  ''' at 1 puts every monster on the minimap. REPSlowness counts the remaining turns with two
  ''' monster passes.
  ''' </summary>
  Private REPLit As Counter
  Private REPDetected As Counter
  Private REPCursed As Counter
  Private REPSlowness As Counter
  ''' <summary>
  ''' TimeSlot entries keyed "ID" &amp; Id. Stairs, boxes, floor items and traps all live here, and
  ''' every lookup by cell returns the first match.
  ''' </summary>
  Private ItemList As New Collection
  ''' <summary>
  ''' Token entries keyed "ID" &amp; ID. The key must be built from the ID for Remove to find an
  ''' entry.
  ''' </summary>
  Private MonList As New Collection
  ''' <summary>
  ''' While True, MANDrawRunProcess draws the 処理中 marker on each frame.
  ''' </summary>
  Private FLGNowRunProcess As Boolean = False
  Private TrapList As Collection
  ''' <summary>
  ''' Carries battle results back from event handlers. It is set False before MonsterDefeated is
  ''' raised and set True by SetTurnContinues. If it is still False afterwards, the rest of the
  ''' current action is cut short.
  ''' </summary>
  Private FLGContinue As Boolean = False
  ''' <summary>
  ''' Non-zero while the player sleeps. BattleMonster then wins without raising an event and resets
  ''' it to 0, which ends the sleep loops.
  ''' </summary>
  Private REPSleep As Counter
  ''' <summary>
  ''' Set when the stairs are used. Only ClearParamAll clears it, on the next LoadFloor.
  ''' </summary>
  Private FLGStairs As Boolean = False
#End Region

  ''' <summary>
  ''' Meant to be called from a MonsterDefeated handler. Events run synchronously, so the value is
  ''' already in place when BattleMonster or JumpToMonster reads FLGContinue right after RaiseEvent.
  ''' </summary>
  Public Sub SetTurnContinues(ByVal pFuncFLG As Boolean)
    FLGContinue = pFuncFLG
  End Sub

  ''' <summary>
  ''' Leaves the display disabled. It comes back on at the end of RunFloorEvent, LoadFloor,
  ''' BattleMonster or a finished input action.
  ''' </summary>
  Public Sub ShowMessageAndRefresh(ByVal pmsg As String)
    Disp.Enabled = False
    SetInfo(pmsg, "")
    ShowMAP()
  End Sub

  ''' <summary>
  ''' Resets per-floor state for LoadFloor. REPTurn and REPSleep keep their values. FLGContinue
  ''' starts True, so the first action on the floor is not treated as stopped.
  ''' </summary>
  Private Sub ClearParamAll()
    FLGContinue = True
    FLGStairs = False
    REPLit.SetValue(0)
    REPDetected.SetValue(0)
    REPCursed.SetValue(0)
    REPSlowness.SetValue(0)
    For fi As Integer = 0 To MANLogLines.Length - 1
      MANLogLines(fi) = ""
      MANLogTips(fi) = ""
    Next
    MANFootMessage = ""
    ItemList.Clear()
    MonList.Clear()
    MANCellList.Clear()
  End Sub

  ''' <summary>
  ''' Stores the caller's collection reference in TrapList.
  ''' </summary>
  Public Sub SetExternalObjects(ByRef lst As Collection)
    TrapList = lst
  End Sub

  ''' <summary>
  ''' Returns the bitmap currently assigned to the display, the same one every draw routine in this
  ''' class paints over.
  ''' </summary>
  Public Function GetFloorImage() As Bitmap
    Return CType(Disp.Image, Bitmap)
  End Function

  ''' <summary>
  ''' pitmVar narrows Weapon, Armor and Helmet to a kind: 1 to 8 are weapons, 9 to 11 armor and 13
  ''' and 14 helmets. An unknown Weapon or Helmet code gives an empty string, while an unknown Armor
  ''' code keeps 服. The other categories ignore pitmVar.
  ''' </summary>
  Public Function GetItemName(ByVal pitmtype As TimeSlot.SlotCategory, ByVal pitmVar As Integer) As String
    Dim fret As String = ""
    Select Case pitmtype
      Case TimeSlot.SlotCategory.Armor
        fret = "服"
        Select Case pitmVar
          Case 9
            fret = "重鎧"
          Case 10
            fret = "軽鎧"
          Case 11
            fret = "服"
        End Select
      Case TimeSlot.SlotCategory.DiskStone
        fret = "円盤石"
      Case TimeSlot.SlotCategory.Fruit
        fret = "果物"
      Case TimeSlot.SlotCategory.Herb
        fret = "薬草"
      Case TimeSlot.SlotCategory.KeyItem
        fret = "重要アイテム"
      Case TimeSlot.SlotCategory.Medicine
        fret = "薬"
      Case TimeSlot.SlotCategory.Meat
        fret = "肉"
      Case TimeSlot.SlotCategory.Shield
        fret = "盾"
      Case TimeSlot.SlotCategory.SecretBook
        fret = "秘技書"
      Case TimeSlot.SlotCategory.Weapon
        fret = "武器"
        Select Case pitmVar
          Case 1
            fret = "刀"
          Case 2
            fret = "小太刀"
          Case 3
            fret = "両手剣"
          Case 4
            fret = "片手剣"
          Case 5
            fret = "弓"
          Case 6
            fret = "グラブ"
          Case 7
            fret = "槍"
          Case 8
            fret = "杖"
          Case Else
            fret = ""
        End Select
      Case TimeSlot.SlotCategory.Helmet
        fret = "洞窟帽子"
        Select Case pitmVar
          Case 13
            fret = "兜"
          Case 14
            fret = "帽子"
          Case Else
            fret = ""
        End Select
      Case TimeSlot.SlotCategory.Treasure
        fret = "売却アイテム"
      Case TimeSlot.SlotCategory.Material
        fret = "鉱石"
    End Select
    Return fret
  End Function

  ''' <summary>
  ''' Returns the category name only. ShowItemMessage uses it as the image key of the log icon, and
  ''' DrawingMap prefixes it with 拡大 for the floor item image, so each string here must be the name
  ''' of a loaded image.
  ''' </summary>
  Public Function GetItemName(ByVal pitmtype As TimeSlot.SlotCategory) As String
    Dim fret As String = ""
    Select Case pitmtype
      Case TimeSlot.SlotCategory.Armor
        fret = "服"
      Case TimeSlot.SlotCategory.DiskStone
        fret = "円盤石"
      Case TimeSlot.SlotCategory.Fruit
        fret = "果物"
      Case TimeSlot.SlotCategory.Herb
        fret = "薬草"
      Case TimeSlot.SlotCategory.KeyItem
        fret = "重要アイテム"
      Case TimeSlot.SlotCategory.Medicine
        fret = "薬"
      Case TimeSlot.SlotCategory.Meat
        fret = "肉"
      Case TimeSlot.SlotCategory.Shield
        fret = "盾"
      Case TimeSlot.SlotCategory.SecretBook
        fret = "秘技書"
      Case TimeSlot.SlotCategory.Weapon
        fret = "武器"
      Case TimeSlot.SlotCategory.Helmet
        fret = "洞窟帽子"
      Case TimeSlot.SlotCategory.Treasure
        fret = "売却アイテム"
      Case TimeSlot.SlotCategory.Material
        fret = "鉱石"
    End Select
    Return fret
  End Function

  ''' <summary>
  ''' True when a monster occupies the cell. This is the same test as IsMonsterFree with direction
  ''' 0, negated.
  ''' </summary>
  Private Function ExistsMonster(ByVal pRow As Integer, ByVal pCol As Integer) As Boolean
    Dim ret As Boolean = False
    For Each mon As Token In MonList
      If mon.Column = pCol AndAlso mon.Row = pRow Then
        ret = True
        Exit For
      End If
    Next
    Return ret
  End Function

  ''' <summary>
  ''' 指定の座標へ移動し、モンスターがいる場合には戦闘を行う
  ''' </summary>
  Private Sub JumpToMonster(ByVal pRow As Integer, ByVal pCol As Integer)
    Dim fx As Integer
    Dim fy As Integer
    ' Viewport placement matches MovePlayerTo. A 6×8 floor fills the view exactly, so the view
    ' position equals the floor cell, and MANTop and MANLft stay at the 0 that LoadFloor set.
    If MANRowCount = 6 AndAlso MANColCount = 8 Then
      MANPlyRow = pRow
      MANPlyCol = pCol
    Else
      ' Otherwise the player stays on view row 3 unless that would scroll past an edge. On a
      ' 10-row floor, row 2 gives view row 2 with MANTop 0 and row 6 gives view row 3 with MANTop
      ' 3. Row 9 gives 10 − 9 = 1 < 3, so view row 5 with MANTop 4.
      If pRow - 3 < 0 Then
        MANPlyRow = pRow
        MANTop = 0
      ElseIf MANRowCount - pRow < 3 Then
        MANPlyRow = 6 - (MANRowCount - pRow)
        MANTop = MANRowCount - 6
      Else
        MANPlyRow = 3
        MANTop = pRow - 3
      End If
      ' Columns work the same way with 4 and 8. On a 12-column floor, column 10 gives 12 − 10 = 2
      ' < 4, so view column 6 with MANLft 4.
      If pCol - 4 < 0 Then
        MANPlyCol = pCol
        MANLft = 0
      ElseIf MANColCount - pCol < 4 Then
        MANPlyCol = 8 - (MANColCount - pCol)
        MANLft = MANColCount - 8
      Else
        MANPlyCol = 4
        MANLft = pCol - 4
      End If
    End If
    Dim FLGDefeated As Boolean
    Dim fmonid As Integer
    '壁情報により画像の位置を分類する
    Dim fwall As Integer = GetCellStatistic(pRow, pCol, Statistics.StatisticKind.Floor)
    ' The tile groups are: tiles open to the left; tiles open upward but not left; tiles open to
    ' the right but not left or up (5 and 9); and the down-only tile. So (fx, fy) is the 32-pixel
    ' subcell offset of the first open side, in the order left, up, right, down. Tile 0 matches
    ' nothing and leaves both offsets at 0.
    Select Case fwall
      Case 1, 2, 4, 10, 11, 13, 14, 15
        fx = 0
        fy = 32
      Case 3, 7, 8, 12
        fx = 32
        fy = 0
      Case 5, 9
        fx = 64
        fy = 32
      Case 6
        fx = 32
        fy = 64
    End Select
    ' Maps the target cell before the frame is composed, so the minimap in this frame already
    ' shows it.
    SetStartMappingNOPassing(pRow, pCol)
    ' Draws one full frame, then pauses 100 ms with DoEvents so the jump is visible before the
    ' battle event runs.
    Using fg As Graphics = Graphics.FromImage(Disp.Image)
      fg.DrawImage(MANMainMap, 0, 0, New Rectangle(MANLft * 96, MANTop * 96, 768, 576), GraphicsUnit.Pixel)
      fg.DrawImage(GameData.Images.GetImage("人物"), fx, fy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
      MANDrawMonster(fg, 0, 0, 0)
      MANDrawMask(fg, 0, 0)
      MANDrawMapping(fg)
      MANDrawMessage(fg)
      MANDrawRunProcess(fg)
      Disp.Refresh()
      Threading.Thread.Sleep(100)
      Application.DoEvents()
    End Using
    fmonid = 0
    FLGDefeated = False
    ' Finds the monster on the target cell. Its key is "ID" & ID, matching CreateMonsters.
    For Each mon As Token In MonList
      If mon.Column = pCol AndAlso mon.Row = pRow Then
        ' A sleeping monster (SleepTurns above 0) is removed without raising MonsterDefeated.
        If mon.SleepTurns > 0 Then
          FLGDefeated = True
          MonList.Remove("ID" & mon.ID)
        End If
        fmonid = mon.ID
        Exit For
      End If
    Next
    ' An awake monster is fought through MonsterDefeated with a second argument of False. It is
    ' removed only if the handler sets FLGContinue back to True. With no monster on the cell,
    ' fmonid stays 0 and nothing is raised.
    If Not FLGDefeated Then
      If fmonid > 0 Then
        FLGContinue = False
        RaiseEvent MonsterDefeated(fmonid, False, False)
        If FLGContinue Then
          MonList.Remove("ID" & fmonid)
          SetInfo("モンスターを倒した", "")
          ShowMAP()
        End If
      End If
    Else
      SetInfo("モンスターを倒した", "")
    End If
    ShowMAP()
  End Sub

  ''' <summary>
  ''' 円盤石の効果を実行する
  ''' </summary>
  Public Sub RunFloorEvent(ByVal pEffect As CaveScreen.DiskStoneEffect)
    Dim frow As Integer
    Dim fcol As Integer
    Dim FLGmove As Boolean = True
    ' Brackets the whole effect. First come ActionStarted, the 処理中 marker and a disabled display.
    ' After the effect come one monster turn (unless skipped), ActionFinished, a redraw and a
    ' re-enabled display.
    RaiseEvent ActionStarted()
    FLGNowRunProcess = True
    Disp.Enabled = False
    Select Case pEffect
      Case CaveScreen.DiskStoneEffect.MonsterWarp
        ' This warp does not mark the target cell as passed, unlike the stairs, random and
        ' treasure warps below.
        If MonList.Count > 0 Then
          ' Walks to the fmonIndex-th monster in enumeration order.
          Dim fmonIndex As Integer = Calc.RandomBetween(0, MonList.Count - 1)
          Dim i As Integer = 0
          For Each mon As Token In MonList
            If fmonIndex = i Then
              frow = mon.Row
              fcol = mon.Column
              Exit For
            End If
            i += 1
          Next
          JumpToMonster(frow, fcol)
        Else
          SetInfo("モンスターがいない", "")
        End If

      Case CaveScreen.DiskStoneEffect.StairsWarp
        ' Takes the first stairs entry in ItemList. A monster on that cell is fought through
        ' JumpToMonster; otherwise the player is simply moved there.
        For Each itm As TimeSlot In ItemList
          If itm.Mode = TimeSlot.SlotMode.階段 Then
            frow = itm.Row
            fcol = itm.Column
            Exit For
          End If
        Next
        If ExistsMonster(frow, fcol) Then
          JumpToMonster(frow, fcol)
        Else
          MovePlayerTo(frow, fcol)
        End If
        ' Read from the view position after the move, so it records the destination cell whichever
        ' branch ran.
        SetCellStatistic(MANTop + MANPlyRow, MANLft + MANPlyCol, Statistics.StatisticKind.Passed, 1)
        SetStartMappingNOPassing(MANTop + MANPlyRow, MANLft + MANPlyCol)
        ShowMAP()

      Case CaveScreen.DiskStoneEffect.RandomWarp
        ' Any cell may be chosen, including the current one. Only a monster on it changes the path
        ' taken.
        frow = Calc.RandomBetween(1, MANRowCount)
        fcol = Calc.RandomBetween(1, MANColCount)
        If ExistsMonster(frow, fcol) Then
          JumpToMonster(frow, fcol)
        Else
          MovePlayerTo(frow, fcol)
        End If
        SetCellStatistic(MANTop + MANPlyRow, MANLft + MANPlyCol, Statistics.StatisticKind.Passed, 1)
        SetStartMappingNOPassing(MANTop + MANPlyRow, MANLft + MANPlyCol)
        ShowMAP()

      Case CaveScreen.DiskStoneEffect.TreasureWarp
        Dim TrsNum As Integer = 0
        ' Content 0 marks an opened box (RedrawCell and MANDrawMapping draw it as opened), so
        ' only full boxes are counted and targeted.
        For Each itm As TimeSlot In ItemList
          '中身のある宝箱の時
          If itm.Mode = TimeSlot.SlotMode.宝箱 AndAlso itm.Content > 0 Then
            TrsNum += 1
          End If
        Next
        If TrsNum > 0 Then
          Dim fTrsNum As Integer = 0
          ' TrsNum becomes a 0-based pick among the full boxes, and the second loop counts full
          ' boxes again to reach it. With 3 full boxes and a roll of 1, the target is the second
          ' full box in ItemList order.
          TrsNum = Calc.RandomBetween(0, TrsNum - 1)
          For Each itm As TimeSlot In ItemList
            If itm.Mode = TimeSlot.SlotMode.宝箱 AndAlso itm.Content > 0 Then
              If fTrsNum = TrsNum Then
                frow = itm.Row
                fcol = itm.Column
                Exit For
              End If
              fTrsNum += 1
            End If
          Next
          If ExistsMonster(frow, fcol) Then
            JumpToMonster(frow, fcol)
          Else
            MovePlayerTo(frow, fcol)
          End If
          SetCellStatistic(MANTop + MANPlyRow, MANLft + MANPlyCol, Statistics.StatisticKind.Passed, 1)
          SetStartMappingNOPassing(MANTop + MANPlyRow, MANLft + MANPlyCol)
          ShowMAP()
        Else
          SetInfo("宝箱がなかった", "")
        End If

      Case CaveScreen.DiskStoneEffect.Lighten
        ' REPLit 1 lifts the vision mask (MANDrawMask draws only at 0) and lets every visible
        ' monster step animate.
        REPLit.SetValue(1)
        ShowMAP()

      Case CaveScreen.DiskStoneEffect.MonsterMapping
        ' While REPDetected is above 0, MANDrawMapping draws every monster on the minimap whether
        ' or not its cell is mapped.
        REPDetected.SetValue(1)
        ShowMAP()

      Case CaveScreen.DiskStoneEffect.MonsterVanish
        SetInfo("洞窟からモンスターの気配が消えた", "")
        ' Empties MonList by key, so later monster turns on this floor have nothing to move.
        For Each mon As Token In MonList
          MonList.Remove("ID" & mon.ID)
        Next
        ShowMAP()

      Case CaveScreen.DiskStoneEffect.TrapVanish
        SetInfo("フロアの罠が消えた", "")
        ' Each trap is painted over with its bare floor tile in MANMainMap, so a revealed trap
        ' icon disappears. Its entry is then removed by key.
        Using fg As Graphics = Graphics.FromImage(MANMainMap)
          For Each itm As TimeSlot In ItemList
            If itm.Mode = TimeSlot.SlotMode.罠 Then
              Dim ftile As Integer = GetCellStatistic(itm.Row, itm.Column, Statistics.StatisticKind.Floor)
              fg.DrawImage(GameData.Images.GetImage("tile" & ftile), (itm.Column - 1) * 96, (itm.Row - 1) * 96, New Rectangle(0, 0, 96, 96), GraphicsUnit.Pixel)
              ItemList.Remove("ID" & itm.Id)
            End If
          Next
        End Using

      Case CaveScreen.DiskStoneEffect.MonsterSleep
        SetInfo("モンスターは眠りについた", "")
        ' Only awake monsters (SleepTurns 0) get a new count of 5 to 8. A monster already asleep
        ' keeps its remaining turns, and MoveMonsters counts it down by one per pass.
        For Each mon As Token In MonList
          If mon.SleepTurns = 0 Then
            mon.SleepTurns = Calc.RandomBetween(5, 8)
          End If
        Next

      Case CaveScreen.DiskStoneEffect.TrapIncrease
        SetInfo("洞窟に罠が増えた", "")
        ' AddTraps places hidden traps. They are not drawn on MANMainMap until MoveChara reveals
        ' them.
        AddTraps()

      Case CaveScreen.DiskStoneEffect.Slowness
        SetInfo("体が重くなった", "")
        ' An active Slowness is not extended; a new roll happens only once REPSlowness is back at 0.
        If REPSlowness.GetValue() = 0 Then
          REPSlowness.SetValue(Calc.RandomBetween(4, 7))
        End If

      Case CaveScreen.DiskStoneEffect.PlayerSleep
        ' Up to five monster turns pass with the player standing still. The loop ends early when
        ' BattleMonster resets REPSleep to 0 after a monster reaches the player, or when
        ' FLGContinue is False.
        REPSleep.SetValue(1)
        For fi As Integer = 1 To 5
          SetInfo("眠っている", "")
          MoveMonsters()
          NotifyPassing()
          ShowMAP()
          Threading.Thread.Sleep(10)
          Application.DoEvents()
          If REPSleep.GetValue() = 0 Or Not FLGContinue Then
            Exit For
          End If
        Next
        ' Cleared here as well, so the player is awake after all five turns even if no battle
        ' happened.
        REPSleep.SetValue(0)
        '除外フラグを設定
        FLGmove = False

      Case CaveScreen.DiskStoneEffect.Confusion
        Dim fdirs() As Integer
        ' Up to five forced steps. Each step shuffles directions 1 to 4 and takes the first one
        ' open on the current tile. Monsters are not checked here, so MoveChara fights any monster
        ' in that direction. Each step already includes a monster turn and NotifyPassing, which is
        ' why FLGmove is cleared.
        For fi As Integer = 1 To 5
          ' Maps the cell being left before each step.
          SetStartMappingNOPassing(MANTop + MANPlyRow, MANLft + MANPlyCol)
          SetInfo("混乱している", "")
          fdirs = Calc.Shuffle(Calc.Sequence(1, 4), 0)
          Dim ftile As Integer = GetCellStatistic(MANTop + MANPlyRow, MANLft + MANPlyCol, Statistics.StatisticKind.Floor)
          For fmc As Integer = 0 To fdirs.Length - 1
            If CanMoveDirection(ftile, fdirs(fmc)) Then
              MoveChara(fdirs(fmc))
              MoveMonsters()
              NotifyPassing()
              ShowMAP()
              Threading.Thread.Sleep(10)
              Application.DoEvents()
              Exit For
            End If
            If Not FLGContinue Then
              Exit For
            End If
          Next
          If Not FLGContinue Then
            Exit For
          End If
        Next
        '除外フラグを設定
        FLGmove = False

      Case CaveScreen.DiskStoneEffect.MonsterDecrease
        SetInfo("洞窟からモンスターの気配が減った", "")
        If MonList.Count > 0 Then
          ' Removes one monster chosen by its position in enumeration order, the same way
          ' MonsterWarp chooses its target.
          Dim fmonIndex As Integer = Calc.RandomBetween(0, MonList.Count - 1)
          Dim i As Integer = 0
          For Each mon As Token In MonList
            If fmonIndex = i Then
              MonList.Remove("ID" & mon.ID)
              Exit For
            End If
            i += 1
          Next
        End If
        ShowMAP()
    End Select
    '除外対象でない時
    If FLGmove AndAlso FLGContinue Then
      ' Skipped when an effect already ran its own monster turns (FLGmove False) or when a lost
      ' battle left FLGContinue False.
      MoveMonsters()
    End If
    RaiseEvent ActionFinished()
    FLGNowRunProcess = False
    ShowMAP()
    Disp.Enabled = True
  End Sub

  ''' <summary>
  ''' 罠の効果を実行する
  ''' </summary>
  Public Sub RunTrapEffect(ByVal pTrap As TrapKind)
    ' Runs a triggered trap's effect. Only Teleport, Confusion and Sleep move the player or pass
    ' turns here; other kinds only raise ActionStarted and ActionFinished. Unlike RunFloorEvent,
    ' it does not set FLGNowRunProcess itself.
    RaiseEvent ActionStarted()
    Select Case pTrap
      Case TrapKind.Teleport
        ' Maps the trap cell before the player leaves it.
        SetStartMappingNOPassing(MANTop + MANPlyRow, MANLft + MANPlyCol)
        Dim FLGfree As Boolean = True
        Dim frow As Integer
        Dim fcol As Integer
        ' Rolls cells until one holds no monster; the player's own cell can be chosen. The loop
        ' ends only once such a cell comes up.
        Do
          frow = Calc.RandomBetween(1, MANRowCount)
          fcol = Calc.RandomBetween(1, MANColCount)
          FLGfree = True
          For Each mon As Token In MonList
            If mon.Row = frow AndAlso mon.Column = fcol Then
              FLGfree = False
              Exit For
            End If
          Next
        Loop While Not FLGfree
        ' MovePlayerTo recentres the view and maps the cell, but it does not set Passed or check
        ' what lies on the cell.
        MovePlayerTo(frow, fcol)

      Case TrapKind.Confusion
        SetStartMappingNOPassing(MANTop + MANPlyRow, MANLft + MANPlyCol)
        Dim fdirs() As Integer
        ' The same forced walk as the Confusion floor effect, except that FLGContinue is checked
        ' only between steps.
        For fi As Integer = 1 To 5
          SetInfo("混乱している", "")
          fdirs = Calc.Shuffle(Calc.Sequence(1, 4), 0)
          Dim ftile As Integer = GetCellStatistic(MANTop + MANPlyRow, MANLft + MANPlyCol, Statistics.StatisticKind.Floor)
          For fmc As Integer = 0 To fdirs.Length - 1
            If CanMoveDirection(ftile, fdirs(fmc)) Then
              MoveChara(fdirs(fmc))
              MoveMonsters()
              NotifyPassing()
              ShowMAP()
              Threading.Thread.Sleep(10)
              Application.DoEvents()
              Exit For
            End If
          Next
          If Not FLGContinue Then
            Exit For
          End If
        Next

      Case TrapKind.Sleep
        REPSleep.SetValue(1)
        ' The same sleep as the PlayerSleep floor effect. It ends early only when a battle resets
        ' REPSleep to 0.
        For fi As Integer = 1 To 5
          SetInfo("眠っている", "")
          MoveMonsters()
          NotifyPassing()
          ShowMAP()
          Threading.Thread.Sleep(10)
          Application.DoEvents()
          If REPSleep.GetValue() = 0 Then
            Exit For
          End If
        Next
        REPSleep.SetValue(0)
    End Select
    RaiseEvent ActionFinished()
  End Sub

  ''' <summary>
  ''' Stores the value in REPTurn, which New starts at 3.
  ''' </summary>
  Public Sub SetTurnCount(ByVal pTurn As Integer)
    REPTurn.SetValue(pTurn)
  End Sub

  ''' <summary>
  ''' Lets the caller report a cell outcome. A non-empty pmsg joins the log, and pFootMsg replaces
  ''' the foot text (an empty string clears it). With FLGRemove, the first entry on the cell is
  ''' dropped and the cell is repainted as a bare tile in MANMainMap before the frame is redrawn.
  ''' </summary>
  Public Sub ShowCellResult(ByVal pRow As Integer, ByVal pCol As Integer, ByVal FLGRemove As Boolean, ByVal pmsg As String, ByVal pFootMsg As String)
    If pmsg <> "" Then
      SetInfo(pmsg, "")
    End If
    MANFootMessage = pFootMsg
    If FLGRemove Then
      RemoveItemList(pRow, pCol)
      Using fg As Graphics = Graphics.FromImage(MANMainMap)
        Dim ftile As Integer = GetCellStatistic(pRow, pCol, Statistics.StatisticKind.Floor)
        fg.DrawImage(GameData.Images.GetImage("tile" & ftile), (pCol - 1) * 96, (pRow - 1) * 96, New Rectangle(0, 0, 96, 96), GraphicsUnit.Pixel)
      End Using
    End If
    ShowMAP()
  End Sub

  ''' <summary>
  ''' Collection.Add throws on a duplicate key, so each pID may be used only once. CreateFloorList
  ''' passes cell indices after checking that the cell is free, and AddTraps numbers past the
  ''' largest Id.
  ''' </summary>
  Private Sub AddItemList(ByVal pID As Integer, ByVal pRow As Integer, ByVal pCol As Integer, ByVal pMode As TimeSlot.SlotMode, ByVal pCategory As TimeSlot.SlotCategory, ByVal pValue As Integer)
    Dim itm As New TimeSlot(pID, pRow, pCol, pMode, pCategory, pValue)
    ItemList.Add(itm, "ID" & pID)
  End Sub

  ''' <summary>
  ''' Removes only the first entry found on the cell and then returns. A cell with no entry is left
  ''' as it is.
  ''' </summary>
  Private Sub RemoveItemList(ByVal pRow As Integer, ByVal pCol As Integer)
    For Each itm As TimeSlot In ItemList
      If itm.Row = pRow AndAlso itm.Column = pCol Then
        ItemList.Remove("ID" & itm.Id)
        Exit Sub
      End If
    Next
  End Sub

  ''' <summary>
  ''' Returns True when no entry sits on the cell and False when one does.
  ''' </summary>
  Private Function GetItmExist(ByVal pRow As Integer, ByVal pCol As Integer) As Boolean
    Dim ret As Boolean = True
    For Each itm As TimeSlot In ItemList
      '条件に一致するアイテムが見つかったとき
      If itm.Row = pRow AndAlso itm.Column = pCol Then
        ret = False
        Exit For
      End If
    Next
    Return ret
  End Function

  ''' <summary>
  ''' SlotMode.Null means the cell is free. CreateFloorList and AddTraps rely on this to keep one
  ''' entry per cell.
  ''' </summary>
  Private Function GetItmMode(ByVal pRow As Integer, ByVal pCol As Integer) As TimeSlot.SlotMode
    Dim ret As TimeSlot.SlotMode = TimeSlot.SlotMode.Null
    For Each itm As TimeSlot In ItemList
      If itm.Row = pRow AndAlso itm.Column = pCol Then
        ret = itm.Mode
        Exit For
      End If
    Next
    Return ret
  End Function

  ''' <summary>
  ''' Calls OpenBox on the first entry on the cell. RedrawCell and MANDrawMapping then read that
  ''' entry's Content to tell whether the box is opened.
  ''' </summary>
  Private Sub SetItmOpened(ByVal pRow As Integer, ByVal pCol As Integer)
    For Each itm As TimeSlot In ItemList
      If itm.Row = pRow AndAlso itm.Column = pCol Then
        itm.OpenBox()
        Exit Sub
      End If
    Next
  End Sub

  ''' <summary>
  ''' Copies the first matching entry's Mode, Content and Category into the ByRef arguments. With no
  ''' entry, they keep the caller's values.
  ''' </summary>
  Private Sub GetItmInfo(ByVal pRow As Integer, ByVal pCol As Integer, ByRef pMode As Integer, ByRef pCategory As TimeSlot.SlotCategory, ByRef pValue As Integer)
    For Each itm As TimeSlot In ItemList
      If itm.Row = pRow AndAlso itm.Column = pCol Then
        pMode = itm.Mode
        pValue = itm.Content
        pCategory = itm.Category
        Exit Sub
      End If
    Next
  End Sub

  ''' <summary>
  ''' Coordinates with no cell in MANCellList are silently ignored.
  ''' </summary>
  Private Sub SetCellStatistic(ByVal pRow As Integer, ByVal pCol As Integer, ByVal pKind As Statistics.StatisticKind, ByVal pValue As Integer)
    'ターゲットマップセルの情報を更新
    For Each cell As Statistics In MANCellList
      If cell.Row = pRow AndAlso cell.Column = pCol Then
        cell.SetStatistic(pKind, pValue)
        Exit Sub
      End If
    Next
  End Sub

  ''' <summary>
  ''' Returns 0 for a coordinate missing from MANCellList. As a Floor value, CanMoveDirection treats
  ''' that as no open side; as Mapped, it reads as not yet visited.
  ''' </summary>
  Private Function GetCellStatistic(ByVal pRow As Integer, ByVal pCol As Integer, ByVal pKind As Statistics.StatisticKind) As Integer
    Dim ret As Integer = 0
    For Each cell As Statistics In MANCellList
      If cell.Row = pRow AndAlso cell.Column = pCol Then
        ret = cell.GetStatistic(pKind)
        Exit For
      End If
    Next
    Return ret
  End Function

  ''' <summary>
  ''' Leaves pRow and pCol unchanged when no cell has pIndex. LoadFloor assigns indices from 1 in
  ''' row-major order, so on an 8-column floor index 10 is row 2, column 2.
  ''' </summary>
  Private Sub GetCellPosition(ByVal pIndex As Integer, ByRef pRow As Integer, ByRef pCol As Integer)
    For Each cell As Statistics In MANCellList
      If cell.Index = pIndex Then
        pRow = cell.Row
        pCol = cell.Column
        Exit Sub
      End If
    Next
  End Sub

  ''' <summary>
  ''' Returns 0 when the cell is missing; no real cell has index 0.
  ''' </summary>
  Private Function GetCellIndex(ByVal pRow As Integer, ByVal pCol As Integer) As Integer
    Dim ret As Integer = 0
    For Each cell As Statistics In MANCellList
      If cell.Row = pRow AndAlso cell.Column = pCol Then
        ret = cell.Index
        Exit For
      End If
    Next
    Return ret
  End Function

  ''' <summary>
  ''' True when every cell with an open side (Floor above 0) has been passed. An empty list also
  ''' gives True.
  ''' </summary>
  Private Function IsAllCleared() As Boolean
    Dim ret As Boolean = True
    For Each cell As Statistics In MANCellList
      If cell.Passed = 0 AndAlso cell.Floor > 0 Then
        ret = False
        Exit For
      End If
    Next
    Return ret
  End Function

  ''' <summary>
  ''' 壁パターンから指定方向へ移動可能か判断する
  ''' </summary>
  ''' <param name="pTile">壁パターン</param>
  ''' <param name="pDir">方向(1:上 2:左 3:右 4:下)</param>
  Private Function CanMoveDirection(ByVal pTile As Integer, ByVal pDir As Integer) As Boolean
    ' Each set lists the patterns from GetWallPtnbyWallList whose flag for that side is True: up
    ' uses element 0, left 1, right 2 and down 3. Pattern 0 has no open side and pattern 1 all
    ' four, hence the shortcuts. A direction outside 1 to 4 gives False.
    Dim ret As Boolean = False
    If pTile = 0 Then
      ret = False
    ElseIf pTile = 1 Then
      ret = True
    Else
      Select Case pDir
        Case 1
          Select Case pTile
            Case 1, 3, 7, 8, 10, 12, 13, 14
              ret = True
          End Select
        Case 2
          Select Case pTile
            Case 1, 2, 4, 10, 11, 13, 14, 15
              ret = True
          End Select
        Case 3
          Select Case pTile
            Case 1, 2, 5, 8, 9, 12, 14, 15
              ret = True
          End Select
        Case 4
          Select Case pTile
            Case 1, 3, 6, 9, 11, 12, 13, 15
              ret = True
          End Select
      End Select
    End If
    Return ret
  End Function

  ''' <summary>
  ''' Encodes the four side flags as one of 16 patterns: element 0 is up, 1 left, 2 right, 3 down,
  ''' and True means passable. The pattern number also names the tile and mapping images. For
  ''' example {True, False, True, False}, up and right open, is pattern 8. An array whose length is
  ''' not 4 gives 0.
  ''' </summary>
  Private Function GetWallPtnbyWallList(ByVal pWalllist() As Boolean) As Integer
    Dim ret As Integer = 0
    If pWalllist.Length <> 4 Then
      Return ret
    End If

    If Not pWalllist(0) AndAlso Not pWalllist(1) AndAlso Not pWalllist(2) AndAlso Not pWalllist(3) Then
      ret = 0
    ElseIf pWalllist(0) AndAlso pWalllist(1) AndAlso pWalllist(2) AndAlso pWalllist(3) Then
      ret = 1
    ElseIf Not pWalllist(0) AndAlso pWalllist(1) AndAlso pWalllist(2) AndAlso Not pWalllist(3) Then
      ret = 2
    ElseIf pWalllist(0) AndAlso Not pWalllist(1) AndAlso Not pWalllist(2) AndAlso pWalllist(3) Then
      ret = 3
    ElseIf Not pWalllist(0) AndAlso pWalllist(1) AndAlso Not pWalllist(2) AndAlso Not pWalllist(3) Then
      ret = 4
    ElseIf Not pWalllist(0) AndAlso Not pWalllist(1) AndAlso pWalllist(2) AndAlso Not pWalllist(3) Then
      ret = 5
    ElseIf Not pWalllist(0) AndAlso Not pWalllist(1) AndAlso Not pWalllist(2) AndAlso pWalllist(3) Then
      ret = 6
    ElseIf pWalllist(0) AndAlso Not pWalllist(1) AndAlso Not pWalllist(2) AndAlso Not pWalllist(3) Then
      ret = 7
    ElseIf pWalllist(0) AndAlso Not pWalllist(1) AndAlso pWalllist(2) AndAlso Not pWalllist(3) Then
      ret = 8
    ElseIf Not pWalllist(0) AndAlso Not pWalllist(1) AndAlso pWalllist(2) AndAlso pWalllist(3) Then
      ret = 9
    ElseIf pWalllist(0) AndAlso pWalllist(1) AndAlso Not pWalllist(2) AndAlso Not pWalllist(3) Then
      ret = 10
    ElseIf Not pWalllist(0) AndAlso pWalllist(1) AndAlso Not pWalllist(2) AndAlso pWalllist(3) Then
      ret = 11
    ElseIf pWalllist(0) AndAlso Not pWalllist(1) AndAlso pWalllist(2) AndAlso pWalllist(3) Then
      ret = 12
    ElseIf pWalllist(0) AndAlso pWalllist(1) AndAlso Not pWalllist(2) AndAlso pWalllist(3) Then
      ret = 13
    ElseIf pWalllist(0) AndAlso pWalllist(1) AndAlso pWalllist(2) AndAlso Not pWalllist(3) Then
      ret = 14
    ElseIf Not pWalllist(0) AndAlso pWalllist(1) AndAlso pWalllist(2) AndAlso pWalllist(3) Then
      ret = 15
    End If
    Return ret
  End Function

  ''' <summary>
  ''' 指定方向に移動した先にモンスターがいないか判断する
  ''' </summary>
  Private Function IsMonsterFree(ByVal pRow As Integer, ByVal pCol As Integer, Optional ByVal pDir As Integer = 0) As Boolean
    ' pRow and pCol are ByVal, so shifting them to the neighbour in pDir leaves the caller's
    ' values alone. pDir 0 tests the cell itself. Directions are 1 up, 2 left, 3 right and 4 down.
    Dim ret As Boolean = True
    If pDir > 0 Then
      Select Case pDir
        Case 1
          pRow -= 1
        Case 2
          pCol -= 1
        Case 3
          pCol += 1
        Case 4
          pRow += 1
      End Select
    End If
    For Each mon As Token In MonList
      If mon.Column = pCol AndAlso mon.Row = pRow Then
        ret = False
        Exit For
      End If
    Next
    Return ret
  End Function

  ''' <summary>
  ''' モンスターを生成する
  ''' </summary>
  ''' <param name="pNum">モンスター数</param>
  ''' <param name="pRow">プレイヤーの座標X</param>
  ''' <param name="pCol">プレイヤーの座標Y</param>
  Private Sub CreateMonsters(ByVal pNum As Integer, ByVal pRow As Integer, ByVal pCol As Integer)
    ' IDs run from 1 to pNum with keys "ID" & ID, matching the removals elsewhere. Each monster
    ' rerolls until its cell has no monster and is not the player's start, so pNum must stay below
    ' the cell count for the loop to end.
    For fi As Integer = 1 To pNum
      Dim mon As New Token(fi)
      Dim FLGfree As Boolean = False
      Dim frow As Integer
      Dim fcol As Integer
      Do
        frow = Calc.RandomBetween(1, MANRowCount)
        fcol = Calc.RandomBetween(1, MANColCount)
        FLGfree = IsMonsterFree(frow, fcol, 0)
        If FLGfree AndAlso frow = pRow AndAlso fcol = pCol Then
          FLGfree = False
        End If
        If FLGfree Then
          mon.Row = frow
          mon.Column = fcol
        End If
      Loop While Not FLGfree
      MonList.Add(mon, "ID" & fi)
    Next
  End Sub

  ''' <summary>
  ''' モンスターの移動
  ''' </summary>
  Private Sub MoveMonsters()
    ' Source offset of the view inside MANMainMap, used as the background crop for every animation
    ' frame.
    Dim fpx As Integer = MANLft * 96
    Dim fpy As Integer = MANTop * 96
    Dim FLGStop As Boolean = False
    Dim fmx As Integer
    Dim fmy As Integer
    ' Draws straight into the display image. Each animation frame rebuilds the whole view, leaves
    ' the moving monster out of MANDrawMonster, and draws it at its in-between position instead.
    Using fg As Graphics = Graphics.FromImage(Disp.Image)
      Dim fcnt As Integer
      ' While REPSlowness is above zero the monsters get two passes per turn and the counter drops by
      ' one. A Slowness roll of 4 to 7 therefore gives that many double turns.
      If REPSlowness.GetValue() > 0 Then
        fcnt = 1
        REPSlowness.Subtract(1)
      Else
        fcnt = 0
      End If
      For ftime As Integer = 0 To fcnt
        For Each mon As Token In MonList
          ' SleepTurns is the sleep count. At 0 the monster is awake and moves; above 0 it drops by
          ' one per pass instead of moving.
          If mon.SleepTurns = 0 Then
            ' Directions are reshuffled for every monster on every pass, so the order of
            ' candidates is random each time.
            Dim fdirs() As Integer = Calc.Shuffle(Calc.Sequence(1, 4), 0)
            Dim ftile As Integer = GetCellStatistic(mon.Row, mon.Column, Statistics.StatisticKind.Floor)
            Dim fdir As Integer = 0
            For fi As Integer = 0 To fdirs.Length - 1
              ' Takes a random direction that is open on the monster's tile, leads to a cell with
              ' no other monster, and differs from the one stored in Direction. The player's cell is
              ' not tested here; reaching it is handled by the fstep 2 battle below.
              If mon.Direction <> fdirs(fi) AndAlso CanMoveDirection(ftile, fdirs(fi)) AndAlso IsMonsterFree(mon.Row, mon.Column, fdirs(fi)) Then
                fdir = fdirs(fi)
                Exit For
              End If
            Next
            ' With no such direction, the stored Direction is reused if it is open on the tile and its
            ' target holds no monster. If fdir stays 0, no case below matches and the monster stays put this pass.
            If fdir = 0 AndAlso CanMoveDirection(ftile, mon.Direction) AndAlso IsMonsterFree(mon.Row, mon.Column, mon.Direction) Then
              fdir = mon.Direction
            End If
            ' A monster with no move stores 0. On its next pass every open, free direction then
            ' qualifies, since none equals 0.
            mon.Direction = fdir
            ' fstep 3 is a full move of three 32-pixel frames, 96 pixels or one cell. fstep 2
            ' moves the monster 64 pixels toward the player and stops it there for a battle
            ' instead of entering the cell.
            Dim fstep As Integer = 3
            ' Screen position of the monster's centre subcell before the move.
            fmx = (mon.Column - MANLft - 1) * 96 + 32
            fmy = (mon.Row - MANTop - 1) * 96 + 32
            Select Case fdir
              Case 1
                'プレイヤーに隣接する時
                If mon.Row - 1 = MANTop + MANPlyRow AndAlso mon.Column = MANLft + MANPlyCol Then
                  fstep = 2
                End If
                ' Animation is drawn only when the move's rows and columns overlap the view. A
                ' monster next to the player passes this test in all four directions, so every
                ' battle goes through this branch. Monsters outside the view just change their
                ' row.
                If MANTop < mon.Row AndAlso MANTop + 6 >= mon.Row - 1 AndAlso MANLft < mon.Column AndAlso MANLft + 8 >= mon.Column Then
                  ' AndAlso binds tighter than OrElse. While dark (REPLit 0) only a step that
                  ' ends in a battle is animated; once lit (1) every visible step is.
                  If REPLit.GetValue() = 0 AndAlso fstep = 2 OrElse REPLit.GetValue() = 1 Then
                    For fj As Integer = 1 To fstep
                      fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy, 768, 576), GraphicsUnit.Pixel)
                      MANDrawPly(fg)
                      MANDrawMonster(fg, mon.ID, 0, 0)
                      fg.DrawImage(GameData.Images.GetImage("モンスター"), fmx, fmy - 32 * fj, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
                      MANDrawMask(fg, 0, 0)
                      MANDrawMapping(fg)
                      MANDrawMessage(fg)
                      MANDrawFootMessage(fg)
                      MANDrawRunProcess(fg)
                      Disp.Refresh()
                      Threading.Thread.Sleep(10)
                      Application.DoEvents()
                    Next
                  End If
                  ' A won battle removes the monster inside BattleMonster, so it does not move. A
                  ' lost battle stops all remaining monsters and passes.
                  If fstep = 2 Then
                    If Not BattleMonster(mon.ID, False) Then
                      FLGStop = True
                      Exit For
                    End If
                  Else
                    mon.Row -= 1
                  End If
                Else
                  mon.Row -= 1
                End If
              Case 2
                If mon.Row = MANTop + MANPlyRow AndAlso mon.Column - 1 = MANLft + MANPlyCol Then
                  fstep = 2
                End If
                If MANTop < mon.Row AndAlso MANTop + 6 >= mon.Row AndAlso MANLft < mon.Column - 1 AndAlso MANLft + 8 >= mon.Column - 1 Then
                  If REPLit.GetValue() = 0 AndAlso fstep = 2 OrElse REPLit.GetValue() = 1 Then
                    For fj As Integer = 1 To fstep
                      fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy, 768, 576), GraphicsUnit.Pixel)
                      MANDrawPly(fg)
                      MANDrawMonster(fg, mon.ID, 0, 0)
                      fg.DrawImage(GameData.Images.GetImage("モンスター"), fmx - 32 * fj, fmy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
                      MANDrawMask(fg, 0, 0)
                      MANDrawMapping(fg)
                      MANDrawMessage(fg)
                      MANDrawFootMessage(fg)
                      MANDrawRunProcess(fg)
                      Disp.Refresh()
                      Threading.Thread.Sleep(10)
                      Application.DoEvents()
                    Next
                  End If
                  If fstep = 2 Then
                    If Not BattleMonster(mon.ID, False) Then
                      FLGStop = True
                      Exit For
                    End If
                  Else
                    mon.Column -= 1
                  End If
                Else
                  mon.Column -= 1
                End If
              Case 3
                If mon.Row = MANTop + MANPlyRow AndAlso mon.Column + 1 = MANLft + MANPlyCol Then
                  fstep = 2
                End If
                ' The rightward and downward cases use the same window test. Each adjacency check
                ' compares the target cell with MANTop + MANPlyRow and MANLft + MANPlyCol.
                If MANTop < mon.Row AndAlso MANTop + 6 >= mon.Row AndAlso MANLft < mon.Column + 1 AndAlso MANLft + 8 >= mon.Column Then
                  If REPLit.GetValue() = 0 AndAlso fstep = 2 OrElse REPLit.GetValue() = 1 Then
                    For fj As Integer = 1 To fstep
                      fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy, 768, 576), GraphicsUnit.Pixel)
                      MANDrawPly(fg)
                      MANDrawMonster(fg, mon.ID, 0, 0)
                      fg.DrawImage(GameData.Images.GetImage("モンスター"), fmx + 32 * fj, fmy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
                      MANDrawMask(fg, 0, 0)
                      MANDrawMapping(fg)
                      MANDrawMessage(fg)
                      MANDrawFootMessage(fg)
                      MANDrawRunProcess(fg)
                      Disp.Refresh()
                      Threading.Thread.Sleep(10)
                      Application.DoEvents()
                    Next
                  End If
                  If fstep = 2 Then
                    If Not BattleMonster(mon.ID, False) Then
                      FLGStop = True
                      Exit For
                    End If
                  Else
                    mon.Column += 1
                  End If
                Else
                  mon.Column += 1
                End If
              Case 4
                If mon.Row + 1 = MANTop + MANPlyRow AndAlso mon.Column = MANLft + MANPlyCol Then
                  fstep = 2
                End If
                If MANTop < mon.Row + 1 AndAlso MANTop + 6 >= mon.Row AndAlso MANLft < mon.Column AndAlso MANLft + 8 >= mon.Column Then
                  If REPLit.GetValue() = 0 AndAlso fstep = 2 OrElse REPLit.GetValue() = 1 Then
                    For fj As Integer = 1 To fstep
                      fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy, 768, 576), GraphicsUnit.Pixel)
                      MANDrawPly(fg)
                      MANDrawMonster(fg, mon.ID, 0, 0)
                      fg.DrawImage(GameData.Images.GetImage("モンスター"), fmx, fmy + 32 * fj, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
                      MANDrawMask(fg, 0, 0)
                      MANDrawMapping(fg)
                      MANDrawMessage(fg)
                      MANDrawFootMessage(fg)
                      MANDrawRunProcess(fg)
                      Disp.Refresh()
                      Threading.Thread.Sleep(10)
                      Application.DoEvents()
                    Next
                  End If
                  If fstep = 2 Then
                    If Not BattleMonster(mon.ID, False) Then
                      FLGStop = True
                      Exit For
                    End If
                  Else
                    mon.Row += 1
                  End If
                Else
                  mon.Row += 1
                End If
            End Select
          Else
            '眠っている時
            mon.SleepTurns -= 1
          End If
        Next
        ' A lost battle also ends the method before a second slowness pass.
        If FLGStop Then
          Return
        End If
      Next
    End Using
  End Sub

  ''' <summary>
  ''' マップ生成メソッド
  ''' </summary>
  ''' <param name="pSeed">乱数シード</param>
  Private Sub Creatingfloor(ByVal pSeed As Integer)
    ' The same pSeed always yields the same layout, because System.Random with a fixed seed repeats
    ' its sequence; LoadFloor passes a new random seed each time.
    Dim rand As New Random(pSeed)
    ' fEdgeGrid has 2R + 1 by 2C + 1 slots. Cell (r, c) sits at the odd slot (2r − 1, 2c − 1), a
    ' slot between two cells is their shared edge, and even–even slots are pillars. A 1 here
    ' reaches GetWallPtnbyWallList as True, which CanMoveDirection treats as passable. The border
    ' and the pillars get 0.
    Dim fEdgeGrid(,) As Object
    ReDim fEdgeGrid(MANRowCount * 2, MANColCount * 2)
    '配列の全要素を初期化(0=壁無し、1=壁有り)
    For fcp As Integer = 0 To MANRowCount * 2
      For fcs As Integer = 0 To MANColCount * 2
        If fcp = 0 OrElse fcs = 0 Then
          fEdgeGrid(fcp, fcs) = 0
        ElseIf fcp = MANRowCount * 2 OrElse fcs = MANColCount * 2 Then
          fEdgeGrid(fcp, fcs) = 0
        ElseIf fcp Mod 2 = 0 AndAlso fcs Mod 2 = 0 Then
          fEdgeGrid(fcp, fcs) = 0
        Else
          fEdgeGrid(fcp, fcs) = 1
        End If
      Next
    Next

    ' Each inner pillar closes one of the edges beside it, chosen at random. Only pillars in the
    ' first pillar row may close the edge above (side 0, from Mod 4); the others choose left,
    ' right or below (Mod 3 + 1 gives 1 to 3). For example, pillar (4, 6) choosing side 3 closes
    ' slot (5, 6), which separates cells (3, 3) and (3, 4).
    Dim fside As Integer
    For fx As Integer = 1 To MANRowCount - 1
      For fy As Integer = 1 To MANColCount - 1
        If fx = 1 Then
          fside = rand.Next(1, 100) Mod 4
        Else
          fside = rand.Next(1, 100) Mod 3 + 1
        End If
        Select Case fside
          Case 0
            fEdgeGrid(fx * 2 - 1, fy * 2) = 0
          Case 1
            fEdgeGrid(fx * 2, fy * 2 - 1) = 0
          Case 2
            fEdgeGrid(fx * 2, fy * 2 + 1) = 0
          Case 3
            fEdgeGrid(fx * 2 + 1, fy * 2) = 0
        End Select
      Next
    Next

    ' Reads each cell's four edges in the order GetWallPtnbyWallList expects: above, left, right,
    ' below. For cell (r, c) these are slots (2r − 2, 2c − 1), (2r − 1, 2c − 2), (2r − 1, 2c) and
    ' (2r, 2c − 1).
    For frow As Integer = 1 To MANRowCount
      For fcol As Integer = 1 To MANColCount
        Dim fwallwk() As Boolean = {False, False, False, False}
        '① -> 左
        fwallwk(0) = CBool(fEdgeGrid(frow * 2 - 2, fcol * 2 - 1))
        '② -> 上
        fwallwk(1) = CBool(fEdgeGrid(frow * 2 - 1, fcol * 2 - 2))
        '③ -> 下
        fwallwk(2) = CBool(fEdgeGrid(frow * 2 - 1, fcol * 2))
        '④ -> 右
        fwallwk(3) = CBool(fEdgeGrid(frow * 2, fcol * 2 - 1))
        '座標（x,y）のセルに壁パターンをセット
        SetCellStatistic(frow, fcol, Statistics.StatisticKind.Floor, GetWallPtnbyWallList(fwallwk))
      Next
    Next
  End Sub

  ''' <summary>
  ''' Draws the player sprite in the centre subcell of its view cell. View column 4, row 3 puts it
  ''' at x 320, y 224.
  ''' </summary>
  Private Sub MANDrawPly(ByRef ag As Graphics)
    Dim fpx As Integer = (MANPlyCol - 1) * 96 + 32
    Dim fpy As Integer = (MANPlyRow - 1) * 96 + 32
    ag.DrawImage(GameData.Images.GetImage("人物"), fpx, fpy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
  End Sub

  Public Sub ShowMessage(ByVal pmsg As String)
    SetInfo(pmsg, "")
    ShowMAP()
  End Sub

  ''' <summary>
  ''' The category name also serves as the image key of the log icon.
  ''' </summary>
  Public Sub ShowItemMessage(ByVal pmsg As String, ByVal pcdt As TimeSlot.SlotCategory)
    SetInfo(pmsg, GetItemName(pcdt))
    ShowMAP()
  End Sub

  ''' <summary>
  ''' Shifts the log up one line, dropping the oldest, and writes the new line at index 4. An empty
  ''' message is ignored, and its icon with it.
  ''' </summary>
  Private Sub SetInfo(ByVal pmsg As String, ByVal ptip As String)
    If pmsg = "" Then
      Return
    End If
    For ix As Integer = 1 To MANLogLines.Length - 1
      MANLogLines(ix - 1) = MANLogLines(ix)
      MANLogTips(ix - 1) = MANLogTips(ix)
    Next
    MANLogLines(MANLogLines.Length - 1) = pmsg
    MANLogTips(MANLogLines.Length - 1) = ptip
  End Sub

  ''' <summary>
  ''' モンスターを描画するメソッド
  ''' </summary>
  ''' <param name="ag">描画対象</param>
  ''' <param name="pmonid">描画しないモンスターID</param>
  ''' <param name="pMoveX">X方向のずれ</param>
  ''' <param name="pMoveY">Y方向のずれ</param>
  Private Sub MANDrawMonster(ByRef ag As Graphics, Optional ByVal pmonid As Integer = 0, Optional ByVal pMoveX As Integer = 0, Optional ByVal pMoveY As Integer = 0)
    ' Only monsters on view cells are drawn: rows MANTop + 1 to MANTop + 6, columns MANLft + 1 to
    ' MANLft + 8. pmonid 0 excludes none, because CreateMonsters numbers from 1. pMoveX and pMoveY
    ' shift all of them during a scroll.
    For Each mon As Token In MonList
      If mon.ID <> pmonid AndAlso MANTop + 1 <= mon.Row AndAlso mon.Row <= MANTop + 6 AndAlso MANLft + 1 <= mon.Column AndAlso mon.Column <= MANLft + 8 Then
        ag.DrawImage(GameData.Images.GetImage("モンスター"), (mon.Column - MANLft - 1) * 96 + 32 + pMoveX, (mon.Row - MANTop - 1) * 96 + 32 + pMoveY, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
      End If
    Next
  End Sub

  ''' <summary>
  ''' メッセージログの描画
  ''' </summary>
  Private Sub MANDrawMessage(ByRef ag As Graphics)
    ' Older lines fade and rise. Line i gets alpha 255 − (4 − i) × 40 and y 549 − (4 − i) × 20, so
    ' the newest is opaque at y 549 and the oldest has alpha 95 at y 469.
    Dim falpha As Integer = 40
    Dim fbrush As SolidBrush
    Dim ffont As Font
    Dim fcmx As ColorMatrix
    Dim fimgatr As ImageAttributes
    Dim fopacity As Single
    For fi As Integer = 0 To MANLogLines.Length - 1
      If MANLogLines(fi) <> "" Then
        fbrush = New SolidBrush(Color.FromArgb(255 - (MANLogLines.Length - 1 - fi) * falpha, Color.White))
        ffont = New Font("MS UI Gothic", 16)
        ag.DrawString(MANLogLines(fi), ffont, fbrush, 30, 549 - (MANLogLines.Length - 1 - fi) * 20)
        fbrush.Dispose()
        ffont.Dispose()
        If MANLogTips(fi) <> "" Then
          ' On a 32-bit system the icon is drawn without fading. On 64-bit, a ColorMatrix with
          ' Matrix33 set to alpha / 255 applies the same fade as the text, about 0.69 (175 / 255)
          ' for index 2.
          If Not Environment.Is64BitOperatingSystem Then
            ag.DrawImage(GameData.Images.GetImage(MANLogTips(fi)), 6, 552 - (MANLogLines.Length - 1 - fi) * 20, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
          Else
            fcmx = New ColorMatrix()
            fopacity = (255 - (MANLogLines.Length - 1 - fi) * falpha) / 255.0F
            fcmx.Matrix00 = 1
            fcmx.Matrix11 = 1
            fcmx.Matrix22 = 1
            fcmx.Matrix33 = fopacity
            fcmx.Matrix44 = 1
            fimgatr = New ImageAttributes()
            fimgatr.SetColorMatrix(fcmx)
            ag.DrawImage(GameData.Images.GetImage(MANLogTips(fi)), New Rectangle(6, 552 - (MANLogLines.Length - 1 - fi) * 20, 20, 20), 0, 0, 20, 20, GraphicsUnit.Pixel, fimgatr)
          End If
        End If
      End If
    Next
  End Sub

  Private Sub MANDrawFootMessage(ByRef ag As Graphics)
    If MANFootMessage <> "" Then
      Dim ffont As New Font("MS UI Gothic", 16)
      ' The 300×200 box runs from (468, 376) to the view's bottom-right corner (768, 576). Far
      ' alignment both ways puts the text in that corner.
      Calc.DrawText(ag, MANFootMessage, ffont, New RectangleF(468, 376, 300, 200), Color.White, StringAlignment.Far, StringAlignment.Far, False)
      ffont.Dispose()
    End If
  End Sub

  ''' <summary>
  ''' 行動中描画
  ''' </summary>
  Private Sub MANDrawRunProcess(ByRef ag As Graphics)
    ' The clock icon sits 20 pixels left of a 75-pixel text box at the top right: icon at x 673,
    ' text from x 693 to 768.
    Dim fmglenght As Integer = 75
    If FLGNowRunProcess Then
      ag.DrawImage(GameData.Images.GetImage("時計"), 768 - fmglenght - 20, 10, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
      Dim fotFont As Font
      fotFont = New Font("MS UI Gothic", 16)
      Calc.DrawText(ag, "処理中", fotFont, New RectangleF(768 - fmglenght, 10, fmglenght, 200), Color.Red, StringAlignment.Far, StringAlignment.Near, False)
      fotFont.Dispose()
    End If
  End Sub

  ''' <summary>
  ''' プレイヤーを指定の座標へ移動し、表示位置を計算する
  ''' </summary>
  Private Sub MovePlayerTo(ByVal pRow As Integer, ByVal pCol As Integer)
    ' Uses the same viewport placement as JumpToMonster, then maps the cell and redraws. It does
    ' not set Passed or check items and traps.
    If MANRowCount = 6 AndAlso MANColCount = 8 Then
      MANPlyRow = pRow
      MANPlyCol = pCol
    Else
      If pRow - 3 < 0 Then
        MANPlyRow = pRow
        MANTop = 0
      ElseIf MANRowCount - pRow < 3 Then
        MANPlyRow = 6 - (MANRowCount - pRow)
        MANTop = MANRowCount - 6
      Else
        MANPlyRow = 3
        MANTop = pRow - 3
      End If
      If pCol - 4 < 0 Then
        MANPlyCol = pCol
        MANLft = 0
      ElseIf MANColCount - pCol < 4 Then
        MANPlyCol = 8 - (MANColCount - pCol)
        MANLft = MANColCount - 8
      Else
        MANPlyCol = 4
        MANLft = pCol - 4
      End If
    End If
    SetStartMappingNOPassing(pRow, pCol)
    ShowMAP()
  End Sub

#Region "マップ生成前処理"
  ''' <summary>
  ''' 階段・宝箱・アイテム・罠を配置するメソッド
  ''' </summary>
  ''' <param name="pRow">階段の座標X</param>
  ''' <param name="pCol">階段の座標Y</param>
  ''' <param name="pBoxItems">宝箱に入れるアイテム</param>
  ''' <param name="pFloorItems">床に置くアイテム</param>
  Private Sub CreateFloorList(ByRef pRow As Integer, ByRef pCol As Integer, ByVal pBoxItems As Collection, ByVal pFloorItems As Collection)
    Dim fShuffledCells() As Integer
    Dim fDeadEnds() As Integer
    Dim fDeadEndList() As Integer
    Dim FLGok As Boolean = False
    Dim fidx As Integer
    Dim fBoxCells() As Integer
    Dim fStairsIndex As Integer
    Dim fTrapCnt As Integer
    Dim fDeadEndIdx As Integer
    Dim ftile As Integer
    Dim frow As Integer
    Dim fcol As Integer
    '階段の座標を決定
    Do
      ' pRow and pCol are returned ByRef. LoadFloor uses these stairs coordinates as the player's
      ' start cell. The stairs go only on one of the listed patterns; cells with 0, 7, 8, 10 or 14
      ' are rerolled.
      pRow = Calc.RandomBetween(1, MANRowCount)
      pCol = Calc.RandomBetween(1, MANColCount)
      FLGok = False
      ftile = GetCellStatistic(pRow, pCol, Statistics.StatisticKind.Floor)
      fStairsIndex = GetCellStatistic(pRow, pCol, Statistics.StatisticKind.Index)
      Select Case ftile
        Case 1, 2, 3, 4, 5, 6, 9, 11, 12, 13, 15
          FLGok = True
      End Select
    Loop While Not FLGok
    ' Like every entry placed here, the stairs use their cell index as Id.
    AddItemList(fStairsIndex, pRow, pCol, TimeSlot.SlotMode.階段, Nothing, 0)

    '行き止まりのセルを取得
    fDeadEndIdx = 0
    ' Sized for every cell, but only the first fDeadEndIdx slots are filled and copied into fDeadEndList.
    ReDim fDeadEnds(MANRowCount * MANColCount)
    ' Dead ends are the patterns with a single open side: 4 left, 5 right, 6 down, 7 up. The
    ' stairs cell is skipped, so no box lands on it.
    For fi As Integer = 1 To MANRowCount
      For fj As Integer = 1 To MANColCount
        If fi <> pRow OrElse fj <> pCol Then
          Select Case GetCellStatistic(fi, fj, Statistics.StatisticKind.Floor)
            Case 4, 5, 6, 7
              fDeadEnds(fDeadEndIdx) = GetCellStatistic(fi, fj, Statistics.StatisticKind.Index)
              fDeadEndIdx += 1
          End Select
        End If
      Next
    Next
    ' With no dead ends this becomes ReDim to -1, an empty array, and no box is placed.
    ReDim fDeadEndList(fDeadEndIdx - 1)
    For fi As Integer = 0 To fDeadEndIdx - 1
      fDeadEndList(fi) = fDeadEnds(fi)
    Next

    '行き止まりに宝箱を配置
    fBoxCells = Calc.Shuffle(fDeadEndList, 0)
    fDeadEndIdx = 0
    For Each itmrow As Row In pBoxItems
      ' Boxes are placed only while fDeadEndIdx < Length - 1, so with n dead ends at most n - 1 boxes go
      ' down; surplus rows of pBoxItems are dropped.
      If fDeadEndIdx < fBoxCells.Length - 1 Then
        ' Box Content comes from column 0 of the row and Category from column 1, the same as for
        ' floor items.
        GetCellPosition(fBoxCells(fDeadEndIdx), frow, fcol)
        AddItemList(fBoxCells(fDeadEndIdx), frow, fcol, TimeSlot.SlotMode.宝箱, CType(itmrow.Cell(1), TimeSlot.SlotCategory), CInt(itmrow.Cell(0)))
        fDeadEndIdx += 1
      End If
    Next

    'アイテムを配置
    fShuffledCells = Calc.Shuffle(Calc.Sequence(1, MANRowCount * MANColCount), 0)
    ' Floor items walk the shuffled cell indices from fidx, skipping cells that already hold an
    ' entry. fidx rises together with fk, so fShuffledCells(fidx) is the cell fk just tested. Once
    ' the indices run out, the remaining rows are not placed.
    fidx = 0
    For Each itmrow As Row In pFloorItems
      For fk As Integer = fidx To fShuffledCells.Length - 1
        GetCellPosition(fShuffledCells(fk), frow, fcol)
        Dim fmode As Integer = GetItmMode(frow, fcol)
        If fmode = TimeSlot.SlotMode.Null Then
          AddItemList(fShuffledCells(fidx), frow, fcol, TimeSlot.SlotMode.アイテム, CType(itmrow.Cell(1), TimeSlot.SlotCategory), CInt(itmrow.Cell(0)))
          fidx += 1
          Exit For
        End If
        fidx += 1
      Next
    Next

    '罠を配置
    fTrapCnt = 0
    ' Traps continue from where the floor items stopped and go only on free cells. Each gets a
    ' Content roll of 1 to 10, which MoveChara casts to TrapKind and CheckCell passes on in
    ' TrapTriggered.
    For fk As Integer = fidx To fShuffledCells.Length - 1
      GetCellPosition(fShuffledCells(fk), frow, fcol)
      Dim fmode As Integer = GetItmMode(frow, fcol)
      If fmode = TimeSlot.SlotMode.Null Then
        AddItemList(fShuffledCells(fk), frow, fcol, TimeSlot.SlotMode.罠, Nothing, Calc.RandomBetween(1, 10))
        fTrapCnt += 1
        ' Placement stops once fTrapCnt exceeds MANRowCount, so a 10-row floor gets at most 11 traps,
        ' and fewer when free cells run out.
        If fTrapCnt > MANRowCount Then
          Exit For
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' フロア生成後に、フロアに罠を追加するメソッド
  ''' </summary>
  Private Sub AddTraps()
    Dim fmaxID As Integer
    Dim frow As Integer
    Dim fcol As Integer
    ' Tries ftrapTries + 1 random cells (0 To ftrapTries); cells that already hold an entry are skipped,
    ' so fewer traps may be added.
    Dim ftrapTries As Integer = Calc.RandomBetween(MANRowCount \ 2, MANRowCount)
    ' fmaxID starts at the Integer default of 0, so with an empty ItemList new traps are numbered
    ' from 1.
    For Each itm As TimeSlot In ItemList
      If itm.Id > fmaxID Then
        fmaxID = itm.Id
      End If
    Next
    ' New keys start past the largest Id in use, because Collection.Add throws on a
    ' duplicate key.
    fmaxID += 1
    For i As Integer = 0 To ftrapTries
      frow = Calc.RandomBetween(1, MANRowCount)
      fcol = Calc.RandomBetween(1, MANColCount)
      Dim fmode As Integer = GetItmMode(frow, fcol)
      If fmode = TimeSlot.SlotMode.Null Then
        ' New traps get TrapFound 0, so they stay hidden until MoveChara reveals them. They are
        ' not painted on MANMainMap here.
        AddItemList(fmaxID + i, frow, fcol, TimeSlot.SlotMode.罠, Nothing, Calc.RandomBetween(1, 10))
        SetCellStatistic(frow, fcol, Statistics.StatisticKind.TrapFound, 0)
      End If
    Next
  End Sub
#End Region

  ''' <summary>
  ''' 全体マップを描画する
  ''' </summary>
  Private Sub DrawingMap()
    ' Paints every cell's tile, then stairs, closed boxes and floor items on top. Traps are left
    ' out, so a trap appears only after DrawTrap paints it. Boxes are drawn closed whatever their
    ' Content.
    Dim frow As Integer
    Dim fcol As Integer
    Using fg As Graphics = Graphics.FromImage(MANMainMap)
      For Each cell As Statistics In MANCellList
        fg.DrawImage(GameData.Images.GetImage("tile" & cell.Floor), (cell.Column - 1) * 96, (cell.Row - 1) * 96, New Rectangle(0, 0, 96, 96), GraphicsUnit.Pixel)
      Next
      For Each itm As TimeSlot In ItemList
        frow = itm.Row
        fcol = itm.Column
        Select Case itm.Mode
          Case TimeSlot.SlotMode.階段
            fg.DrawImage(GameData.Images.GetImage("階段上"), (fcol - 1) * 96 + 40, (frow - 1) * 96 + 16, New Rectangle(0, 0, 16, 32), GraphicsUnit.Pixel)
          Case TimeSlot.SlotMode.宝箱
            fg.DrawImage(GameData.Images.GetImage("拡大宝箱1"), (fcol - 1) * 96 + 36, (frow - 1) * 96 + 40, New Rectangle(0, 0, 24, 24), GraphicsUnit.Pixel)
          Case TimeSlot.SlotMode.アイテム
            fg.DrawImage(GameData.Images.GetImage("拡大" & GetItemName(itm.Category)), (fcol - 1) * 96 + 32, (frow - 1) * 96 + 32, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
        End Select
      Next
    End Using
  End Sub

  ''' <summary>
  ''' フロア初期化メソッド
  ''' </summary>
  ''' <param name="pRows">行数</param>
  ''' <param name="pCols">列数</param>
  ''' <param name="pMonNum">モンスター数</param>
  Public Sub LoadFloor(ByVal pRows As Integer, ByVal pCols As Integer, ByVal pMonNum As Integer, ByRef pBoxItems As Collection, ByRef pFloorItems As Collection)
    ' The viewport offsets are zeroed first, because MovePlayerTo leaves them untouched on a floor
    ' of exactly 6 by 8 cells.
    MANTop = 0
    MANLft = 0
    MANRowCount = pRows
    MANColCount = pCols
    ' Bitmaps from the previous floor are disposed before new ones are made at this floor's size.
    If MANMainMap IsNot Nothing Then
      MANMainMap.Dispose()
    End If
    If MANMiniMap IsNot Nothing Then
      MANMiniMap.Dispose()
    End If
    '変数初期化
    ClearParamAll()
    'MANMainMapをリサイズ(全体マップ:96×96、マッピング:12×12)
    MANMainMap = New Bitmap(96 * pCols, 96 * pRows)
    MANMiniMap = New Bitmap(12 * pCols, 12 * pRows)
    Dim BrushNormal As New SolidBrush(Color.Black)
    Dim fstartRow As Integer
    Dim fstartCol As Integer
    ' Filled black and then made transparent, so the minimap starts fully clear and shows only
    ' cells drawn as they are visited.
    Using fg As Graphics = Graphics.FromImage(MANMiniMap)
      fg.FillRectangle(BrushNormal, New Rectangle(0, 0, MANMiniMap.Width, MANMiniMap.Height))
    End Using
    MANMiniMap.MakeTransparent(Color.Black)
    'MANCellListにセル情報をセット
    Dim Index As Integer = 1
    For fi As Integer = 1 To pRows
      For fj As Integer = 1 To pCols
        ' Every cell must be in MANCellList before Creatingfloor, because SetCellStatistic silently
        ' skips coordinates it cannot find.
        Dim fnewCell As New Statistics(Index, fi, fj)
        fnewCell.Floor = 0
        MANCellList.Add(fnewCell)
        Index += 1
      Next
    Next
    'マップをランダムに作成
    Creatingfloor(Calc.RandomBetween(1, 10000000))
    'フロア生成後に、階段と宝箱とモンスターを作成
    CreateFloorList(fstartRow, fstartCol, pBoxItems, pFloorItems)
    CreateMonsters(pMonNum, fstartRow, fstartCol)
    'マップを描画
    DrawingMap()
    ' The player starts on the stairs cell. MovePlayerTo maps it, but Passed stays unset until the
    ' first NotifyPassing.
    MovePlayerTo(fstartRow, fstartCol)
    ShowMAP()
    Disp.Enabled = True
  End Sub

  Public Sub New(ByVal ArPic As PictureBox)
    Dim b As Bitmap
    ' REPTurn starts at 3 and the other counters at 0. The display starts black and disabled, and
    ' LoadFloor enables it.
    REPTurn = New Counter("王国見聞録", 0, "")
    REPTurn.SetValue(3)
    REPLit = New Counter("王国見聞録", 0, "")
    REPDetected = New Counter("王国見聞録", 0, "")
    REPCursed = New Counter("王国見聞録", 0, "")
    REPSlowness = New Counter("王国見聞録", 0, "")
    REPSleep = New Counter("王国見聞録", 0, "")

    b = New Bitmap(768, 576)
    Calc.FillImage(b, Color.Black)
    '画像用ピクチャーボックスを初期化
    Disp = New PictureBox
    With Disp
      .Location = New Point(0, 0)
      .Size = New Size(768, 576)
      .Image = b
      .AllowDrop = True
      .Visible = True
      .Enabled = False
    End With

    '追加されたPictureBoxコントロールを配置
    ArPic.Controls.Add(Disp)
  End Sub

  ''' <summary>
  ''' 指定のセルから指定方向に移動できるか判断する
  ''' </summary>
  ''' <param name="pRow">対象のマップ座標X</param>
  ''' <param name="pCol">対象のマップ座標Y</param>
  ''' <param name="pX">セル内の横位置(1～3)</param>
  ''' <param name="pY">セル内の縦位置(1～3)</param>
  Private Function ThisCellIsAccessiblle(ByVal pRow As Integer, ByVal pCol As Integer,
                                         ByVal pX As Integer, ByVal pY As Integer,
                                         Optional ByVal FLGsetmap As Boolean = True) As Boolean
    ' Corner subcells and a 0 subcell fall through to False. The edge-middle subcells use the same
    ' pattern sets as CanMoveDirection for up, left, right and down. The centre is True only with
    ' FLGsetmap, which DrawPointer and Disp_MouseClick pass so the centre means examine;
    ' KeyDownMain passes False.
    Dim ret As Boolean
    Dim ftile As Integer = GetCellStatistic(pRow, pCol, Statistics.StatisticKind.Floor)
    ret = False
    If ftile = 0 Then
      ret = False
    ElseIf pX = 2 AndAlso pY = 2 Then
      If FLGsetmap Then
        ret = True
      Else
        ret = False
      End If
    ElseIf pX = 2 AndAlso pY = 1 Then
      Select Case ftile
        Case 1, 3, 7, 8, 10, 12, 13, 14
          ret = True
      End Select
    ElseIf pX = 1 AndAlso pY = 2 Then
      Select Case ftile
        Case 1, 2, 4, 10, 11, 13, 14, 15
          ret = True
      End Select
    ElseIf pX = 3 AndAlso pY = 2 Then
      Select Case ftile
        Case 1, 2, 5, 8, 9, 12, 14, 15
          ret = True
      End Select
    ElseIf pX = 2 AndAlso pY = 3 Then
      Select Case ftile
        Case 1, 3, 6, 9, 11, 12, 13, 15
          ret = True
      End Select
    End If
    Return ret
  End Function

  ''' <summary>
  ''' With pX or pY at 0 nothing is drawn. Otherwise the pointer image covers the subcell: subcell
  ''' (3, 2) of the top-left view cell is at x 64, y 32.
  ''' </summary>
  Private Sub DrawPointer(ByRef ag As Graphics, ByVal pRow As Integer, ByVal pCol As Integer, ByVal pX As Integer, ByVal pY As Integer)
    Dim fx As Integer = (pCol - MANLft - 1) * 96
    Dim fy As Integer = (pRow - MANTop - 1) * 96
    If pX > 0 AndAlso pY > 0 AndAlso ThisCellIsAccessiblle(pRow, pCol, pX, pY, True) Then
      ag.DrawImage(GameData.Images.GetImage("point"), fx + (pX - 1) * 32, fy + (pY - 1) * 32, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
    End If
  End Sub

  ''' <summary>
  ''' マッピング全体を再生成する
  ''' </summary>
  Private Sub RedrawMapping()
    ' Reveals the whole floor. It clears the minimap to transparent, sets every cell's Mapped
    ' property and draws every tile.
    Dim BrushNormal As New SolidBrush(Color.Black)
    Dim fx As Integer
    Dim fy As Integer
    Using fg As Graphics = Graphics.FromImage(MANMiniMap)
      fg.FillRectangle(BrushNormal, New Rectangle(0, 0, MANMiniMap.Width, MANMiniMap.Height))
    End Using
    MANMiniMap.MakeTransparent(Color.Black)
    Using fg As Graphics = Graphics.FromImage(MANMiniMap)
      For Each cell As Statistics In MANCellList
        cell.Mapped = True
        fx = (cell.Column - 1) * 12
        fy = (cell.Row - 1) * 12
        fg.DrawImage(GameData.Images.GetImage("マッピング" & cell.Floor), fx, fy, New Rectangle(0, 0, 12, 12), GraphicsUnit.Pixel)
      Next
    End Using
    BrushNormal.Dispose()
  End Sub

  ''' <summary>
  ''' Maps a cell without touching Passed, which only NotifyPassing and the warps set. The mapping
  ''' image is named after the cell's wall pattern.
  ''' </summary>
  Private Sub SetStartMappingNOPassing(ByVal pRow As Integer, ByVal pCol As Integer)
    '訪れたことがない場合
    If GetCellStatistic(pRow, pCol, Statistics.StatisticKind.Mapped) = 0 Then
      ' Each cell is drawn into MANMiniMap only on its first visit.
      SetCellStatistic(pRow, pCol, Statistics.StatisticKind.Mapped, 1)
      Dim ftile As Integer = GetCellStatistic(pRow, pCol, Statistics.StatisticKind.Floor)
      Using fg As Graphics = Graphics.FromImage(MANMiniMap)
        Dim fx As Integer = (pCol - 1) * 12
        Dim fy As Integer = (pRow - 1) * 12
        fg.DrawImage(GameData.Images.GetImage("マッピング" & ftile), fx, fy, New Rectangle(0, 0, 12, 12), GraphicsUnit.Pixel)
      End Using
    End If
  End Sub

  ''' <summary>
  ''' マッピング描画処理メソッド
  ''' </summary>
  ''' <param name="ag">描画対象オブジェクト</param>
  Private Sub MANDrawMapping(ByRef ag As Graphics)
    Dim fbrPly As SolidBrush
    Dim fbrStairs As SolidBrush
    Dim fbrTrap As SolidBrush
    Dim fbrBox As SolidBrush
    Dim fbrItem As SolidBrush
    Dim fbrOpened As SolidBrush
    Dim fbrMon As SolidBrush
    '画像の開始座標を算出(全体画像－マッピングサイズ)/2
    Dim fpx As Integer = (768 - MANColCount * 12) \ 2
    ' On a 20×15 floor the minimap is 240×180 pixels and starts at x 264, y 198.
    Dim fpy As Integer = (576 - MANRowCount * 12) \ 2
    ag.DrawImage(MANMiniMap, fpx, fpy, New Rectangle(0, 0, MANMiniMap.Width, MANMiniMap.Height), GraphicsUnit.Pixel)
    fbrStairs = New SolidBrush(Color.White)
    fbrTrap = New SolidBrush(Color.HotPink)
    fbrBox = New SolidBrush(Color.Aqua)
    fbrItem = New SolidBrush(Color.Lime)
    fbrOpened = New SolidBrush(Color.Blue)
    fbrMon = New SolidBrush(Color.SlateBlue)
    ' Markers are 4×4 squares in the middle of a 12-pixel cell. The stairs show from the start;
    ' other entries show once their cell is mapped. A mapped trap shows even before it is
    ' triggered, and a box with Content 0 uses the opened colour.
    For Each itm As TimeSlot In ItemList
      Select Case itm.Mode
        Case TimeSlot.SlotMode.階段
          ag.FillRectangle(fbrStairs, New Rectangle(fpx + (itm.Column - 1) * 12 + 4, fpy + (itm.Row - 1) * 12 + 4, 4, 4))
        Case TimeSlot.SlotMode.アイテム
          If GetCellStatistic(itm.Row, itm.Column, Statistics.StatisticKind.Mapped) = 1 Then
            ag.FillRectangle(fbrItem, New Rectangle(fpx + (itm.Column - 1) * 12 + 4, fpy + (itm.Row - 1) * 12 + 4, 4, 4))
          End If
        Case TimeSlot.SlotMode.罠
          If GetCellStatistic(itm.Row, itm.Column, Statistics.StatisticKind.Mapped) = 1 Then
            ag.FillRectangle(fbrTrap, New Rectangle(fpx + (itm.Column - 1) * 12 + 4, fpy + (itm.Row - 1) * 12 + 4, 4, 4))
          End If
        Case TimeSlot.SlotMode.宝箱
          If GetCellStatistic(itm.Row, itm.Column, Statistics.StatisticKind.Mapped) = 1 Then
            If itm.Content = 0 Then
              ag.FillRectangle(fbrOpened, New Rectangle(fpx + (itm.Column - 1) * 12 + 4, fpy + (itm.Row - 1) * 12 + 4, 4, 4))
            Else
              ag.FillRectangle(fbrBox, New Rectangle(fpx + (itm.Column - 1) * 12 + 4, fpy + (itm.Row - 1) * 12 + 4, 4, 4))
            End If
          End If
      End Select
    Next
    ' Monster markers ignore mapping and show wherever the monsters are.
    If REPDetected.GetValue() > 0 Then
      For Each mon As Token In MonList
        ag.FillRectangle(fbrMon, New Rectangle(fpx + (mon.Column - 1) * 12 + 4, fpy + (mon.Row - 1) * 12 + 4, 4, 4))
      Next
    End If
    fbrStairs.Dispose()
    fbrTrap.Dispose()
    fbrBox.Dispose()
    fbrItem.Dispose()
    fbrOpened.Dispose()
    fbrMon.Dispose()
    'プレイヤーの位置
    fbrPly = New SolidBrush(Color.Yellow)
    ' The player's marker uses the floor cell, view position plus offset.
    ag.FillRectangle(fbrPly, New Rectangle(fpx + (MANPlyCol + MANLft - 1) * 12 + 4, fpy + (MANPlyRow + MANTop - 1) * 12 + 4, 4, 4))
    fbrPly.Dispose()
  End Sub

  ''' <summary>
  ''' 視界外を暗くするマスクの描画
  ''' </summary>
  Private Sub MANDrawMask(ByRef ag As Graphics, Optional ByVal pMoveX As Integer = 0, Optional ByVal pMoveY As Integer = 0)
    ' The mask image is cropped at an offset that moves 96 pixels per view cell, opposite to the
    ' player's position, so the clear area follows the player. pMoveX and pMoveY shift it during a
    ' step. View column 4, row 3 gives a crop at (384, 288).
    Dim fx As Integer = (8 - MANPlyCol) * 96 + pMoveX
    Dim fy As Integer = (6 - MANPlyRow) * 96 + pMoveY
    If REPLit.GetValue() = 0 Then
      ag.DrawImage(GameData.Images.GetImage("mask"), 0, 0, New Rectangle(fx, fy, 768, 576), GraphicsUnit.Pixel)
    End If
  End Sub

  ''' <summary>
  ''' pMonID is set only when a monster is found.
  ''' </summary>
  Private Function FindMonster(ByVal pRow As Integer, ByVal pCol As Integer, ByRef pMonID As Integer) As Boolean
    Dim ret As Boolean = False
    For Each mon As Token In MonList
      If mon.Column = pCol AndAlso mon.Row = pRow Then
        ret = True
        pMonID = mon.ID
        Exit For
      End If
    Next
    Return ret
  End Function

  ''' <summary>
  ''' モンスターとの戦闘
  ''' </summary>
  ''' <returns>戦闘を続行できる時True</returns>
  Private Function BattleMonster(ByVal pMonID As Integer, Optional ByVal pFlg As Boolean = False) As Boolean
    ' Returns True when the action may go on. That happens after a MonsterDefeated handler calls
    ' SetTurnContinues(True), or at once while the player sleeps. A monster ID not in MonList
    ' returns True and changes nothing.
    Dim ret As Boolean = True
    For Each mon As Token In MonList
      If mon.ID = pMonID Then
        Disp.Enabled = False
        FLGContinue = False
        Dim SleepFLG As Boolean
        If REPSleep.GetValue() = 0 Then
          SleepFLG = False
        Else
          SleepFLG = True
        End If
        If Not SleepFLG Then
          ' Raised with a second argument of True and a third of False, since this branch runs
          ' only while the player is awake.
          RaiseEvent MonsterDefeated(mon.ID, True, SleepFLG)
        Else
          FLGContinue = True
        End If
        ret = FLGContinue
        If FLGContinue Then
          If Not SleepFLG Then
            SetInfo("モンスターを倒した", "")
          Else
            SetInfo("眠っているモンスターを難なく倒した", "")
          End If
          Try
            ' An exception from Remove is caught and discarded, so the result still follows
            ' FLGContinue.
            MonList.Remove("ID" & mon.ID)
          Catch ex As Exception
          End Try
          ' Resetting REPSleep wakes the player, which ends the sleep loops in RunFloorEvent and
          ' RunTrapEffect.
          REPSleep.SetValue(0)
        End If
        Disp.Enabled = True
        Exit For
      End If
    Next
    Return ret
  End Function

  ''' <summary>
  ''' 物理的な移動を行うメソッド
  ''' </summary>
  ''' <param name="pDir">方向(1:上 2:左 3:右 4:下)</param>
  Private Sub MoveChara(ByVal pDir As Integer)
    ' Moves the player one cell in pDir over 8 frames of 12 pixels (96 pixels). Callers test the
    ' wall first; this method checks only for a monster on the target and for traps after the
    ' move.
    MANFootMessage = ""
    Dim fpx As Integer
    Dim fpy As Integer
    Dim FLGStop As Boolean
    Dim fstep As Integer
    Dim fcx As Integer
    Dim fmonid As Integer
    Dim fcy As Integer
    Dim fmode As TimeSlot.SlotMode
    Dim fval As Integer
    Dim fcat As TimeSlot.SlotCategory
    Using fg As Graphics = Graphics.FromImage(Disp.Image)
      fpx = MANLft * 96
      fpy = MANTop * 96
      fcx = (MANPlyCol - 1) * 96 + 32
      fcy = (MANPlyRow - 1) * 96 + 32
      ' fstep 8 is a full move. fstep 5 stops 60 pixels in for a battle, and frames 6 to 8 finish
      ' the move only if BattleMonster returns True.
      fstep = 8
      FLGStop = False
      Dim frow As Integer
      Dim fcol As Integer
      Dim FLGChecked As Boolean
      Select Case pDir
        Case 1
          '移動先にモンスターがいる時
          If FindMonster(MANTop + MANPlyRow - 1, MANLft + MANPlyCol, fmonid) Then
            fstep = 5
          End If
          ' On the top view row with floor rows above, the map scrolls under a fixed player
          ' sprite. The crop moves up 12 pixels per frame and monsters are drawn 12 pixels lower.
          ' Otherwise the sprite and the mask move instead.
          If MANPlyRow = 1 AndAlso MANTop > 0 Then
            For fi As Integer = 1 To fstep
              fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy - fi * 12, 768, 576), GraphicsUnit.Pixel)
              fg.DrawImage(GameData.Images.GetImage("人物"), fcx, fcy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
              MANDrawMonster(fg, 0, 0, fi * 12)
              MANDrawMask(fg, 0, 0)
              MANDrawMapping(fg)
              MANDrawMessage(fg)
              MANDrawRunProcess(fg)
              Disp.Refresh()
              Threading.Thread.Sleep(10)
              Application.DoEvents()
            Next
            If fstep = 5 Then
              If BattleMonster(fmonid, False) Then
                For fi As Integer = 6 To 8
                  fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy - fi * 12, 768, 576), GraphicsUnit.Pixel)
                  fg.DrawImage(GameData.Images.GetImage("人物"), fcx, fcy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
                  MANDrawMonster(fg, 0, 0, fi * 12)
                  MANDrawMask(fg, 0, 0)
                  MANDrawMapping(fg)
                  MANDrawMessage(fg)
                  MANDrawRunProcess(fg)
                  Disp.Refresh()
                  Threading.Thread.Sleep(10)
                  Application.DoEvents()
                Next
                ' The position changes only after the animation, so a lost battle leaves the
                ' player on the cell they started from.
                MANTop -= 1
              Else
                FLGStop = True
              End If
            Else
              MANTop -= 1
            End If
          Else
            For fi As Integer = 1 To fstep
              fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy, 768, 576), GraphicsUnit.Pixel)
              fg.DrawImage(GameData.Images.GetImage("人物"), fcx, fcy - fi * 12, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
              MANDrawMonster(fg, 0, 0, 0)
              MANDrawMask(fg, 0, fi * 12)
              MANDrawMapping(fg)
              MANDrawMessage(fg)
              MANDrawRunProcess(fg)
              Disp.Refresh()
              Threading.Thread.Sleep(10)
              Application.DoEvents()
            Next
            If fstep = 5 Then
              If BattleMonster(fmonid, False) Then
                For fi As Integer = 6 To 8
                  fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy, 768, 576), GraphicsUnit.Pixel)
                  fg.DrawImage(GameData.Images.GetImage("人物"), fcx, fcy - fi * 12, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
                  MANDrawMonster(fg, 0, 0, 0)
                  MANDrawMask(fg, 0, fi * 12)
                  MANDrawMapping(fg)
                  MANDrawMessage(fg)
                  MANDrawRunProcess(fg)
                  Disp.Refresh()
                  Threading.Thread.Sleep(10)
                  Application.DoEvents()
                Next
                MANPlyRow -= 1
              Else
                FLGStop = True
              End If
            Else
              MANPlyRow -= 1
            End If
          End If

        Case 2
          If FindMonster(MANTop + MANPlyRow, MANLft + MANPlyCol - 1, fmonid) Then
            fstep = 5
          End If
          If MANPlyCol = 1 AndAlso MANLft > 0 Then
            For fi As Integer = 1 To fstep
              fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx - fi * 12, fpy, 768, 576), GraphicsUnit.Pixel)
              fg.DrawImage(GameData.Images.GetImage("人物"), fcx, fcy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
              MANDrawMonster(fg, 0, fi * 12, 0)
              MANDrawMask(fg, 0, 0)
              MANDrawMapping(fg)
              MANDrawMessage(fg)
              MANDrawRunProcess(fg)
              Disp.Refresh()
              Threading.Thread.Sleep(10)
              Application.DoEvents()
            Next
            If fstep = 5 Then
              If BattleMonster(fmonid, False) Then
                For fi As Integer = 6 To 8
                  fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx - fi * 12, fpy, 768, 576), GraphicsUnit.Pixel)
                  fg.DrawImage(GameData.Images.GetImage("人物"), fcx, fcy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
                  MANDrawMonster(fg, 0, fi * 12, 0)
                  MANDrawMask(fg, 0, 0)
                  MANDrawMapping(fg)
                  MANDrawMessage(fg)
                  MANDrawRunProcess(fg)
                  Disp.Refresh()
                  Threading.Thread.Sleep(10)
                  Application.DoEvents()
                Next
                MANLft -= 1
              Else
                FLGStop = True
              End If
            Else
              MANLft -= 1
            End If
          Else
            For fi As Integer = 1 To fstep
              fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy, 768, 576), GraphicsUnit.Pixel)
              fg.DrawImage(GameData.Images.GetImage("人物"), fcx - fi * 12, fcy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
              MANDrawMonster(fg, 0, 0, 0)
              MANDrawMask(fg, fi * 12, 0)
              MANDrawMapping(fg)
              MANDrawMessage(fg)
              MANDrawRunProcess(fg)
              Disp.Refresh()
              Threading.Thread.Sleep(10)
              Application.DoEvents()
            Next
            If fstep = 5 Then
              If BattleMonster(fmonid, False) Then
                For fi As Integer = 6 To 8
                  fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy, 768, 576), GraphicsUnit.Pixel)
                  fg.DrawImage(GameData.Images.GetImage("人物"), fcx - fi * 12, fcy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
                  MANDrawMonster(fg, 0, 0, 0)
                  MANDrawMask(fg, fi * 12, 0)
                  MANDrawMapping(fg)
                  MANDrawMessage(fg)
                  MANDrawRunProcess(fg)
                  Disp.Refresh()
                  Threading.Thread.Sleep(10)
                  Application.DoEvents()
                Next
                MANPlyCol -= 1
              Else
                FLGStop = True
              End If
            Else
              MANPlyCol -= 1
            End If
          End If

        Case 3
          If FindMonster(MANTop + MANPlyRow, MANLft + MANPlyCol + 1, fmonid) Then
            fstep = 5
          End If
          ' Right and down scroll when the player is on the last view column or row.
          If MANPlyCol = 8 Then
            For fi As Integer = 1 To fstep
              fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx + fi * 12, fpy, 768, 576), GraphicsUnit.Pixel)
              fg.DrawImage(GameData.Images.GetImage("人物"), fcx, fcy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
              MANDrawMonster(fg, 0, -fi * 12, 0)
              MANDrawMask(fg, 0, 0)
              MANDrawMapping(fg)
              MANDrawMessage(fg)
              MANDrawRunProcess(fg)
              Disp.Refresh()
              Threading.Thread.Sleep(10)
              Application.DoEvents()
            Next
            If fstep = 5 Then
              If BattleMonster(fmonid, False) Then
                For fi As Integer = 6 To 8
                  fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx + fi * 12, fpy, 768, 576), GraphicsUnit.Pixel)
                  fg.DrawImage(GameData.Images.GetImage("人物"), fcx, fcy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
                  MANDrawMonster(fg, 0, -fi * 12, 0)
                  MANDrawMask(fg, 0, 0)
                  MANDrawMapping(fg)
                  MANDrawMessage(fg)
                  MANDrawRunProcess(fg)
                  Disp.Refresh()
                  Threading.Thread.Sleep(10)
                  Application.DoEvents()
                Next
                MANLft += 1
              Else
                FLGStop = True
              End If
            Else
              MANLft += 1
            End If
          Else
            For fi As Integer = 1 To fstep
              fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy, 768, 576), GraphicsUnit.Pixel)
              fg.DrawImage(GameData.Images.GetImage("人物"), fcx + fi * 12, fcy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
              MANDrawMonster(fg, 0, 0, 0)
              MANDrawMask(fg, -fi * 12, 0)
              MANDrawMapping(fg)
              MANDrawMessage(fg)
              MANDrawRunProcess(fg)
              Disp.Refresh()
              Threading.Thread.Sleep(10)
              Application.DoEvents()
            Next
            If fstep = 5 Then
              If BattleMonster(fmonid, False) Then
                For fi As Integer = 6 To 8
                  fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy, 768, 576), GraphicsUnit.Pixel)
                  fg.DrawImage(GameData.Images.GetImage("人物"), fcx + fi * 12, fcy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
                  MANDrawMonster(fg, 0, 0, 0)
                  MANDrawMask(fg, -fi * 12, 0)
                  MANDrawMapping(fg)
                  MANDrawMessage(fg)
                  MANDrawRunProcess(fg)
                  Disp.Refresh()
                  Threading.Thread.Sleep(10)
                  Application.DoEvents()
                Next
                MANPlyCol += 1
              Else
                FLGStop = True
              End If
            Else
              MANPlyCol += 1
            End If
          End If

        Case 4
          If FindMonster(MANTop + MANPlyRow + 1, MANLft + MANPlyCol, fmonid) Then
            fstep = 5
          End If
          If MANPlyRow = 6 Then
            For fi As Integer = 1 To fstep
              fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy + fi * 12, 768, 576), GraphicsUnit.Pixel)
              fg.DrawImage(GameData.Images.GetImage("人物"), fcx, fcy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
              MANDrawMonster(fg, 0, 0, -fi * 12)
              MANDrawMask(fg, 0, 0)
              MANDrawMapping(fg)
              MANDrawMessage(fg)
              MANDrawRunProcess(fg)
              Disp.Refresh()
              Threading.Thread.Sleep(10)
              Application.DoEvents()
            Next
            If fstep = 5 Then
              If BattleMonster(fmonid, False) Then
                For fi As Integer = 6 To 8
                  fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy + fi * 12, 768, 576), GraphicsUnit.Pixel)
                  fg.DrawImage(GameData.Images.GetImage("人物"), fcx, fcy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
                  MANDrawMonster(fg, 0, 0, -fi * 12)
                  MANDrawMask(fg, 0, 0)
                  MANDrawMapping(fg)
                  MANDrawMessage(fg)
                  MANDrawRunProcess(fg)
                  Disp.Refresh()
                  Threading.Thread.Sleep(10)
                  Application.DoEvents()
                Next
                MANTop += 1
              Else
                FLGStop = True
              End If
            Else
              MANTop += 1
            End If
          Else
            For fi As Integer = 1 To fstep
              fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy, 768, 576), GraphicsUnit.Pixel)
              fg.DrawImage(GameData.Images.GetImage("人物"), fcx, fcy + fi * 12, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
              MANDrawMonster(fg, 0, 0, 0)
              MANDrawMask(fg, 0, -fi * 12)
              MANDrawMapping(fg)
              MANDrawMessage(fg)
              MANDrawRunProcess(fg)
              Disp.Refresh()
              Threading.Thread.Sleep(10)
              Application.DoEvents()
            Next
            If fstep = 5 Then
              If BattleMonster(fmonid, False) Then
                For fi As Integer = 6 To 8
                  fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy, 768, 576), GraphicsUnit.Pixel)
                  fg.DrawImage(GameData.Images.GetImage("人物"), fcx, fcy + fi * 12, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
                  MANDrawMonster(fg, 0, 0, 0)
                  MANDrawMask(fg, 0, -fi * 12)
                  MANDrawMapping(fg)
                  MANDrawMessage(fg)
                  MANDrawRunProcess(fg)
                  Disp.Refresh()
                  Threading.Thread.Sleep(10)
                  Application.DoEvents()
                Next
                MANPlyRow += 1
              Else
                FLGStop = True
              End If
            Else
              MANPlyRow += 1
            End If
          End If
      End Select

      '移動先に罠がある時
      If Not FLGStop Then
        ' After a completed step, a trap on the new cell is revealed on first contact: TrapFound
        ' is set, DrawTrap paints it and the frame is refreshed. FLGChecked is read before that,
        ' so the event tells whether the trap was known before this step.
        frow = MANTop + MANPlyRow
        fcol = MANLft + MANPlyCol
        fmode = GetItmMode(frow, fcol)
        If fmode = TimeSlot.SlotMode.罠 Then
          GetItmInfo(frow, fcol, fmode, fcat, fval)
          FLGChecked = GetCellStatistic(frow, fcol, Statistics.StatisticKind.TrapFound) <> 0
          If Not FLGChecked Then
            SetCellStatistic(frow, fcol, Statistics.StatisticKind.TrapFound, 1)
            ' fval is the trap entry's Content, cast to TrapKind to choose the icon.
            DrawTrap(CType(fval, TrapKind), frow, fcol)
            ShowMAP()
          End If
          RaiseEvent TrapTriggered(frow, fcol, fval, FLGChecked)
        End If
      End If
    End Using
  End Sub

  ''' <summary>
  ''' The names also serve as image keys. DrawTrap draws the icon by this name, and
  ''' PlayTrapAnimation loads "effect" plus the name. A value outside the enum gives an empty
  ''' string.
  ''' </summary>
  Public Function GetTrapName(ByVal pTrap As TrapKind) As String
    Dim fret As String = ""
    Select Case pTrap
      Case TrapKind.Weakness
        fret = "衰弱の罠"
      Case TrapKind.RollingStone
        fret = "転び石"
      Case TrapKind.Teleport
        fret = "転送罠"
      Case TrapKind.WaterDrop
        fret = "水滴の罠"
      Case TrapKind.Landmine
        fret = "地雷罠"
      Case TrapKind.Fire
        fret = "火炎の罠"
      Case TrapKind.Sleep
        fret = "睡眠の罠"
      Case TrapKind.Confusion
        fret = "混乱の罠"
      Case TrapKind.Tornado
        fret = "竜巻の罠"
      Case TrapKind.Curse
        fret = "呪い罠"
    End Select
    Return fret
  End Function

  ''' <summary>
  ''' 罠のエフェクトを再生する
  ''' </summary>
  Public Sub PlayTrapAnimation(ByVal pTrap As TrapKind)
    ' RollingStone only logs the message. Other traps play the effect image as a sheet of 60×60
    ' frames, read row by row. A 300×120 sheet gives 5 × 2 = 10 frames at 50 ms each.
    If pTrap <> TrapKind.RollingStone Then
      Dim fpx As Integer = MANLft * 96
      Dim fpy As Integer = MANTop * 96
      ' The 60-pixel frame starts 18 pixels into the cell, so its horizontal centre at 48 lines up
      ' with the centre of the player sprite, which spans 32 to 64.
      Dim fex As Integer = (MANPlyCol - 1) * 96 + 18
      Dim fey As Integer = (MANPlyRow - 1) * 96 + 2
      Dim fnx As Integer
      Dim fny As Integer
      Dim fsize As Size
      Dim fcx As Integer = (MANPlyCol - 1) * 96 + 32
      Dim fcy As Integer = (MANPlyRow - 1) * 96 + 32
      Dim fname As String = GetTrapName(pTrap)
      fsize = GameData.Images.GetImageSize("effect" & fname)
      fny = fsize.Height \ 60
      fnx = fsize.Width \ 60
      SetInfo(GetTrapName(pTrap) & "に引っかかった", "")
      Using fg As Graphics = Graphics.FromImage(Disp.Image)
        For fr As Integer = 0 To fny - 1
          For fc As Integer = 0 To fnx - 1
            fg.DrawImage(MANMainMap, 0, 0, New Rectangle(fpx, fpy, 768, 576), GraphicsUnit.Pixel)
            fg.DrawImage(GameData.Images.GetImage("人物"), fcx, fcy, New Rectangle(0, 0, 32, 32), GraphicsUnit.Pixel)
            fg.DrawImage(GameData.Images.GetImage("effect" & fname), fex, fey, New Rectangle(fc * 60, fr * 60, 60, 60), GraphicsUnit.Pixel)
            MANDrawMonster(fg, 0, 0, 0)
            MANDrawMask(fg, 0, 0)
            MANDrawMapping(fg)
            MANDrawMessage(fg)
            MANDrawRunProcess(fg)
            Disp.Refresh()
            Threading.Thread.Sleep(50)
            Application.DoEvents()
          Next
        Next
      End Using
    Else
      SetInfo(GetTrapName(pTrap) & "に引っかかった", "")
    End If
  End Sub

  ''' <summary>
  ''' Repaints the tile first so the icon replaces anything drawn there before. The 24×24 icon goes
  ''' at the spot DrawingMap uses for a closed box.
  ''' </summary>
  Private Sub DrawTrap(ByVal pTrap As TrapKind, ByVal pRow As Integer, ByVal pCol As Integer)
    Using fg As Graphics = Graphics.FromImage(MANMainMap)
      Dim ftile As Integer = GetCellStatistic(pRow, pCol, Statistics.StatisticKind.Floor)
      fg.DrawImage(GameData.Images.GetImage("tile" & ftile), (pCol - 1) * 96, (pRow - 1) * 96, New Rectangle(0, 0, 96, 96), GraphicsUnit.Pixel)
      fg.DrawImage(GameData.Images.GetImage(GetTrapName(pTrap)), (pCol - 1) * 96 + 36, (pRow - 1) * 96 + 40, New Rectangle(0, 0, 24, 24), GraphicsUnit.Pixel)
    End Using
  End Sub

  ''' <summary>
  ''' 現在地の通過を記録する
  ''' </summary>
  Private Sub NotifyPassing()
    ' Passed is read before it is set, so ExplorationChanged gets True only for a cell that had
    ' been passed earlier.
    RaiseEvent ExplorationChanged(GetCellStatistic(MANTop + MANPlyRow, MANLft + MANPlyCol, Statistics.StatisticKind.Passed) <> 0)
    SetCellStatistic(MANTop + MANPlyRow, MANLft + MANPlyCol, Statistics.StatisticKind.Passed, 1)
    SetStartMappingNOPassing(MANTop + MANPlyRow, MANLft + MANPlyCol)
  End Sub

  ''' <summary>
  ''' セル内のクリック位置から方向を返却する
  ''' </summary>
  Private Function GetPointerCommand(ByVal pX As Integer, ByVal pY As Integer) As Integer
    ' Maps the four edge-middle subcells to directions 1 up, 2 left, 3 right and 4 down, and the
    ' centre to 5, examine. Corners give 0.
    Dim ret As Integer = 0
    If pX = 2 AndAlso pY = 1 Then
      ret = 1
    ElseIf pX = 1 AndAlso pY = 2 Then
      ret = 2
    ElseIf pX = 3 AndAlso pY = 2 Then
      ret = 3
    ElseIf pX = 2 AndAlso pY = 3 Then
      ret = 4
    ElseIf pX = 2 AndAlso pY = 2 Then
      ret = 5
    End If
    Return ret
  End Function

  ''' <summary>
  ''' Layer order matters. The mask goes over the sprites to hide what is out of sight, and the
  ''' minimap, log, foot text and marker come after it so they stay visible.
  ''' </summary>
  Private Sub ShowMAP()
    Using fg As Graphics = Graphics.FromImage(Disp.Image)
      fg.DrawImage(MANMainMap, 0, 0, New Rectangle(MANLft * 96, MANTop * 96, 768, 576), GraphicsUnit.Pixel)
      MANDrawPly(fg)              '主人公の描画
      MANDrawMonster(fg, 0, 0, 0) 'モンスターの描画
      MANDrawMask(fg, 0, 0)
      MANDrawMapping(fg)          'マッピングの描画
      MANDrawMessage(fg)          'メッセージログの描画
      MANDrawFootMessage(fg)
      MANDrawRunProcess(fg)       '行動中描画
      Disp.Refresh()
    End Using
  End Sub

  ''' <summary>
  ''' A free cell gets its bare tile repainted. For a box with Content 0, the opened image is drawn
  ''' over the old one; its area (x 36 to 60, y 32 to 64 in the cell) covers the closed box's (x 36
  ''' to 60, y 40 to 64). Other modes are left untouched.
  ''' </summary>
  Private Sub RedrawCell(ByVal pRow As Integer, ByVal pCol As Integer)
    Dim fval As Integer
    Dim fcat As TimeSlot.SlotCategory
    Dim fmode As TimeSlot.SlotMode = GetItmMode(pRow, pCol)
    Dim ftile As Integer = GetCellStatistic(pRow, pCol, Statistics.StatisticKind.Floor)
    Using fg As Graphics = Graphics.FromImage(MANMainMap)
      Select Case fmode
        Case TimeSlot.SlotMode.Null
          fg.DrawImage(GameData.Images.GetImage("tile" & ftile), (pCol - 1) * 96, (pRow - 1) * 96, New Rectangle(0, 0, 96, 96), GraphicsUnit.Pixel)
        Case TimeSlot.SlotMode.宝箱
          GetItmInfo(pRow, pCol, fmode, fcat, fval)
          If fval = 0 Then
            fg.DrawImage(GameData.Images.GetImage("拡大宝箱2"), (pCol - 1) * 96 + 36, (pRow - 1) * 96 + 32, New Rectangle(0, 0, 24, 32), GraphicsUnit.Pixel)
          End If
      End Select
    End Using
  End Sub

  ''' <summary>
  ''' 現在地のセルを調べる
  ''' </summary>
  Private Sub CheckCell(ByVal pRow As Integer, ByVal pCol As Integer)
    Dim FLGRedraw As Boolean
    ' Examines the player's cell. A floor item is reported and removed; the stairs disable input
    ' and set FLGStairs; a trap fires again with FLGChecked True; a box with Content above 0 is
    ' reported and opened. An opened box does nothing.
    Dim fmode As TimeSlot.SlotMode = GetItmMode(pRow, pCol)
    FLGRedraw = False
    Dim fval As Integer
    Dim fcat As TimeSlot.SlotCategory
    Select Case fmode
      Case TimeSlot.SlotMode.アイテム
        GetItmInfo(pRow, pCol, fmode, fcat, fval)
        RaiseEvent ItemPicked(fcat, fval)
        RemoveItemList(pRow, pCol)
        FLGRedraw = True
      Case TimeSlot.SlotMode.階段
        Disp.Enabled = False
        FLGStairs = True
        RaiseEvent StairsUsed()
      Case TimeSlot.SlotMode.罠
        GetItmInfo(pRow, pCol, fmode, fcat, fval)
        RaiseEvent TrapTriggered(pRow, pCol, fval, True)
      Case TimeSlot.SlotMode.宝箱
        GetItmInfo(pRow, pCol, fmode, fcat, fval)
        If fval > 0 Then
          RaiseEvent ItemPicked(fcat, fval)
          SetItmOpened(pRow, pCol)
          FLGRedraw = True
        End If
    End Select
    If FLGRedraw Then
      RedrawCell(pRow, pCol)
      Using fg As Graphics = Graphics.FromImage(Disp.Image)
        ' With subcell 0, 0 DrawPointer draws nothing here, and ShowMAP then redraws the frame.
        DrawPointer(fg, pRow, pCol, 0, 0)
      End Using
      ShowMAP()
    End If
  End Sub

  ''' <summary>
  ''' A, D, S and W try left, right, down and up; Space examines the cell. Moves call
  ''' ThisCellIsAccessiblle with FLGsetmap False and with the edge subcell for that direction.
  ''' </summary>
  Private Sub KeyDownMain(ByVal e As KeyEventArgs)
    Dim FLGAction As Boolean
    Dim FLGMoved As Boolean = False
    FLGAction = False
    MANFLGBusy = True
    Disp.Enabled = False
    Select Case e.KeyCode
      Case Keys.A
        If ThisCellIsAccessiblle(MANTop + MANPlyRow, MANLft + MANPlyCol, 1, 2, False) Then
          MoveChara(2)
          FLGMoved = True
        End If
      Case Keys.D
        If ThisCellIsAccessiblle(MANTop + MANPlyRow, MANLft + MANPlyCol, 3, 2, False) Then
          MoveChara(3)
          FLGMoved = True
        End If
      Case Keys.S
        If ThisCellIsAccessiblle(MANTop + MANPlyRow, MANLft + MANPlyCol, 2, 3, False) Then
          MoveChara(4)
          FLGMoved = True
        End If
      Case Keys.W
        If ThisCellIsAccessiblle(MANTop + MANPlyRow, MANLft + MANPlyCol, 2, 1, False) Then
          MoveChara(1)
          FLGMoved = True
        End If
      Case Keys.Space
        CheckCell(MANTop + MANPlyRow, MANLft + MANPlyCol)
        FLGAction = True
    End Select
    ' If a handler left FLGContinue False, the display stays disabled and MANFLGBusy stays
    ' True, so MouseMove returns early until a later action resets it.
    If FLGContinue Then
      ' AndAlso binds tighter than OrElse. So a move always gives the monsters a turn, while an
      ' examine does so only if it did not use the stairs.
      If FLGMoved OrElse FLGAction AndAlso Not FLGStairs Then
        MoveMonsters()
        ' After a move the new cell is recorded. After an examine, a battle lost during the
        ' monster turn raises IdleTurnPassed instead.
        If FLGMoved Then
          NotifyPassing()
        ElseIf FLGAction Then
          If Not FLGContinue Then
            RaiseEvent IdleTurnPassed()
          Else
            NotifyPassing()
          End If
        End If
        FLGNowRunProcess = False
        ShowMAP()
      Else
        FLGNowRunProcess = False
        ShowMAP()
      End If
      Application.DoEvents()
      Disp.Enabled = True
      MANFLGBusy = False
    Else
      ' Only the passing is recorded here, and FLGNowRunProcess is left True.
      NotifyPassing()
    End If
  End Sub

  Public Sub ProcessKeyDown(ByVal e As KeyEventArgs)
    ' Closed and DialogClosed bracket the whole key action. FLGNowRunProcess shows the
    ' 処理中 marker while it runs.
    RaiseEvent ActionStarted()
    FLGNowRunProcess = True
    ' KeyDownMain clears FLGNowRunProcess only on its FLGContinue branch.
    KeyDownMain(e)
    RaiseEvent ActionFinished()
  End Sub

  Private Sub Disp_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Disp.MouseClick
    ' MANPointX and MANPointY are non-zero only while the pointer is on the player's cell, and
    ' subcell 0 fails this test, so clicks anywhere else do nothing. The centre subcell passes
    ' because FLGsetmap is True.
    If ThisCellIsAccessiblle(MANMouseRow, MANMouseCol, MANPointX, MANPointY, True) Then
      RaiseEvent ActionStarted()
      FLGNowRunProcess = True
      MANFLGBusy = True
      Disp.Enabled = False
      Select Case GetPointerCommand(MANPointX, MANPointY)
        Case 1, 2, 3, 4
          MoveChara(GetPointerCommand(MANPointX, MANPointY))
          ' Unlike the key path, the passing is recorded right after the move, before the monster
          ' turn.
          NotifyPassing()
        Case 5
          CheckCell(MANTop + MANPlyRow, MANLft + MANPlyCol)
          NotifyPassing()
      End Select
      ' Monsters skip their turn after a lost battle or after the stairs were used.
      If FLGContinue AndAlso Not FLGStairs Then
        MoveMonsters()
        If Not FLGContinue Then
          RaiseEvent IdleTurnPassed()
        End If
      End If
      FLGNowRunProcess = False
      ShowMAP()
      Application.DoEvents()
      Disp.Enabled = True
      MANFLGBusy = False
      ' The stored subcell is cleared, so a second click without moving the mouse does nothing.
      MANPointX = 0
      MANPointY = 0
      RaiseEvent ActionFinished()
    End If
  End Sub

  Private Sub Disp_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles Disp.MouseEnter
  End Sub

  Private Sub Disp_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles Disp.MouseLeave
    ' DrawPointer with subcell 0, 0 draws nothing, so this only refreshes the display before the
    ' stored cell is cleared.
    If MANMouseCol > 0 AndAlso MANMouseRow > 0 Then
      Using fg As Graphics = Graphics.FromImage(Disp.Image)
        DrawPointer(fg, MANMouseRow, MANMouseCol, 0, 0)
      End Using
      Disp.Refresh()
    End If
    MANMouseCol = 0
    MANMouseRow = 0
  End Sub

  Private Sub Disp_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Disp.MouseMove
    ' Converts the pointer to a floor cell and a 1-to-3 subcell. With MANLft 2, x 250 gives column
    ' 250 \ 96 + 2 + 1 = 5 and subcell (250 − 192) \ 32 + 1 = 2.
    Dim fcol As Integer = e.X \ 96 + MANLft + 1
    Dim frow As Integer = e.Y \ 96 + MANTop + 1
    Dim fpx As Integer = (e.X - (fcol - MANLft - 1) * 96) \ 32 + 1
    Dim fpy As Integer = (e.Y - (frow - MANTop - 1) * 96) \ 32 + 1
    If MANFLGBusy Then
      Return
    End If
    'プレイヤーのセル上にある時
    If fcol - MANLft = MANPlyCol AndAlso frow - MANTop = MANPlyRow Then
      ' Redraws only when the subcell changed, adding the pointer image beneath the player sprite.
      ' The 処理中 marker is not drawn in these frames.
      If MANPointX <> fpx OrElse MANPointY <> fpy Then
        Using fg As Graphics = Graphics.FromImage(Disp.Image)
          fg.DrawImage(MANMainMap, 0, 0, New Rectangle(MANLft * 96, MANTop * 96, 768, 576), GraphicsUnit.Pixel)
          DrawPointer(fg, frow, fcol, fpx, fpy)
          MANDrawPly(fg)
          MANDrawMonster(fg, 0, 0, 0)
          MANDrawMask(fg, 0, 0)
          MANDrawMapping(fg)
          MANDrawMessage(fg)
          MANDrawFootMessage(fg)
          Disp.Refresh()
        End Using
      End If
      MANPointX = fpx
      MANPointY = fpy
    ElseIf MANMouseCol <> fcol OrElse MANMouseRow <> frow Then
      Using fg As Graphics = Graphics.FromImage(Disp.Image)
        fg.DrawImage(MANMainMap, 0, 0, New Rectangle(MANLft * 96, MANTop * 96, 768, 576), GraphicsUnit.Pixel)
        MANDrawPly(fg)
        MANDrawMonster(fg, 0, 0, 0)
        MANDrawMask(fg, 0, 0)
        MANDrawMapping(fg)
        MANDrawMessage(fg)
        MANDrawFootMessage(fg)
        Disp.Refresh()
      End Using
      MANPointX = 0
      MANPointY = 0
    End If
    MANMouseCol = fcol
    MANMouseRow = frow
  End Sub

#Region "Property"
  ''' <summary>
  ''' Reads True only when REPLit is exactly 1. Setting it does not redraw; the next ShowMAP shows
  ''' the change.
  ''' </summary>
  Public Property Lit As Boolean
    Get
      Dim ret As Boolean
      If REPLit.GetValue() = 1 Then
        ret = True
      Else
        ret = False
      End If
      Return ret
    End Get
    Set(ByVal value As Boolean)
      If value Then
        REPLit.SetValue(1)
      Else
        REPLit.SetValue(0)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Reads True only when REPDetected is exactly 1, which is the value the MonsterMapping effect
  ''' sets.
  ''' </summary>
  Public Property Detected As Boolean
    Get
      Dim ret As Boolean
      If REPDetected.GetValue() = 1 Then
        ret = True
      Else
        ret = False
      End If
      Return ret
    End Get
    Set(ByVal value As Boolean)
      If value Then
        REPDetected.SetValue(1)
      Else
        REPDetected.SetValue(0)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Reads True only when REPCursed is exactly 1. ClearParamAll resets it on each new floor.
  ''' </summary>
  Public Property Cursed As Boolean
    Get
      Dim ret As Boolean
      If REPCursed.GetValue() = 1 Then
        ret = True
      Else
        ret = False
      End If
      Return ret
    End Get
    Set(ByVal value As Boolean)
      If value Then
        REPCursed.SetValue(1)
      Else
        REPCursed.SetValue(0)
      End If
    End Set
  End Property
#End Region

  Public Delegate Sub ActionStartedHandler()
  Public Delegate Sub ActionFinishedHandler()
  ''' <summary>
  ''' FLGPassing is True when the cell had been passed before this visit.
  ''' </summary>
  Public Delegate Sub ExplorationChangedHandler(ByVal FLGPassing As Boolean)
  Public Delegate Sub TrapTriggeredHandler(ByVal pRow As Integer, ByVal pCol As Integer, ByVal TrapID As Integer, ByVal FLGChecked As Boolean)

  '=======================
  ' ENUMERATION
  Public Enum TrapKind As Integer
    ''' <summary>
    ''' Values 1 to 10 match the Content rolls that CreateFloorList and AddTraps give to traps.
    ''' </summary>
    Weakness = 1
    RollingStone = 2
    Teleport = 3
    WaterDrop = 4
    Landmine = 5
    Fire = 6
    Sleep = 7
    Confusion = 8
    Tornado = 9
    Curse = 10
  End Enum

  Public Delegate Sub EncounterStartedHandler()
  Public Delegate Sub ItemPickedHandler(ByVal ItemType As TimeSlot.SlotCategory, ByVal ItemID As Integer)
  ''' <summary>
  ''' SleepFLG is always False when raised here, because BattleMonster raises the event only while
  ''' the player is awake and JumpToMonster passes False.
  ''' </summary>
  Public Delegate Sub MonsterDefeatedHandler(ByVal MonID As Integer, ByVal FLGRetreat As Boolean, ByVal SleepFLG As Boolean)
  Public Delegate Sub IdleTurnHandler()

End Class
