''' <summary>
''' Rules of the game model (GameData.Text / Progress / Player / Master / CurrentVoyage) that the
''' jobs rest on: the new game's start values and the save/load round trip of every part.
''' </summary>
<TestFixture>
Public Class ModelTests

    ''' <summary>
    ''' Replaces all six GameData model parts with new, empty objects, so no state carries over from
    ''' another test and a load has a blank target.
    ''' </summary>
    Private Sub FreshModel()
        GameData.Books = New SoundBank
        GameData.Text = New GameState
        GameData.Progress = New PartyRoster
        GameData.Player = New EquipmentManager
        GameData.Master = New CaveState
        GameData.CurrentVoyage = New Squad
    End Sub

    ''' <summary>GameInitializer の「はじめから」と同じ手順で世界を作る。</summary>
    Private Sub NewWorld()
        GameData.Index = New GameDataLoader
        Assert.That(GameData.Index.LoadGameData("体験版"), [Is].True)
        ' The parts are made new only after the data file loads, and before the four start calls
        ' build on them.
        FreshModel()
        GameData.Text.StartNewGame("テスト", 1, 0, 0)
        GameData.Progress.BuildRoster(0, 0)
        GameData.Player.Reset()
        GameData.Master.GenerateWorld(0, 0, "テスト号")
    End Sub

    <Test>
    Public Sub NewGameStartsWith3000MoneyOnTurn1AtIsland17AndSurvivesSaveAndLoad()
        ' Only GameData.Text is exercised here, so this test does not load the data file.
        FreshModel()
        GameData.Text.StartNewGame("テスト", 2, 0, 0)
        Assert.That(GameData.Text.Money, [Is].EqualTo(3000))
        Assert.That(GameData.Text.Turn, [Is].EqualTo(1))
        Assert.That(GameData.Text.CurrentIsland, [Is].EqualTo(17))
        Assert.That(GameData.Text.PlayType, [Is].EqualTo(2))
        Assert.That(GameData.Text.PlayerName, [Is].EqualTo("テスト"))

        ' Adds an entry and sets an island other than the start value 17 before saving, so the
        ' round trip has more than start values to carry.
        GameData.Text.AddEntry(GameState.QuestKind.PirateHunt, 5, 7)
        GameData.Text.CurrentIsland = 3
        Dim saved As String = GameData.Text.Serialize()

        Dim loaded As New GameState
        loaded.LoadState(saved)
        Assert.That(loaded.Money, [Is].EqualTo(3000))
        Assert.That(loaded.Turn, [Is].EqualTo(1))
        Assert.That(loaded.CurrentIsland, [Is].EqualTo(3))
        Assert.That(loaded.PlayerName, [Is].EqualTo("テスト"))
        Assert.That(loaded.HasPendingEntry(GameState.QuestKind.PirateHunt, 5, 7), [Is].True)
        ' Serializing the loaded state again must give back exactly the saved string.
        Assert.That(loaded.Serialize(), [Is].EqualTo(saved))

        ' the same request taken again after it was done: completing it closes the new one
        loaded.CompleteEntry(GameState.QuestKind.PirateHunt, 5, 7)
        loaded.AddEntry(GameState.QuestKind.PirateHunt, 5, 7)
        loaded.CompleteEntry(GameState.QuestKind.PirateHunt, 5, 7)
        Assert.That(loaded.HasPendingEntry(GameState.QuestKind.PirateHunt, 5, 7), [Is].False)
    End Sub

    <Test>
    Public Sub WholeSaveOfANewWorldLoadsBackUnchanged()
        NewWorld()
        ' Makes one change each in Player, CurrentVoyage and Progress, which the checks after
        ' loading look for.
        GameData.Player.AddItemEntry(326)
        GameData.CurrentVoyage.AddCargo(1, 20)
        GameData.Progress.LearnPerk(5, PartyRoster.CombatPerk.Focus)

        ' SaveLoadPanel の保存と同じ 5 部分、同じ順で読み戻す
        Dim parts() As String = {GameData.Text.Serialize(), GameData.Progress.ToSaveString(), GameData.Player.SerializeState(),
            GameData.Master.SerializeState(), GameData.CurrentVoyage.Serialize()}
        ' Clearing the model between saving and loading means anything the checks find can only
        ' have come from the five strings.
        FreshModel()
        GameData.Text.LoadState(parts(0))
        GameData.Progress.ParseRoster(parts(1))
        GameData.Player.LoadState(parts(2))
        GameData.Master.DeserializeState(parts(3))
        GameData.CurrentVoyage.Load(parts(4))

        Assert.That(GameData.Text.Serialize(), [Is].EqualTo(parts(0)))
        Assert.That(GameData.Progress.ToSaveString(), [Is].EqualTo(parts(1)))
        Assert.That(GameData.Player.SerializeState(), [Is].EqualTo(parts(2)))
        Assert.That(GameData.Master.SerializeState(), [Is].EqualTo(parts(3)))
        Assert.That(GameData.CurrentVoyage.Serialize(), [Is].EqualTo(parts(4)))
        Assert.That(GameData.Player.HasItemEntry(326), [Is].True)
        Assert.That(GameData.CurrentVoyage.TotalCargo(), [Is].EqualTo(20))
        Assert.That(GameData.Progress.HasPerk(5, PartyRoster.CombatPerk.Focus), [Is].True)
        ' The voyage part loaded from its string still gives a non-empty first shipyard name for
        ' island 17.
        Assert.That(GameData.CurrentVoyage.GetShipyardShipNames(17).Cell(0), [Is].Not.Empty)
    End Sub

    <Test>
    Public Sub CaveHungerEmptiesSatietyThenStarvingCostsStock()
        Dim member As New Colony(1, 0, 100, 0, 10, "テスト")
        member.Starve(5, 0)
        ' While satiety covers the 5, it drops to 95 and health stays at 100.
        Assert.That(member.Satiety, [Is].EqualTo(95))
        Assert.That(member.Health, [Is].EqualTo(100))
        member.Satiety = 3
        ' Satiety 3 cannot cover 5, so it stops at 0 rather than going negative, and health falls
        ' from 100 to 93.
        member.Starve(5, 2)
        Assert.That(member.Satiety, [Is].EqualTo(0))
        Assert.That(member.Health, [Is].EqualTo(93))
        member.Eat(CaveScreen.FoodKind.Fruit)
        ' Eating fruit when satiety is empty brings it from 0 to 25.
        Assert.That(member.Satiety, [Is].EqualTo(25))
    End Sub

End Class
