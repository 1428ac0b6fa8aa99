Imports System.Windows.Forms

''' <summary>
''' Hosts the engine and every screen controller and relays their events to each other. mStatus
''' decides where keys go, and fDisableForm blocks closing and cave input.
''' </summary>
Public Class MainForm

    Private WithEvents cTitle As LoadingScreen
    Private WithEvents cGameInit As GameInitializer
    Private WithEvents cMngCave As CaveScreen
    Private WithEvents cSaveLoad As SaveLoadPanel
    Private WithEvents cCity As PortController
    Private WithEvents cJouney As VoyageView
    Private WithEvents cOpening As IntroScene
    Private WithEvents cCaveBattle As BattleScreen
    Private WithEvents cNavalBattle As NavalBattleScreen
    ''' <summary>
    ''' Only the exact string "洞窟探索" has meaning here. It is set when a cave is entered and
    ''' reset to "" when the party is wiped out or the cave is cleared.
    ''' </summary>
    Private mStatus As String = "" ' 現在の状態
    ''' <summary>
    ''' Each handler that sets this True has a matching end event that sets it False. Until that
    ''' end event fires, the user cannot close the window.
    ''' </summary>
    Private fDisableForm As Boolean = False ' フォームを操作できないようにする

    Private Sub frm_closed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        GameData.Images = Nothing
        GameData.Thumbnails = Nothing
        GameData.Sound("left") = CStr(If(Me.WindowState = FormWindowState.Normal, Me.Left, Me.RestoreBounds.Left))
        GameData.Sound("top") = CStr(If(Me.WindowState = FormWindowState.Normal, Me.Top, Me.RestoreBounds.Top))
        GameData.Sound.write() ' end() を呼ぶ前に書き込み(大事)
        '------------------------------------------------------------
        ' ENGINEの終了処理
        Engine.STEnd()
        '------------------------------------------------------------

    End Sub

    ' フォームが閉じられるとき
    Private Sub frm_closing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Cancelling the close while busy keeps the form and the engine alive until the
        ' matching end event clears the flag.
        If fDisableForm Then
            e.Cancel = True
        End If
    End Sub

    ' キー入力があったときの処理
    Private Sub key_down(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        ' Keys are handled only during cave exploration. In every other state they pass
        ' through untouched.
        Select Case Me.mStatus

            Case "洞窟探索"

                ' KeyPreview is True in the designer, so the form sees keys before child
                ' controls. Suppressing the key also stops the KeyPress event.
                e.SuppressKeyPress = True
                ' Pending messages, including other key events, run here before the flag is
                ' read. The cave screen therefore sees a busy state that those messages have
                ' just set.
                System.Windows.Forms.Application.DoEvents()
                If fDisableForm = False Then
                    Me.cMngCave.HandleKeyDown(e)
                End If

                System.Windows.Forms.Application.DoEvents()

            Case Else

        End Select

    End Sub

    ''' <summary>
    ''' In the cave, character keys are marked handled so they never reach a control.
    ''' </summary>
    Private Sub key_press(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        Select Case Me.mStatus
            Case "洞窟探索"

                e.Handled = True
            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' Each loading stage runs only if the previous one succeeded. Any failure, or a display
    ''' that is not 32-bit, closes the form.
    ''' </summary>
    Private Sub frm_load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' バージョン情報を取得
        Dim myAssembly As System.Reflection.Assembly = _
         System.Reflection.Assembly.GetExecutingAssembly()

        ' バージョン情報の取得
        Dim myVersion As System.Version = myAssembly.GetName().Version

        ' バージョン情報をタイトルにセット
        Me.Text = "体験版" _
          & " 王国見聞録" & " ver" & myVersion.Major & "." & myVersion.Minor & "." & myVersion.Revision

        '------------------------------------------------------------------
        ' ENGINEの初期化
        GameData.MainForm = Me
        ' The engine needs the window handle, so it starts in Load, before anything that
        ' draws.
        Engine.STInit(CInt(Me.Handle), 0)
        '------------------------------------------------------------------
        ' ゲームの初期設定
        If GameData.Sound.read(System.Windows.Forms.Application.StartupPath & "\" & "setting.xml") Then
            ' These values were written by frm_closed. CInt needs them to be numeric strings.
            Me.Left = CInt(GameData.Sound("left"))
            Me.Top = CInt(GameData.Sound("top"))
        Else
            ' Defaults used when setting.xml cannot be read: position 100,100, BGM and SE
            ' volume 50, both autosave flags on. Every value is stored as a string.
            With GameData.Sound
                .Item("left") = "100"
                .Item("top") = "100"
                .Item("bgm") = CStr(50)
                .Item("se") = CStr(50)
                .Item("autosave1") = CStr(True)
                .Item("autosave2") = CStr(True)
            End With
        End If

        '-------------------------------------------------------
        ' 読み込みフォーム作成
        Dim initSuccess As Boolean = False

        ' Created first because every later stage reports progress through readMessage. Its
        ' start result gates all of those stages.
        Me.cTitle = New LoadingScreen
        initSuccess = Me.cTitle.start(Me)

        Dim defaultUserName As String = "王国見聞録"

        GameData.Save = New Counter(defaultUserName, 0L, "")

        Dim key(11) As Byte
        key(0) = &H0
        key(1) = &H0
        key(2) = &H0
        key(3) = &H0
        key(4) = &H0
        key(5) = &H0
        key(6) = &H0
        key(7) = &H0
        key(8) = &H0
        key(9) = &H0
        key(10) = &H0
        key(11) = &H0
        Dim keyword() As Byte = Calc.Decrypt(key, "体験版 王国見聞録") ' 基盤としたキー
        ' The decrypted bytes are read as UTF-16 text and must parse as a number, or CLng
        ' throws.
        GameData.Save.SetValue(CLng(System.Text.Encoding.Unicode.GetString(keyword))) ' データへキーを格納
        If initSuccess Then

            Me.cTitle.readMessage("ゲームデータ読み込み")

            ' The data number loaded here must match the save counter's, or no screens are
            ' built.
            GameData.Index.LoadGameData("体験版 王国見聞録")

        End If
        '-------------------------------
        '画像の読み込み
        '-------------------------------
        If initSuccess Then
            Me.cTitle.readMessage("画像データ読み込み")
            Dim gcr As New TitleScreen()
            initSuccess = gcr.readStart()
        End If

        '-------------------------------
        '音の読み込み
        '-------------------------------
        If initSuccess Then

            Me.cTitle.readMessage("サウンドデータ読み込み")

            Dim scr As New SoundLoader()
            ' Volumes are applied even when loading fails. The failure still stops screen
            ' building.
            initSuccess = scr.LoadSoundSet()

            GameData.Books.BgmVolume = CInt(GameData.Sound("bgm"))
            GameData.Books.SeVolume = CInt(GameData.Sound("se"))

        End If

        '--------------------------------------------------------------------------
        If (initSuccess AndAlso GameData.Save.GetValue() = GameData.Index.GetStoredCount()) Then

            '-------------------------------
            ' 画面構築
            '-------------------------------

            Me.cTitle.readMessage("画面構築")

            ' Reached only when loading succeeded and the save and index data numbers match.
            GameData.InitTables()

            Me.cGameInit = New GameInitializer(Me)

            Me.cSaveLoad = New SaveLoadPanel(Me)

            Me.cJouney = New VoyageView(Me)

            Me.cOpening = New IntroScene(Me)

            Me.cMngCave = New CaveScreen(Me)

            Me.cCaveBattle = New BattleScreen(Me)

            Me.cNavalBattle = New NavalBattleScreen(Me)

            ' This controller takes no form in its constructor. It builds its screens through
            ' CreateScreens after the other controllers exist.
            Me.cCity = New PortController()
            Me.cCity.CreateScreens(Me)

        End If

        '--------------------------------------------------------------------------------



        If initSuccess AndAlso (Screen.PrimaryScreen.BitsPerPixel = 32) Then
            Me.cTitle.exitReadForm()
        Else
            ' Colour depth is checked first, so a non-32-bit display is reported even if files
            ' are also missing.
            If Screen.PrimaryScreen.BitsPerPixel <> 32 Then
                MsgBox("画面の色が32bitでないため、アプリケーションを終了します")
            Else
                MsgBox("ファイルがないため、アプリケーションを終了します")
            End If

            ' Closing the main form here ends the application. frm_closed still runs and saves
            ' the position before the engine stops.
            Me.Close()
        End If

    End Sub

    '--------------------------------------------------
    ' 各コントロールからのイベントに対応
    '--------------------------------------------------
    Private Sub cTitleEventTitle() Handles cTitle.eventTitle
        Me.cSaveLoad.show("title")
    End Sub
    Private Sub cTitleEventGameInit() Handles cTitle.eventGameInit
        Me.cGameInit.start()
    End Sub

    Private Sub cGameInitEventNewGame() Handles cGameInit.eventNewGame
        ' Starting a new game, finishing a save and finishing the opening all start the
        ' adventure before showing the island.
        Me.cCity.StartAdventure()
        Me.cCity.ShowIsland(True)
    End Sub
    Private Sub cGameInitEventOpening() Handles cGameInit.eventOpening
        Me.cOpening.PlayStage(0)
    End Sub
    Private Sub cGameInitEventBack() Handles cGameInit.eventBack
        Me.cTitle.exitReadForm()
    End Sub

    Private Sub cSaveLoadEventClose() Handles cSaveLoad.eventClose
        Me.cCity.ShowIsland(False)
    End Sub
    Private Sub cSaveLoadEventEndSave() Handles cSaveLoad.eventEndSave
        Me.cCity.StartAdventure()
        Me.cCity.ShowIsland(True)

    End Sub
    Private Sub cSaveLoadEventEndLoad() Handles cSaveLoad.eventEndLoad
        Me.cTitle.exitReadForm()
    End Sub
    Private Sub cSaveLoadEventStartLoad() Handles cSaveLoad.eventStartLoad
        fDisableForm = True ' フォームを操作できないようにする
    End Sub
    Private Sub cSaveLoadEventEndNoLoad() Handles cSaveLoad.eventEndNoLoad
        fDisableForm = False ' フォームを操作できるようにする
    End Sub

    Private Sub cCityAutosaveRequested() Handles cCity.AutosaveRequested
        ' Port autosaves run immediately, without the checks made after a voyage.
        Me.cSaveLoad.save()
    End Sub
    Private Sub cCityScreenEntered(ByVal msg As String) Handles cCity.ScreenEntered

        Me.cTitle.showMessage(msg)

    End Sub
    Private Sub cCityIslandVisited(ByVal islandId As Integer) Handles cCity.IslandVisited
        Me.cJouney.RunVoyage(islandId)

    End Sub
    Private Sub cCityExpeditionRequested(ByVal caveId As Integer, ByVal ePartyList As Collection, ByVal supplies As Row) Handles cCity.ExpeditionRequested
        ' Set before LoadCave so that key input reaches the cave screen as soon as it appears.
        Me.mStatus = "洞窟探索"
        Me.cMngCave.LoadCave(ePartyList, caveId, supplies)
    End Sub
    Private Sub cCityEndingReached() Handles cCity.EndingReached
        Me.cOpening.PlayStage(1)
    End Sub
    Private Sub cCityCommandRequested(ByVal command As String) Handles cCity.CommandRequested
        Me.cSaveLoad.show(command)
    End Sub
    Private Sub cCityDialogClosed() Handles cCity.DialogClosed
        ' Book state is reset before returning to the title screen.
        GameData.Books.Reset()
        Me.cTitle.exitReadForm()
    End Sub
    Private Sub cCityBusyStarted() Handles cCity.BusyStarted
        fDisableForm = True ' フォームを操作できないようにする
    End Sub
    Private Sub cCityMonsterEncountered(ByVal monsterId As Integer) Handles cCity.MonsterEncountered
        ' Mode 1 marks battles started from the port. BattleEnded passes it back so the result
        ' returns to the port controller.
        Me.cNavalBattle.StartSingleBattle(GameData.CurrentVoyage.GetShipStats(), monsterId, 1)
    End Sub
    Private Sub cCityPirateEncountered(ByVal pirateId As Integer) Handles cCity.PirateEncountered
        Me.cNavalBattle.StartFleetBattle(GameData.CurrentVoyage.GetShipStats(), pirateId, 1)
    End Sub
    Private Sub cCityBusyEnded() Handles cCity.BusyEnded
        fDisableForm = False ' フォームを操作できるようにする
    End Sub

    Private Sub cJouneyMonsterEncountered(ByVal monsterId As Integer) Handles cJouney.MonsterEncountered
        ' Mode 2 marks battles started during a voyage, so the result returns to the voyage
        ' view.
        Me.cNavalBattle.StartSingleBattle(GameData.CurrentVoyage.GetShipStats(), monsterId, 2)
    End Sub
    Private Sub cJouneyPirateEncountered(ByVal pirateId As Integer) Handles cJouney.PirateEncountered
        Me.cNavalBattle.StartFleetBattle(GameData.CurrentVoyage.GetShipStats(), pirateId, 2)
    End Sub
    Private Sub cJouneyVoyageCompleted() Handles cJouney.VoyageCompleted
        Dim stats As PlayerStats = GameData.CurrentVoyage.GetShipStats()
        ' Autosave runs only if autosave1 is on, ShipTypeId is above 0, the data numbers match, and
        ' savedNumber is no greater than either. CBool expects the "True"/"False" text written
        ' by CStr. The island is shown either way.
        If CBool(GameData.Sound("autosave1")) = True Then
            If stats.ShipTypeId > 0 Then
                If GameData.Save.GetValue() = GameData.Index.GetStoredCount() Then
                    If GameData.Text.Turn <= GameData.Save.GetValue() Then
                        If GameData.Text.Turn <= GameData.Index.GetStoredCount() Then
                            Me.cSaveLoad.save()

                        End If
                    End If
                End If
            End If
        End If
        Me.cCity.ShowIsland(True)
    End Sub
    Private Sub cJouneyVoyageStarting() Handles cJouney.VoyageStarting
        fDisableForm = True ' フォームを操作できないようにする
    End Sub
    Private Sub cJouneyVoyageEnding() Handles cJouney.VoyageEnding
        fDisableForm = False ' フォームを操作できるようにする
    End Sub

    Private Sub cGameInitEventMakeDataStart() Handles cGameInit.eventMakeDataStart
        fDisableForm = True ' フォームを操作できないようにする
    End Sub

    Private Sub cGameInitEventMakeDataEnd() Handles cGameInit.eventMakeDataEnd
        fDisableForm = False ' フォームを操作できるようにする
    End Sub

    Private Sub cOpeningStoryFinished() Handles cOpening.StoryFinished
        Me.cCity.StartAdventure()
        Me.cCity.ShowIsland(True)

    End Sub
    Private Sub cOpeningChapterFinished() Handles cOpening.ChapterFinished
        Me.cCity.ShowIsland(True)

    End Sub

    Private Sub cMngCaveExploreRequested(ByRef ePartyList As Collection, ByRef eEnemyListInRoom As Collection, ByVal [friend] As Boolean) Handles cMngCave.BattleRequested
        ' The same collections are handed straight to the battle screen.
        Me.cCaveBattle.StartBattle(ePartyList, eEnemyListInRoom, [friend])
    End Sub
    Private Sub cMngCavePartyWiped(ByVal caveId As Integer) Handles cMngCave.PartyWiped
        ' Cleared so that keys stop reaching the cave screen once the party leaves.
        Me.mStatus = ""
        Me.cCity.ReturnFromWipedCave(caveId)
    End Sub
    Private Sub cMngCaveCaveCleared(ByVal caveId As Integer, ByVal foundItems As Collection, ByVal itemTraits As Collection) Handles cMngCave.CaveCleared
        Me.mStatus = ""
        Me.cCity.ReturnFromClearedCave(caveId, foundItems, itemTraits)
    End Sub
    Private Sub cMngCaveBusyStarted() Handles cMngCave.BusyStarted
        fDisableForm = True ' フォームを操作できないようにする
    End Sub
    Private Sub cMngCaveBusyEnded() Handles cMngCave.BusyEnded
        fDisableForm = False ' フォームを操作できるようにする
    End Sub

    Private Sub cCaveBattleBattleEnded() Handles cCaveBattle.BattleEnded
        ' Cave input stays off during a battle until this event turns it back on.
        Me.cMngCave.EnableInput()
    End Sub

    Private Sub cNavalBattleBattleEnded(ByVal mode As Integer, ByVal won As Boolean) Handles cNavalBattle.BattleEnded
        ' Modes other than 1 or 2 are ignored.
        Select Case mode
            Case 1
                Me.cCity.ResumeAfterCombat(won)
            Case 2
                Me.cJouney.ResumeAfterCombat(won)
        End Select

    End Sub

End Class
