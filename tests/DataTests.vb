<TestFixture>
Public Class DataTests

    ''' <summary>出荷するデータファイルが22部と保存数に分かれ、コードが決め打ちするIDが引けること。</summary>
    <Test>
    Public Sub ShippedDataFileLoadsAllSectionsAndTheStoredNumber()
        Dim loader As New GameDataLoader
        Assert.That(loader.LoadGameData("体験版"), [Is].True)
        Dim sections() As Collection = {loader.GetSection0Records(), loader.GetSection1Records(), loader.GetSection2Records(),
            loader.GetSection3Records(), loader.GetSection4Records(), loader.GetSection5Records(), loader.GetSection6Records(),
            loader.GetSection7Records(), loader.GetSection8Records(), loader.GetSection9Records(), loader.GetSection10Records(),
            loader.GetSection11Records(), loader.GetSection12Records(), loader.GetSection13Records(), loader.GetSection14Records(),
            loader.GetSection15Records(), loader.GetSection16Records(), loader.GetSection17Records(), loader.GetSection18Records(),
            loader.GetSection19Records(), loader.GetSection20Records(), loader.GetSection21Records()}
        For i As Integer = 0 To sections.Length - 1
            Assert.That(sections(i).Count, [Is].GreaterThan(0), "section " & i)
        Next
        Assert.That(loader.GetStoredCount(), [Is].EqualTo(365))

        Assert.That(loader.GetSection8Record(17).Name, [Is].Not.Empty)            '開始の島
        For Each animationId As Integer In {31, 85, 86}
            Assert.That(loader.GetSection18Record(animationId).ImageKey, [Is].Not.Null)
        Next
        For rank As Integer = 1 To 5                                               '各ランクの洞窟にモンスター
            Dim r As Integer = rank
            Assert.That(sections(13).Cast(Of WideRecord).Any(Function(m) m.Rank = r), [Is].True, "rank " & r)
        Next
        Assert.That(loader.GetSection11Record(415).Rank, [Is].EqualTo(5))   '洞窟の宝 326..415
    End Sub

End Class
