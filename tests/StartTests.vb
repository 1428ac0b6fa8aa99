Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' Start (behind the trial check), quit, new game, prologue, load, save, autosave:
''' each through MainForm's joining (its Handles clauses on the controllers' events).
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class StartTests
    ''' <summary>
    ''' Shared by the helpers below; tests that call Finish and then Begin again reassign it, so
    ''' TearDown closes the form that is open last.
    ''' </summary>
    Private form As MainForm

    <SetUp>
    Public Sub Clean()
        ' Deletes every save slot file in the start-up folder. It runs before each test and again
        ' from TearDown, so a file left by one test can never make another test's File.Exists
        ' check pass.
        For Each fn As String In Directory.GetFiles(Application.StartupPath, GameData.FilePrefix & "save*.dat")
            File.Delete(fn)
        Next
    End Sub

    <TearDown>
    Public Sub CloseForm()
        TestStart.Finish(form)
        form = Nothing
        Call Clean()
    End Sub

    ' ---- helpers ----

    ' The screen in front of all others on the form
    Private Function Front() As Control
        ' WinForms keeps the front-most child at index 0 of Controls, so whichever screen was last
        ' brought forward is returned here.
        Return form.Controls(0)
    End Function

    Private Function PortDisp() As Control
        ' Follows the form's cCity controller to its cPort screen and then to that screen's Disp
        ' picture box, the control the tests compare with Front.
        Return DirectCast(TestStart.Field(TestStart.Field(TestStart.Field(form, "cCity"), "cPort"), "Disp"), Control)
    End Function

    Private Function TownCommand(ByVal name As String) As Object
        ' Calls the town menu's click handler with the command's caption. The panel returned is
        ' the same cSaveLoad whichever command is given, because both セーブ and ロード open that one
        ' panel.
        TestStart.CallPrivate(TestStart.Field(TestStart.Field(form, "cCity"), "cPort"), "TownMenu_CmdClick", name)
        Return TestStart.Field(form, "cSaveLoad")
    End Function

    ' Picks a slot row of the save list and presses the panel's セーブ/ロード button
    Private Sub PickSlotAndOK(ByVal panel As Object, ByVal slot As Integer)
        Dim list As ItemListBox = DirectCast(TestStart.Field(panel, "cList"), ItemListBox)
        ' Checks the row, then calls the selection handler and then OK, in the order a user's
        ' click would raise them.
        list.SetChecked(slot, True)
        TestStart.CallPrivate(panel, "cList_SelectionChanged", slot, 0)
        TestStart.CallPrivate(panel, "cOK_Clicked", 0)
    End Sub

    Private Function SavePath(ByVal slot As Integer) As String
        ' Slot 1 gives <prefix>save1.dat in the start-up folder, matching Clean's pattern. Slot 0
        ' is where the autosave tests expect their file.
        Return Path.Combine(Application.StartupPath, GameData.FilePrefix & "save" & slot & ".dat")
    End Function

    ' ---- start / quit ----

    <Test>
    Public Sub Start_StopsAtKeyLine_AndTestReachesTitle()
        form = TestStart.Begin()
        ' TestStart records the error at which start-up stopped, and it must be an
        ' InvalidCastException.
        Assert.IsInstanceOf(Of InvalidCastException)(TestStart.KeyLineError)
        ' Save's counter must equal the stored count once start-up is done.
        Assert.AreEqual(GameData.Index.GetStoredCount(), GameData.Save.GetValue())
        Assert.AreEqual(New Size(1120, 630), form.ClientSize)
        ' The title (the loading screen's picture) is in front, with its two choices
        Dim title As Object = TestStart.Field(form, "cTitle")
        Assert.AreSame(TestStart.Field(title, "Disp"), Front())
        Assert.AreEqual("はじめから", DirectCast(TestStart.Field(title, "cNewGame"), ActionButton).Caption)
        Assert.AreEqual("つづきから", DirectCast(TestStart.Field(title, "cLoad"), ActionButton).Caption)
    End Sub

    <Test>
    Public Sub Close_WritesSettingXml_AndNextStartReadsPosition()
        form = TestStart.Begin()
        ' Moves the window and changes two sound settings so that Finish has values other than the
        ' defaults to write.
        form.Left = 140 : form.Top = 90
        GameData.Sound("bgm") = "30"
        GameData.Sound("autosave2") = CStr(False)
        TestStart.Finish(form)

        ' The settings are kept as strings: the XML holds "False" for the Boolean and "30" for the
        ' volume. After the restart the volume is read back as the integer 30.
        Dim xml As XDocument = XDocument.Load(Path.Combine(Application.StartupPath, "setting.xml"))
        Assert.AreEqual("140", xml.Root.Element("left").Value)
        Assert.AreEqual("90", xml.Root.Element("top").Value)
        Assert.AreEqual("30", xml.Root.Element("bgm").Value)
        Assert.AreEqual("False", xml.Root.Element("autosave2").Value)

        form = TestStart.Begin()
        Assert.AreEqual(140, form.Left)
        Assert.AreEqual(90, form.Top)
        Assert.AreEqual(30, GameData.Books.BgmVolume)
        ' Back to the defaults for the other tests
        File.Delete(Path.Combine(Application.StartupPath, "setting.xml"))
    End Sub

    <Test>
    Public Sub Close_IsRefusedWhileBusy()
        form = TestStart.Begin()
        Dim panel As Object = TestStart.Field(form, "cSaveLoad")
        ' eventStartLoad marks the form busy. While it is busy Close must leave the form open and
        ' visible; eventEndNoLoad clears the flag, and the second Close then succeeds.
        TestStart.Raise(panel, "eventStartLoad")
        form.Close()
        Assert.IsFalse(form.IsDisposed)
        Assert.IsTrue(form.Visible)
        TestStart.Raise(panel, "eventEndNoLoad")
        form.Close()
        ' Accepts a form that was either disposed or only hidden.
        Assert.IsTrue(form.IsDisposed OrElse Not form.Visible)
    End Sub

    <Test>
    Public Sub Start_BrokenSettingXml_UsesDefaults()
        ' The XML is cut off inside an element, so it cannot be parsed. Start-up must still
        ' succeed and fall back to 50/50/True/True.
        File.WriteAllText(Path.Combine(Application.StartupPath, "setting.xml"), "<setting><left>x")
        form = TestStart.Begin()
        Assert.AreEqual("50", GameData.Sound("bgm"))
        Assert.AreEqual("50", GameData.Sound("se"))
        Assert.IsTrue(CBool(GameData.Sound("autosave1")))
        Assert.IsTrue(CBool(GameData.Sound("autosave2")))
        File.Delete(Path.Combine(Application.StartupPath, "setting.xml"))
    End Sub

    <Test>
    Public Sub SeaChart_CarriesEachIslandColourAtItsPlace()
        form = TestStart.Begin()
        Dim chart As Bitmap = GameData.Images.GetImage("海図")
        Assert.AreEqual(New Size(500, 300), chart.Size)
        For Each island As ExtendedRecord In GameData.Index.GetIslands()
            ' The 500x300 chart is drawn at a tenth of map scale, so each island's map position is
            ' divided by 10. Each island's colour must then match its MapColor in RGB hex; for
            ' example R=255, G=0, B=16 gives "FF0010".
            Dim p As Color = chart.GetPixel(island.MapX \ 10, island.MapY \ 10)
            Assert.AreEqual(island.MapColor, String.Format("{0:X2}{1:X2}{2:X2}", p.R, p.G, p.B), island.Name)
        Next
    End Sub

    ' ---- new game / prologue ----

    <Test>
    Public Sub NewGame_TypedName_ReachesPortWith3000()
        form = TestStart.Begin()
        TestStart.NewGame(form, "アラン")
        Assert.AreEqual("アラン", GameData.Text.PlayerName)
        ' A new game starts with 3000 in money, on island 17, on turn 1.
        Assert.AreEqual(3000, GameData.Text.Money)
        Assert.AreEqual(17, GameData.Text.CurrentIsland)
        Assert.AreEqual(1, GameData.Text.Turn)
        Assert.AreSame(PortDisp(), Front())
        Assert.IsTrue(PortDisp().Enabled)
    End Sub

    <Test>
    Public Sub NewGame_EmptyName_StaysOnScreen()
        form = TestStart.Begin()
        Dim init As Object = TestStart.Field(form, "cGameInit")
        TestStart.CallPrivate(TestStart.Field(form, "cTitle"), "cNewGame_Clicked", 0)
        ' Pressing OK with no name typed must keep the name screen in front. Back then returns to
        ' the title.
        TestStart.CallPrivate(init, "cOK_Clicked", 0)
        Assert.AreSame(TestStart.Field(init, "Disp"), Front())
        TestStart.CallPrivate(init, "cBack_Clicked", 0)
        Assert.AreSame(TestStart.Field(TestStart.Field(form, "cTitle"), "Disp"), Front())
    End Sub

    <Test>
    Public Sub Prologue_ShowsPlayerName_ThenPort()
        form = TestStart.Begin()
        Dim movie As Object = TestStart.Field(TestStart.Field(form, "cOpening"), "cMovie")
        Dim story As String = ""
        ' The player clicks through the story (the typewriter stops on a click)
        Dim clicker As New Timer With {.Interval = 50}
        ' The timer must tick during NewGame, which is why it starts before the call and stops
        ' after it. On each tick it clicks the movie so the story goes on; the movie's chars are
        ' read only once, on the first tick that finds any.
        AddHandler clicker.Tick, Sub()
                                     Dim chars As Object = TestStart.Field(movie, "chars")
                                     If story = "" AndAlso chars.Count > 0 Then
                                         For Each c As Object In chars : story &= CStr(c) : Next
                                     End If
                                     TestStart.CallPrivate(movie, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                                 End Sub
        clicker.Start()
        TestStart.NewGame(form, "アラン", True)
        clicker.Stop()
        StringAssert.Contains("第二王子アランは苛立っていた", story)
        Assert.AreSame(PortDisp(), Front())
    End Sub

    <Test>
    Public Sub TrialEnd_BackToTitle_ThenNewGameAgain()
        form = TestStart.Begin()
        TestStart.NewGame(form, "アラン")
        ' The extra 700 must not survive: the new game after the title resets money to 3000.
        GameData.Text.AddMoney(700)
        ' After the trial-end dialog PortController raises DialogClosed: sounds stop, the title shows
        TestStart.Raise(TestStart.Field(form, "cCity"), "DialogClosed")
        Assert.AreSame(TestStart.Field(TestStart.Field(form, "cTitle"), "Disp"), Front())
        TestStart.NewGame(form, "ベル")
        Assert.AreEqual("ベル", GameData.Text.PlayerName)
        Assert.AreEqual(3000, GameData.Text.Money)
        Assert.AreSame(PortDisp(), Front())
    End Sub

    ' ---- save / load ----

    <Test>
    Public Sub Save_FromPort_ListsInSaveTable()
        form = TestStart.Begin()
        TestStart.NewGame(form, "アラン")
        Dim panel As Object = TownCommand("セーブ")
        Assert.AreSame(TestStart.Field(panel, "Disp"), Front())
        ' Saving to slot 1 must both write the file and add a row showing the player's name and
        ' money.
        PickSlotAndOK(panel, 1)
        Assert.IsTrue(File.Exists(SavePath(1)))
        Dim list As ItemListBox = DirectCast(TestStart.Field(panel, "cList"), ItemListBox)
        Assert.AreEqual("アラン", list.GetValue(1, "プレイヤー名"))
        Assert.AreEqual("3000", list.GetValue(1, "資金"))
        ' 港に戻る -> eventClose -> the port
        TestStart.CallPrivate(panel, "cBack_Clicked", 0)
        Assert.AreSame(PortDisp(), Front())
    End Sub

    <Test>
    Public Sub Load_FromPort_RestoresMoneyDayIslandPartyItems()
        form = TestStart.Begin()
        TestStart.NewGame(form, "アラン")
        ' The numbers that will be saved: money 3000 + 1234 = 4234, and turn 1 + 5 = 6, while the
        ' party and item counts are kept for comparison.
        GameData.Text.AddMoney(1234)
        GameData.Text.AdvanceTurns(5)
        Dim party As Integer = GameData.Progress.CountJoined()
        Dim items As Integer = GameData.Player.GetEntryCount()
        PickSlotAndOK(TownCommand("セーブ"), 2)
        ' Returns to the port before the state is changed, so the later load is what undoes those
        ' changes.
        TestStart.CallPrivate(TestStart.Field(form, "cSaveLoad"), "cBack_Clicked", 0)

        ' These changes (money −2000, three more turns, island 3) are all made after the save, so
        ' loading slot 2 must restore 4234, turn 6 and island 17.
        GameData.Text.SubtractMoney(2000)
        GameData.Text.AdvanceTurns(3)
        GameData.Text.CurrentIsland = 3

        PickSlotAndOK(TownCommand("ロード"), 2)
        Assert.AreEqual(4234, GameData.Text.Money)
        Assert.AreEqual(6, GameData.Text.Turn)
        Assert.AreEqual(17, GameData.Text.CurrentIsland)
        Assert.AreEqual("アラン", GameData.Text.PlayerName)
        Assert.AreEqual(party, GameData.Progress.CountJoined())
        Assert.AreEqual(items, GameData.Player.GetEntryCount())
        ' eventEndNoLoad cleared the busy flag, eventEndSave opened the port
        Assert.IsFalse(CBool(TestStart.Field(form, "fDisableForm")))
        Assert.AreSame(PortDisp(), Front())
    End Sub

    <Test>
    Public Sub Load_FromTitle_StartsTheSavedGame()
        form = TestStart.Begin()
        TestStart.NewGame(form, "アラン")
        GameData.Text.AddMoney(500)
        PickSlotAndOK(TownCommand("セーブ"), 3)
        ' Finish does not delete the save; Clean runs only at SetUp and TearDown, so slot 3 is
        ' still there when the game starts again.
        TestStart.Finish(form)

        form = TestStart.Begin()
        TestStart.CallPrivate(TestStart.Field(form, "cTitle"), "cLoad_Clicked", 0)
        PickSlotAndOK(TestStart.Field(form, "cSaveLoad"), 3)
        ' 3000 + 500 from before the save.
        Assert.AreEqual(3500, GameData.Text.Money)
        Assert.AreSame(PortDisp(), Front())
    End Sub

    ' ---- autosave ----

    <Test>
    Public Sub Autosave_OnReachingIsland_FollowsSetting()
        form = TestStart.Begin()
        TestStart.NewGame(form, "アラン")
        GameData.Sound("autosave1") = CStr(False)
        ' With autosave1 off, finishing a voyage writes no slot 0 file; with it on, the same event
        ' writes one and leaves the port in front.
        TestStart.Raise(TestStart.Field(form, "cJouney"), "VoyageCompleted")
        Assert.IsFalse(File.Exists(SavePath(0)))

        GameData.Sound("autosave1") = CStr(True)
        TestStart.Raise(TestStart.Field(form, "cJouney"), "VoyageCompleted")
        Assert.IsTrue(File.Exists(SavePath(0)))
        Assert.AreSame(PortDisp(), Front())
    End Sub

    <Test>
    Public Sub Autosave_OnLeavingCave_FollowsSetting()
        form = TestStart.Begin()
        TestStart.NewGame(form, "アラン")
        ' Index 1 picks the second cave in the list.
        Dim caveId As Integer = CType(GameData.Index.GetCaves()(1), CaveDefinition).Id
        GameData.Sound("autosave2") = CStr(True)
        ' The party is wiped out: PortController.ReturnFromWipedCave autosaves, within the trial gate
        TestStart.Raise(TestStart.Field(form, "cMngCave"), "PartyWiped", caveId)
        Assert.IsTrue(File.Exists(SavePath(0)))
        Assert.AreSame(PortDisp(), Front())
    End Sub

End Class
