''' <summary>
''' Loads the shipped 体験版 data file once and checks it from several sides: each of the 22 section
''' collections holds at least one record, the stored count is 365, and the IDs other code asks for
''' by number (island 17, animations 31, 85 and 86, a cave monster at every rank from 1 to 5, item
''' 415) come back filled.
''' </summary>
<TestFixture>
Public Class DataTests

    ''' <summary>出荷するデータファイルが22部と保存数に分かれ、コードが決め打ちするIDが引けること。</summary>
    <Test>
    Public Sub ShippedDataFileLoadsAllSectionsAndTheStoredNumber()
        Dim loader As New GameDataLoader
        Assert.That(loader.LoadGameData("体験版"), [Is].True)
        ' The order of this array matters, because index 13 is GetCaveMonsters, which the rank
        ' check below reads.
        Dim sections() As Collection = {loader.GetTradeGoods(), loader.GetDiskStoneEffects(), loader.GetDiskStoneNames(),
            loader.GetShipTypes(), loader.GetJobs(), loader.GetCannons(), loader.GetTradeGoodCategories(),
            loader.GetEquipmentCategories(), loader.GetIslands(), loader.GetCrewProfiles(), loader.GetCaves(),
            loader.GetItems(), loader.GetSkills(), loader.GetCaveMonsters(), loader.GetPirateShips(),
            loader.GetRouteWaypoints(), loader.GetSeaMonsters(), loader.GetSection17Records(), loader.GetEnemySkills(),
            loader.GetAnimations(), loader.GetRecruitConditions(), loader.GetSkillEffects()}
        For i As Integer = 0 To sections.Length - 1
            Assert.That(sections(i).Count, [Is].GreaterThan(0), "section " & i)
        Next
        Assert.That(loader.GetStoredCount(), [Is].EqualTo(365))

        Assert.That(loader.GetIsland(17).Name, [Is].Not.Empty)            '開始の島
        For Each animationId As Integer In {31, 85, 86}
            Assert.That(loader.GetAnimation(animationId).ImageKey, [Is].Not.Null)
        Next
        For rank As Integer = 1 To 5                                               '各ランクの洞窟にモンスター
            ' Copying the loop variable keeps the lambda from closing over the iteration variable
            ' itself.
            Dim r As Integer = rank
            Assert.That(sections(13).Cast(Of WideRecord).Any(Function(m) m.Rank = r), [Is].True, "rank " & r)
        Next
        Assert.That(loader.GetItem(415).Rank, [Is].EqualTo(5))   '洞窟の宝 326..415
    End Sub

End Class
