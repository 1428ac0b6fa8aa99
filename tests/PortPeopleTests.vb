Imports System.Reflection

''' <summary>
''' Settings, tavern, formation, alchemy, guild (and the ending) and information, each
''' opened from the town menu and run through PortController's joining, behind the trial check
''' (TestStart).
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class PortPeopleTests
    ''' <summary>
    ''' The MainForm made by TestStart.Begin in SetUp. TearDown passes it to TestStart.Finish. The
    ''' settings test finishes it itself part way through and sets it to Nothing before TearDown
    ''' runs.
    ''' </summary>
    Private form As MainForm
    ''' <summary>
    ''' The PortController read from the form's private cCity field. OpenFromTown, TownEnabled and
    ''' every screen lookup reach the game through it.
    ''' </summary>
    Private port As PortController
    ''' <summary>
    ''' The screen last opened by OpenFromTown. Btn and List read their fields from it, and
    ''' helper_Tick looks in it for an open dialog, so a test must open a screen before any dialog
    ''' can be answered.
    ''' </summary>
    Private screen As Object
    ''' <summary>
    ''' A Tick-based WinForms timer declared WithEvents so that helper_Tick handles it. Ticks arrive
    ''' only while messages are pumped, which happens in the screens' DoEvents loops and in Press
    ''' and PickRow.
    ''' </summary>
    Private WithEvents helper As Timer

    ' What the player answers in the next dialogs, and what the last dialog offered.
    Private answerYes As Boolean = True
    ''' <summary>
    ''' Counts distinct dialog objects answered. Because each dialog is compared by reference with
    ''' lastDialog, a dialog that stays open across several ticks is counted once.
    ''' </summary>
    Private dialogsSeen As Integer
    ''' <summary>
    ''' True when the dialog answered last had a cancelButton, meaning it offered a choice rather
    ''' than OK alone.
    ''' </summary>
    Private lastDialogHadNo As Boolean
    ''' <summary>
    ''' The dialog answered on the last tick, kept only so the next tick can tell whether a new
    ''' dialog has appeared.
    ''' </summary>
    Private lastDialog As Object

    ''' <summary>
    ''' Runs before every test, so each test starts from a new game standing at the port.
    ''' </summary>
    <SetUp>
    Public Sub StartAtPort()
        ' Begin builds the form and NewGame starts the game that the tests play.
        form = TestStart.Begin()
        TestStart.NewGame(form)
        ' The port controller is a private field of the form, so it is reached by reflection and
        ' cast.
        port = DirectCast(TestStart.Field(form, "cCity"), PortController)
        ' NUnit reuses one fixture instance for all its tests, so the answer flag and dialog
        ' counters must be reset here or they would carry over from the previous test.
        answerYes = True : dialogsSeen = 0 : lastDialog = Nothing : lastDialogHadNo = False
        ' The screens wait in DoEvents loops for their dialogs: this timer answers them.
        helper = New Timer With {.Interval = 50}
        ' Started last, after the game exists. Until OpenFromTown sets screen, each tick exits at
        ' its first check.
        helper.Start()
    End Sub

    ''' <summary>
    ''' Undoes SetUp in reverse order.
    ''' </summary>
    <TearDown>
    Public Sub CloseForm()
        ' The timer is stopped and disposed before the form is finished, so no tick reaches into a
        ' screen while it is torn down.
        helper.Stop()
        helper.Dispose()
        TestStart.Finish(form)
        form = Nothing
        ' Cleared so the next test's timer finds no screen until it opens one.
        screen = Nothing
    End Sub

    ' ---- the player's hands ----

    ''' <summary>Clicks an icon of the town menu; returns the screen PortController opened.</summary>
    Private Function OpenFromTown(icon As String, field As String) As Object
        ' Calls the town menu's private click handler directly with the icon caption, rather than
        ' clicking a menu cell.
        TestStart.CallPrivate(TestStart.Field(port, "cPort"), "TownMenu_CmdClick", icon)
        ' Lets the opened screen process its pending messages before its field is read.
        Application.DoEvents()
        ' The screen is read back from the named field of PortController and stored, so that Btn,
        ' List and helper_Tick work on it from now on.
        screen = TestStart.Field(port, field)
        Return screen
    End Function

    ''' <summary>
    ''' Imitates a player's left click: a press and a release at the centre of the control, sent
    ''' through its protected mouse handlers by reflection so the control's own click logic runs.
    ''' For example, an 80×24 button is clicked at (40, 12).
    ''' </summary>
    Private Shared Sub Press(button As Control)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, button.Width \ 2, button.Height \ 2, 0)
        TestStart.CallPrivate(button, "OnMouseDown", e)
        TestStart.CallPrivate(button, "OnMouseUp", e)
        ' Pumps messages so the click's effects, and any dialog it opens, are processed. The
        ' helper timer can answer such a dialog during this call.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Reads a button of the current screen by its private field name.
    ''' </summary>
    Private Function Btn(name As String) As ActionButton
        Return DirectCast(TestStart.Field(screen, name), ActionButton)
    End Function

    ''' <summary>
    ''' Reads a list of the current screen by its private field name.
    ''' </summary>
    Private Function List(name As String) As ItemListBox
        Return DirectCast(TestStart.Field(screen, name), ItemListBox)
    End Function

    ''' <summary>Clicks the row of a list whose column col holds value (the row ends up checked).</summary>
    Private Shared Function Pick(lst As ItemListBox, col As String, value As String) As Integer
        For i As Integer = 0 To lst.LastIndex
            If lst.GetValue(i, col) = value Then Return PickRow(lst, i)
        Next
        Assert.Fail("no row " & col & "=" & value)
        ' Not reached: Assert.Fail throws first, and this line only gives the function a return
        ' value.
        Return -1
    End Function

    ''' <summary>
    ''' Finds where row i is drawn by asking the list's private RowAt, one pixel line at a time at x
    ''' = 30, and clicks the first y that maps to i. A row that is not shown matches no y, and the
    ''' test fails.
    ''' </summary>
    Private Shared Function PickRow(lst As ItemListBox, i As Integer) As Integer
        For y As Integer = 0 To lst.Height - 1
            If CInt(TestStart.CallPrivate(lst, "RowAt", New Point(30, y))) = i Then
                Dim e As New MouseEventArgs(MouseButtons.Left, 1, 30, y, 0)
                ' A click toggles the check mark, so an already checked row is clicked twice to
                ' end up checked. An unchecked row is clicked once.
                For n As Integer = 1 To If(lst.IsChecked(i), 2, 1)
                    TestStart.CallPrivate(lst, "OnMouseDown", e)
                    TestStart.CallPrivate(lst, "OnMouseUp", e)
                Next
                ' Lets the list's check change reach the screen, which may then turn its buttons
                ' on or off.
                Application.DoEvents()
                Return i
            End If
        Next
        Assert.Fail("row " & i & " not shown")
        Return -1
    End Function

    ''' <summary>
    ''' The Disp picture box of the town menu serves as the sign that the town menu has control
    ''' again. It is enabled when the player is back in town.
    ''' </summary>
    Private Function TownEnabled() As Boolean
        Return DirectCast(TestStart.Field(TestStart.Field(port, "cPort"), "Disp"), PictureBox).Enabled
    End Function

    ''' <summary>An open dialog of the current screen: pick its first row if it lists rows, then answer.</summary>
    Private Sub helper_Tick(sender As Object, e As EventArgs) Handles helper.Tick
        ' Reads the screen's private _cMSG field by reflection and checks that it exists before
        ' cMSG is read. Screens declared without it, and the time before any screen is open, end
        ' the tick here.
        If screen Is Nothing OrElse screen.GetType().GetField("_cMSG", BindingFlags.Instance Or BindingFlags.NonPublic) Is Nothing Then Exit Sub
        Dim dialog As Object = TestStart.Field(screen, "cMSG")
        If dialog Is Nothing Then Exit Sub
        Dim view As PictureBox = DirectCast(TestStart.Field(dialog, "view"), PictureBox)
        ' A dialog object can exist while hidden; only a visible dialog is answered.
        If view Is Nothing OrElse Not view.Visible Then Exit Sub
        Dim rows As ItemListBox = DirectCast(TestStart.Field(dialog, "list"), ItemListBox)
        ' A dialog that lists rows gets its first row picked, so that OK has a choice to act on.
        ' The SelectedRow < 0 check stops later ticks from clicking again and toggling the row
        ' off.
        If rows IsNot Nothing AndAlso rows.SelectedRow < 0 AndAlso rows.LastIndex >= 0 Then PickRow(rows, 0)
        Dim no As ActionButton = DirectCast(TestStart.Field(dialog, "cancelButton"), ActionButton)
        ' The dialog is counted only the first time it is seen.
        If dialog IsNot lastDialog Then dialogsSeen += 1
        lastDialog = dialog
        lastDialogHadNo = no IsNot Nothing
        ' OK is pressed when the player answers yes or when the dialog has no cancelButton. A
        ' dialog that offers only OK is therefore always accepted.
        If answerYes OrElse no Is Nothing Then
            Press(DirectCast(TestStart.Field(dialog, "okButton"), ActionButton))
        Else
            Press(no)
        End If
    End Sub

    ' ---- settings ----
    <Test>
    Public Sub SettingsSetVolumesAutosaveAndTheFile()
        ' The four settings are kept as strings so that the end of the test can write them back
        ' for the other tests.
        Dim keep() As String = {GameData.Sound("bgm"), GameData.Sound("se"), GameData.Sound("autosave1"), GameData.Sound("autosave2")}
        ' The システム icon opens the screen that PortController stores in cEstablish.
        OpenFromTown("システム", "cEstablish")
        Dim bgm As ValueSlider = DirectCast(TestStart.Field(screen, "cBGM"), ValueSlider)
        Dim se As ValueSlider = DirectCast(TestStart.Field(screen, "cSE"), ValueSlider)
        ' The slider opens at the stored BGM volume.
        Assert.That(bgm.Value, [Is].EqualTo(CInt(GameData.Sound("bgm"))))

        ' Each new value differs from the current one and stays within 0..100 because of Mod 101.
        ' For example, a BGM volume of 90 gives (90 + 17) Mod 101 = 6, and an SE volume of 80
        ' gives 113 Mod 101 = 12.
        Dim v1 As Integer = (bgm.Value + 17) Mod 101, v2 As Integer = (se.Value + 33) Mod 101
        ' Setting Value alone must update both GameData.Sound and GameData.Books. The asserts
        ' below check both.
        bgm.Value = v1
        se.Value = v2
        Assert.That(GameData.Sound("bgm"), [Is].EqualTo(CStr(v1)))
        Assert.That(GameData.Books.BgmVolume, [Is].EqualTo(v1))
        Assert.That(GameData.Sound("se"), [Is].EqualTo(CStr(v2)))
        Assert.That(GameData.Books.SeVolume, [Is].EqualTo(v2))

        Dim auto1 As CellControl = DirectCast(TestStart.Field(screen, "cAutoSave1"), CellControl)
        Dim before As Boolean = CBool(GameData.Sound("autosave1"))
        ' Each press toggles autosave1. The press after the assert restores it, so only autosave2
        ' ends up changed and is checked in the saved file.
        Press(auto1)
        Assert.That(CBool(GameData.Sound("autosave1")), [Is].EqualTo(Not before))
        Press(auto1)
        Dim before2 As Boolean = CBool(GameData.Sound("autosave2"))
        Press(DirectCast(TestStart.Field(screen, "cAutoSave2"), CellControl))
        Assert.That(CBool(GameData.Sound("autosave2")), [Is].EqualTo(Not before2))
        Press(Btn("cPlay"))                               ' ♪: the test sound at the SE volume
        ' Reads the private lastSe field of Books to see which sound the play button used.
        Assert.That(TestStart.Field(GameData.Books, "lastSe"), [Is].EqualTo("お金"))

        ' Returns to the town menu. TownEnabled then shows that the town menu has control again.
        Press(Btn("cPort"))
        Assert.That(TownEnabled(), [Is].True)

        ' Closing the game writes setting.xml with what the screen set.
        Dim file As String = CStr(TestStart.Field(GameData.Sound, "filePath"))
        ' The file path was read before this call because the game is closed here, which writes
        ' the file.
        TestStart.Finish(form)
        ' Cleared so the rest of the test no longer uses the finished form. TearDown still runs
        ' afterwards with Nothing.
        form = Nothing
        ' A fresh GameSettings read from the file shows that the values reached the disk, not only
        ' memory.
        Dim saved As New GameSettings
        Assert.That(saved.read(file), [Is].True)
        Assert.That(saved("bgm"), [Is].EqualTo(CStr(v1)))
        Assert.That(saved("se"), [Is].EqualTo(CStr(v2)))
        Assert.That(CBool(saved("autosave2")), [Is].EqualTo(Not before2))
        ' the other tests start with the settings as they were
        saved("bgm") = keep(0) : saved("se") = keep(1) : saved("autosave1") = keep(2) : saved("autosave2") = keep(3)
        ' Writes the kept values back after the checks, so that the following tests start from the
        ' earlier settings.
        saved.write()
    End Sub

    ' ---- tavern ----
    ''' <summary>An island with a crew member who joins for money (QuestKind.Idle); the player goes there.</summary>
    Private Function MoveToPayingRecruit(ByRef memberId As Integer, ByRef amount As Integer) As Boolean
        ' Walks every island's available rows. For each one it asks GetRecruitDialog about the
        ' member whose id is in cell 13, and the first whose kind is Payment wins. The player is
        ' moved to that island, the id and fee are returned through ByRef, and the result is True.
        ' False means no such member exists.
        For Each isl As ExtendedRecord In GameData.Index.GetIslands()
            For Each r As Row In GameData.Progress.BuildAvailableRows(isl.Id)
                Dim ok As Boolean, msg As String = "", kind As GameState.QuestKind, value As Integer
                GameData.Progress.GetRecruitDialog(CInt(r.Cell(13)), ok, msg, kind, value)
                If kind = GameState.QuestKind.Payment Then
                    ' Setting CurrentIsland before the tavern opens makes the tavern list that
                    ' island's members.
                    GameData.Text.CurrentIsland = isl.Id
                    memberId = CInt(r.Cell(13)) : amount = value
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    <Test>
    Public Sub TavernRecruitsForMoneyInvitesDismissesAndHiresCrew()
        Dim id As Integer, amount As Integer
        Assert.That(MoveToPayingRecruit(id, amount), [Is].True)
        ' Adds exactly the fee, so the payment can be afforded whatever money the new game starts
        ' with.
        GameData.Text.AddMoney(amount)
        OpenFromTown("酒場", "cPub")
        Dim menu() As ActionButton = DirectCast(TestStart.Field(screen, "menuButtons"), ActionButton())
        ' A snapshot taken before any action, so each step's change can be measured.
        Dim money As Integer = GameData.Text.Money, joined As Integer = GameData.Progress.CountJoined()

        ' 仲間を探す: pay, and the member waits in the tavern
        Press(menu(0))
        ' Picks the paying member, and cCMD asks the question that helper_Tick answers yes.
        Pick(List("cList"), "ID", CStr(id))
        Press(Btn("cCMD"))
        Assert.That(GameData.Text.Money, [Is].EqualTo(money - amount))
        ' After paying, the member is listed as waiting on the current island.
        Assert.That(GameData.Progress.BuildWaitingRows(GameData.Text.CurrentIsland).Count, [Is].GreaterThan(0))
        ' Cancel leads back to the tavern menu so that the next menu button can be pressed.
        Press(Btn("cCancel"))

        ' 仲間に誘う
        Press(menu(1))
        Pick(List("cList"), "ID", CStr(id))
        Press(Btn("cCMD"))
        ' Inviting the waiting member adds exactly one to the joined count.
        Assert.That(GameData.Progress.CountJoined(), [Is].EqualTo(joined + 1))

        ' 仲間と別れる
        Press(menu(2))
        Pick(List("cList"), "ID", CStr(id))
        Press(Btn("cCMD"))
        ' Parting with the same member brings the count back to the snapshot.
        Assert.That(GameData.Progress.CountJoined(), [Is].EqualTo(joined))

        ' 船員募集: 10 each, up to the free crew room
        Dim ship As PlayerStats = GameData.CurrentVoyage.GetShipStats()
        ' The crew count is read before hiring, so that the +3 can be checked.
        Dim crew As Integer = ship.Crew
        money = GameData.Text.Money
        Press(menu(3))
        Dim slider As ValueSlider = DirectCast(TestStart.Field(screen, "csNum"), ValueSlider)
        ' Three sailors are hired. At 10 each, as the comment above states, the money drops by 3 ×
        ' 10 = 30.
        slider.Value = 3
        Press(Btn("cCMD"))
        Assert.That(GameData.CurrentVoyage.GetShipStats().Crew, [Is].EqualTo(crew + 3))
        Assert.That(GameData.Text.Money, [Is].EqualTo(money - 30))

        Press(Btn("cPort"))
        Assert.That(TownEnabled(), [Is].True)
    End Sub

    <Test>
    Public Sub TavernRefusesARecruitWithoutTheMoney()
        Dim id As Integer, amount As Integer
        Assert.That(MoveToPayingRecruit(id, amount), [Is].True)
        ' Leaves exactly one less than the fee. For example, with 1000 held and a fee of 300, 701
        ' is subtracted and 299 remains.
        GameData.Text.SubtractMoney(GameData.Text.Money - (amount - 1))
        OpenFromTown("酒場", "cPub")
        Dim menu() As ActionButton = DirectCast(TestStart.Field(screen, "menuButtons"), ActionButton())

        Press(menu(0))
        Pick(List("cList"), "ID", CStr(id))
        Press(Btn("cCMD"))
        ' The code's own message: "お金が足りません", with no "いいえ" to choose.
        Dim ok As Boolean, msg As String = "", kind As GameState.QuestKind, value As Integer
        ' Asks the dialog text again for the same member, so that the check uses the message the
        ' code builds for this money rather than reading the dialog.
        GameData.Progress.GetRecruitDialog(id, ok, msg, kind, value)
        Assert.That(msg, Does.Contain("お金が足りません"))
        ' Only one dialog appeared, the refusal. No yes/no question came before it.
        Assert.That(dialogsSeen, [Is].EqualTo(1))
        Assert.That(lastDialogHadNo, [Is].False)
        Assert.That(GameData.Text.Money, [Is].EqualTo(amount - 1))
        ' Nothing was paid and no one is waiting, so the refusal changed nothing.
        Assert.That(GameData.Progress.BuildWaitingRows(GameData.Text.CurrentIsland).Count, [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub TavernAcceptsARecruitsRequest()
        ' a member who asks for an item, a monster or a pirate: accepting records the request
        Dim id As Integer = 0
        ' Searches all islands for a member who can be asked (ok is True) and whose kind is not
        ' Payment. The id = 0 test keeps the first one found, and the player is moved to that
        ' member's island.
        For Each isl As ExtendedRecord In GameData.Index.GetIslands()
            For Each r As Row In GameData.Progress.BuildAvailableRows(isl.Id)
                Dim ok As Boolean, msg As String = "", kind As GameState.QuestKind, value As Integer
                GameData.Progress.GetRecruitDialog(CInt(r.Cell(13)), ok, msg, kind, value)
                If ok AndAlso kind <> GameState.QuestKind.Payment AndAlso id = 0 Then GameData.Text.CurrentIsland = isl.Id : id = CInt(r.Cell(13))
            Next
        Next
        Assert.That(id, [Is].GreaterThan(0))
        OpenFromTown("酒場", "cPub")
        Dim menu() As ActionButton = DirectCast(TestStart.Field(screen, "menuButtons"), ActionButton())
        ' The report count before the request, so that exactly one new entry can be checked.
        Dim n As Integer = GameData.Text.BuildReport().Count
        Press(menu(0))
        Pick(List("cList"), "ID", CStr(id))
        Press(Btn("cCMD"))
        ' The request dialog offered a choice, and helper_Tick answered yes.
        Assert.That(lastDialogHadNo, [Is].True)
        Assert.That(GameData.Text.BuildReport().Count, [Is].EqualTo(n + 1))
    End Sub

    <Test>
    Public Sub TavernRefusesToInviteIntoAFullParty()
        Dim id As Integer, amount As Integer
        Assert.That(MoveToPayingRecruit(id, amount), [Is].True)
        ' The test member is made recruitable but not joined, so that it can be the thirteenth.
        GameData.Progress.MarkRecruitable(id)
        ' twelve others have joined already
        Dim n As Integer = 0
        ' Joins others from the member list, skipping the one whose id is "100" and the test
        ' member, until 12 have joined.
        For Each r As Row In GameData.Progress.BuildMemberRows(False)
            If r.Cell(13) <> "100" AndAlso r.Cell(13) <> CStr(id) AndAlso n < 12 Then GameData.Progress.MarkAsJoined(CInt(r.Cell(13))) : n += 1
        Next
        ' If the member list held fewer than 12, members available on islands 1 to 30 fill the
        ' remaining places. The loop stops as soon as 12 are reached.
        For isl As Integer = 1 To 30
            If n >= 12 Then Exit For
            For Each r As Row In GameData.Progress.BuildAvailableRows(isl)
                If CInt(r.Cell(13)) <> id AndAlso n < 12 Then GameData.Progress.MarkAsJoined(CInt(r.Cell(13))) : n += 1
            Next
        Next
        ' Exactly 12 joined, which the next asserts treat as a full party.
        Assert.That(GameData.Progress.CountJoined(), [Is].EqualTo(12))
        OpenFromTown("酒場", "cPub")
        Dim menu() As ActionButton = DirectCast(TestStart.Field(screen, "menuButtons"), ActionButton())
        ' With the party full, the invite button (menu index 1) is off.
        Assert.That(menu(1).Active, [Is].False)
        ' One joined member leaves, which frees a place.
        GameData.Progress.MarkAsLeft(CInt(GameData.Progress.BuildMemberRows(True)(0).Cell(13)))
        Press(Btn("cPort"))
        OpenFromTown("酒場", "cPub")
        ' The buttons read at the first opening are checked again. The test relies on the reopened
        ' tavern updating those same buttons.
        Assert.That(menu(1).Active, [Is].True)
    End Sub

    ' ---- formation: equipment ----
    <Test>
    Public Sub FormationEquipsTheCaptainAndTakesItOff()
        ' a weapon the captain's job can hold
        Dim entry As Integer = 0
        ' Tries items with Category <= 8 one at a time. Each item is added as an entry, and it is
        ' kept only if the member with id 100 then has weapon upgrade rows. Otherwise it is
        ' removed and entry is reset, so entry is 0 if none fits.
        For Each item As ShipRecord In GameData.Index.GetItems()
            If item.Category <= 8 Then
                entry = GameData.Player.AddItemEntry(item.Id)
                If GameData.Player.BuildUpgradeRows(100, PartyRoster.ResourceKind.Weapon).Count > 0 Then Exit For
                GameData.Player.RemoveEntry(entry) : entry = 0
            End If
        Next
        Assert.That(entry, [Is].GreaterThan(0))
        ' Empties the weapon slot so that the later equip can be seen as a change from 0.
        GameData.Player.UnequipCategory(100, PartyRoster.ResourceKind.Weapon)

        OpenFromTown("編成", "cFormation")
        Dim modes() As ActionButton = DirectCast(TestStart.Field(screen, "modeButtons"), ActionButton())
        Press(modes(0))                                   ' 装備
        Pick(List("cList"), "ID", "100")                  ' the captain
        ' The equipment slots are picture boxes. Slot 0 is the one checked as the weapon.
        Dim slots() As PictureBox = DirectCast(TestStart.Field(screen, "cEquipment"), PictureBox())
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)
        ' Only OnMouseUp is sent, since the slot acts on release. helper_Tick picks the first row
        ' of the dialog that opens and answers it.
        TestStart.CallPrivate(slots(0), "OnMouseUp", e)          ' left click: "どれを装備しますか？", the first row
        Assert.That(GameData.Player.FindEquippedEntryId(100, PartyRoster.ResourceKind.Weapon), [Is].GreaterThan(0))

        ' right click: off again
        TestStart.CallPrivate(slots(0), "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        Assert.That(GameData.Player.FindEquippedEntryId(100, PartyRoster.ResourceKind.Weapon), [Is].EqualTo(0))

        Press(Btn("cCancel"))                             ' 戻る: the three modes again
        ' Cancel goes back to the three mode buttons rather than to the town.
        Assert.That(modes(0).Visible, [Is].True)
        Press(Btn("cPort"))
        Assert.That(TownEnabled(), [Is].True)
    End Sub

    ' ---- formation: skills ----
    <Test>
    Public Sub FormationTeachesASkillForSecretBooksOnly()
        OpenFromTown("編成", "cFormation")
        Dim modes() As ActionButton = DirectCast(TestStart.Field(screen, "modeButtons"), ActionButton())
        Press(modes(1))                                   ' 秘技書
        Pick(List("cList"), "ID", "100")
        Dim skills As ItemListBox = List("cDetailList")
        Assert.That(skills.Visible, [Is].True)
        ' The first skill listed and its cost in secret books.
        Dim skill As Integer = CInt(skills.GetValue(0, "ID"))
        Dim cost As Integer = GameData.Progress.GetLearnCost(skill)

        ' no books: 決定 stays off
        GameData.Player.SpendSecretBooks(GameData.Player.GetSecretBooks())
        PickRow(skills, 0)
        ' With no books, checking a skill leaves the confirm button off.
        Assert.That(Btn("cCMD").Active, [Is].False)

        ' Exactly the cost is added, so that after learning the count should be 0 again.
        GameData.Player.AddSecretBooks(cost)
        PickRow(skills, 0) : PickRow(skills, 0)           ' off and on again, now with the books
        Assert.That(Btn("cCMD").Active, [Is].True)
        Dim name As String = skills.GetValue(0, "技名")
        ' Learning spends the cost and makes this skill the member's first skill name.
        Press(Btn("cCMD"))
        Assert.That(GameData.Player.GetSecretBooks(), [Is].EqualTo(0))
        Dim first As String = "", second As String = ""
        GameData.Progress.GetSkillNames(100, first, second)
        Assert.That(first, [Is].EqualTo(name))
    End Sub

    ' ---- formation: ship roles ----
    <Test>
    Public Sub FormationAssignsAShipRoleToAJoinedMember()
        OpenFromTown("編成", "cFormation")
        Dim modes() As ActionButton = DirectCast(TestStart.Field(screen, "modeButtons"), ActionButton())
        ' nobody has joined yet: 船役職 is refused
        Assert.That(modes(2).Active, [Is].False)
        ' Returns to town before the data changes, so that the next opening sees them.
        Press(Btn("cPort"))

        Dim id As Integer, amount As Integer
        Assert.That(MoveToPayingRecruit(id, amount), [Is].True)
        GameData.Progress.MarkRecruitable(id)
        ' A member joins directly, without the tavern.
        GameData.Progress.MarkAsJoined(id)
        ' no ship: still refused
        Dim ship As PlayerStats = GameData.CurrentVoyage.GetShipStats()
        ' The ship type is saved and set to 0 while the screen is reopened, then restored, so that
        ' only the joined member differs between the two openings.
        Dim kind As Integer = ship.ShipTypeId
        ship.ShipTypeId = 0
        OpenFromTown("編成", "cFormation")
        Assert.That(modes(2).Active, [Is].False)
        Press(Btn("cPort"))
        ship.ShipTypeId = kind
        OpenFromTown("編成", "cFormation")
        ' With a joined member and the ship type restored, the role mode turns on.
        Assert.That(modes(2).Active, [Is].True)
        Press(modes(2))
        Dim roles As ItemListBox = List("cList")
        ' The first role's ID is kept so that its name and role rows can be looked up afterwards.
        Dim role As Integer = CInt(roles.GetValue(0, "ID"))
        PickRow(roles, 0)
        ' The member is picked in the detail list after the role is checked.
        Pick(List("cDetailList"), "ID", CStr(id))
        Press(Btn("cCMD"))
        Dim name As String = GameData.Progress.GetRoleName(CType(role, PartyRoster.ShipRole))
        Dim mine As Row = Nothing
        ' Looks for the role row whose cell 5 holds the member. If none does, mine stays Nothing
        ' and the next line throws.
        For Each r As Row In GameData.Progress.BuildRoleRows(CType(role, PartyRoster.ShipRole))
            If CInt(r.Cell(5)) = id Then mine = r
        Next
        Assert.That(mine.Cell(2), [Is].EqualTo(name))
    End Sub

    ' ---- alchemy ----
    <Test>
    Public Sub AlchemyPutsAStoneOnAnItem()
        ' Takes the first item of Category 16 as the stone and adds the first Category <= 8 item
        ' with Rank > 0 as an entry. Both are kept once found.
        Dim entry As Integer = 0, stone As Integer = 0
        For Each item As ShipRecord In GameData.Index.GetItems()
            If item.Category = 16 AndAlso stone = 0 Then stone = item.Id
            If item.Category <= 8 AndAlso item.Rank > 0 AndAlso entry = 0 Then entry = GameData.Player.AddItemEntry(item.Id)
        Next
        ' The stone is added as an entry of its own so that the screen can offer it.
        GameData.Player.AddItemEntry(stone)
        OpenFromTown("錬金", "cCharge")

        ' cList is matched by the entry id, while cSubList below is matched by the item id of the
        ' stone.
        Pick(List("cList"), "ID", CStr(entry))
        Pick(List("cSubList"), "ID", CStr(stone))
        Assert.That(Btn("cCMD").Active, [Is].True)
        Press(Btn("cCMD"))                                ' "…が付与されました": OK
        ' The item now carries one affix, and the stone entry has been used up.
        Assert.That(GameData.Player.BuildAffixRows(entry).Count, [Is].EqualTo(1))
        Assert.That(GameData.Player.HasItemEntry(stone), [Is].False)
        ' With the stone used up, the confirm button turns off again.
        Assert.That(Btn("cCMD").Active, [Is].False)

        Press(Btn("cPort"))
        Assert.That(TownEnabled(), [Is].True)
    End Sub

    ' ---- guild ----
    <Test>
    Public Sub GuildPortInvestmentIsRefusedWithoutMoneyThenMade()
        Dim island As Integer = GameData.Text.CurrentIsland
        Dim level As Integer = GameData.Master.GetPortLevel(island)
        Dim cost As Integer = GameData.Master.GetPortInvestmentCost(level)
        ' A precondition: the new game's money is below the investment cost, so the first press
        ' must be refused.
        Assert.That(GameData.Text.Money, [Is].LessThan(cost))
        OpenFromTown("ギルド", "cGuild")
        Dim menu() As ActionButton = DirectCast(TestStart.Field(screen, "menuButtons"), ActionButton())
        Dim money As Integer = GameData.Text.Money

        Press(menu(0))                                    ' "お金がありません": OK only, nothing changes
        Assert.That(lastDialogHadNo, [Is].False)
        Assert.That(GameData.Text.Money, [Is].EqualTo(money))
        Assert.That(GameData.Master.GetPortLevel(island), [Is].EqualTo(level))

        ' Adds exactly the cost. Money is then the snapshot plus cost, and after paying it is back
        ' at the snapshot, as the assert checks.
        GameData.Text.AddMoney(cost)
        Press(menu(0))                                    ' "実行しますか？": はい
        Assert.That(lastDialogHadNo, [Is].True)
        Assert.That(GameData.Text.Money, [Is].EqualTo(money))
        ' One investment raises the port level by one.
        Assert.That(GameData.Master.GetPortLevel(island), [Is].EqualTo(level + 1))

        ' 寄付: friendship up by the code's amount
        Dim gain As Integer, price As Integer = GameData.Master.GetDonationCost(GameData.Master.GetDonationCount(island), gain)
        ' Money is added first so that the donation can be paid.
        GameData.Text.AddMoney(price)
        Dim friend0 As Integer = FriendshipOf(island)
        Press(menu(3))
        Assert.That(FriendshipOf(island), [Is].EqualTo(friend0 + gain))

        ' モンスター討伐: accepting records a guild request
        Assert.That(menu(4).Active, [Is].True)
        Dim n As Integer = GameData.Text.BuildReport().Count
        Press(menu(4))
        ' Accepting the request adds exactly one report entry.
        Assert.That(GameData.Text.BuildReport().Count, [Is].EqualTo(n + 1))

        Press(Btn("cPort"))
        Assert.That(TownEnabled(), [Is].True)
    End Sub

    <Test>
    Public Sub GuildItemSearchNamesTheItemAndItsPlaceAndStoresTheRequest()
        OpenFromTown("ギルド", "cGuild")
        Dim menu() As ActionButton = DirectCast(TestStart.Field(screen, "menuButtons"), ActionButton())
        Press(menu(6))                                    ' アイテム捜索: "…の捜索をして欲しいそうです": はい
        ' The newest request is the last row of the report.
        Dim rows As ArrayList = GameData.Text.BuildReport()
        Dim request As Row = DirectCast(rows(rows.Count - 1), Row)
        ' Cell 0 holds the request's title. Cell 5 is passed to DescribeEntry, which names the
        ' place.
        Assert.That(CStr(request.Cell(0)), [Does].Match("^.+の探索$"))               ' the item
        Assert.That(GameData.Text.DescribeEntry(CInt(request.Cell(5))), [Does].Match("^.+島の.+"))   ' its island and cave
    End Sub

    ''' <summary>
    ''' Returns the friendship (cell 1) of the island whose id is in cell 8 of the island list rows.
    ''' Returns -1 if no row has that id.
    ''' </summary>
    Private Shared Function FriendshipOf(island As Integer) As Integer
        For Each r As Row In GameData.Master.GetIslandListRows()
            If CInt(r.Cell(8)) = island Then Return CInt(r.Cell(1))   ' 島リスト: 名前, 友好度, …, ID
        Next
        Return -1
    End Function

    <Test>
    Public Sub GuildCommerceInvestmentAndBack()
        OpenFromTown("ギルド", "cGuild")
        Dim menu() As ActionButton = DirectCast(TestStart.Field(screen, "menuButtons"), ActionButton())
        ' The commerce investment button (menu index 1) is on.
        Assert.That(menu(1).Active, [Is].True)
        Press(menu(1))                                    ' 商業投資: the list
        Dim lst As ItemListBox = List("cList")
        Assert.That(lst.Visible, [Is].True)
        Dim id As Integer = CInt(lst.GetValue(0, "ID"))
        Dim cost As Integer = GameData.Master.GetCommerceInvestmentCost(id)
        ' Adds exactly the first row's cost, so that the payment can be measured against the
        ' snapshot.
        GameData.Text.AddMoney(cost)
        Dim money As Integer = GameData.Text.Money
        PickRow(lst, 0)
        Press(Btn("cCMD"))
        Assert.That(GameData.Text.Money, [Is].EqualTo(money - cost))
        ' After investing, the screen shows its menu again.
        Assert.That(menu(0).Visible, [Is].True)

        ' 戻る from a list: the menu again, nothing spent
        Press(menu(7))                                    ' 交易ログ or its message
        ' Reopens the commerce list, then cancels out of it.
        Press(menu(1))
        Press(Btn("cCancel"))
        Assert.That(menu(1).Visible, [Is].True)
        Assert.That(lst.Visible, [Is].False)
        ' Cancelling out of the list spends nothing, so money stays at the value after the
        ' investment.
        Assert.That(GameData.Text.Money, [Is].EqualTo(money - cost))
    End Sub

    ' ---- the ending ----
    <Test>
    Public Sub ANewSpecialtyThatCompletesTheStoryPlaysTheEnding()
        Dim island As Integer = GameData.Text.CurrentIsland
        ' every island a friend, every good produced somewhere, except one the guild here can develop
        For Each isl As ExtendedRecord In GameData.Index.GetIslands()
            ' Gives every island 100 friendship, so that only the missing good stands between the
            ' game and the ending.
            GameData.Master.AddFriendship(isl.Id, 100)
        Next
        Dim lastGood As Integer = 0
        ' Takes the first specialty candidate of this island whose technology requirement is met.
        ' That good, with its ID in cell 7, is the one the guild will develop.
        For Each r As Row In GameData.Master.GetSpecialtyCandidateRows(island)
            If GameData.Master.MeetsTechnologyRequirement(island, CInt(r.Cell(7))) Then lastGood = CInt(r.Cell(7)) : Exit For   ' 新特産品: ID in cell 7
        Next
        Assert.That(lastGood, [Is].GreaterThan(0))
        ' Any island other than the current one. The other goods are given to it so that
        ' developing lastGood here is the only change left.
        Dim other As Integer = If(island = 1, 2, 1)
        ' Reads the master's private specialtyGoods collection. Every good with IslandId 0, except
        ' lastGood, gets a producing island.
        For Each p As DeviceState In DirectCast(TestStart.Field(GameData.Master, "specialtyGoods"), Collection)
            If p.IslandId = 0 AndAlso p.GoodId <> lastGood Then GameData.Master.SetProducingIsland(p.GoodId, other)
        Next
        ' Adds exactly the development cost of that good.
        GameData.Text.AddMoney(GameData.Master.GetDevelopmentCost(lastGood))

        OpenFromTown("ギルド", "cGuild")
        Dim menu() As ActionButton = DirectCast(TestStart.Field(screen, "menuButtons"), ActionButton())
        Press(menu(2))                                    ' 新しい特産品
        Pick(List("cList"), "ID", CStr(lastGood))
        Press(Btn("cCMD"))                                ' → TradeCompleted → EndingReached → PlayStage(1) → port
        ' The development completed the story: the ending flag is set, the good is now produced
        ' here, and control is back at the town menu.
        Assert.That(GameData.Text.EndingFlag, [Is].True)
        Assert.That(GameData.Master.GetProducingIsland(lastGood), [Is].EqualTo(island))
        Assert.That(TownEnabled(), [Is].True)
    End Sub

    <Test>
    Public Sub ADonationThatCompletesTheStoryPlaysTheEnding()
        Dim island As Integer = GameData.Text.CurrentIsland
        ' every good produced somewhere, every island a friend; here the donation makes up the rest
        For Each p As DeviceState In DirectCast(TestStart.Field(GameData.Master, "specialtyGoods"), Collection)
            ' Every good without a producing island is given to this island.
            If p.IslandId = 0 Then GameData.Master.SetProducingIsland(p.GoodId, island)
        Next
        ' The donation price, and the friendship it will add here.
        Dim gain As Integer, price As Integer = GameData.Master.GetDonationCost(GameData.Master.GetDonationCount(island), gain)
        For Each isl As ExtendedRecord In GameData.Index.GetIslands()
            ' Raises each island to 100, except this one, which stops short by the donation's
            ' gain. For example, friendship 40 with a gain of 5 gets 55 added and reaches 95, and
            ' the donation then brings it to 100.
            GameData.Master.AddFriendship(isl.Id, 100 - FriendshipOf(isl.Id) - If(isl.Id = island, gain, 0))
        Next
        ' Before the donation the ending condition is not yet met, so it is the donation that
        ' completes it.
        Assert.That(GameData.Master.IsEndingConditionMet(), [Is].False)
        GameData.Text.AddMoney(price)

        OpenFromTown("ギルド", "cGuild")
        Press(DirectCast(TestStart.Field(screen, "menuButtons"), ActionButton())(3))   ' 寄付: はい
        ' The donation completed the story and control came back to the town menu.
        Assert.That(GameData.Text.EndingFlag, [Is].True)
        Assert.That(TownEnabled(), [Is].True)
    End Sub

    ' ---- information ----
    <Test>
    Public Sub InformationShowsEachListAndItsDetails()
        ' two pieces of one material (鉱石1) make one row of the item list
        GameData.Player.AddItemEntry(301)
        ' The second piece of the same material. The item list should show one row with 数量 2.
        GameData.Player.AddItemEntry(301)
        ' The information screen's field is read under the name cInfomation as written.
        OpenFromTown("情報", "cInfomation")
        Dim buttons() As CellControl = DirectCast(TestStart.Field(screen, "categoryButtons"), CellControl())
        Dim lst As ItemListBox = List("cList")
        Dim shown As Integer = 0
        ' Presses every category button, and each press must switch currentListName to that
        ' button's Tag.
        For Each b As CellControl In buttons
            Press(b)
            Assert.That(CStr(TestStart.Field(screen, "currentListName")), [Is].EqualTo(CStr(b.Tag)))
            If CStr(b.Tag) = "アイテム" Then
                Dim count As String = ""
                For i As Integer = 0 To lst.LastIndex
                    ' Keeps the 数量 of the matching row. Since the two pieces should share one row,
                    ' the value should be "2".
                    If lst.GetValue(i, "ItemID") = "301" Then count = lst.GetValue(i, "数量")
                Next
                Assert.That(count, [Is].EqualTo("2"))
            End If
            ' Only lists that became visible are counted, and only they get the pointer events.
            If lst.Visible Then
                shown += 1
                ' pointing at a row draws its details; leaving the list clears them
                TestStart.Raise(lst, "ItemPointed", 0, 0)
                TestStart.Raise(lst, "PointerLeft")
            End If
        Next
        ' islands, ships, members (the captain), items and goods always have rows
        Assert.That(shown, [Is].GreaterThanOrEqualTo(4))
        ' Returning to town must give control back to the town menu.
        Press(Btn("cPort"))
        Assert.That(TownEnabled(), [Is].True)
    End Sub
End Class
