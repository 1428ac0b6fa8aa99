<TestFixture>
Public Class CalcTests

    <Test>
    Public Sub RandomBetweenIncludesBothBoundsAndToleratesSwappedBounds()
        Dim seen As New HashSet(Of Integer)
        For i As Integer = 1 To 500
            Dim v As Integer = Calc.RandomBetween(1, 3)
            Assert.That(v, [Is].InRange(1, 3))
            seen.Add(v)
        Next
        Assert.That(seen.Count, [Is].EqualTo(3))
        Assert.That(Calc.RandomBetween(2, 1), [Is].InRange(1, 2))
    End Sub

    <Test>
    Public Sub SeededDrawsRepeatAndSpreadDealsDistinctValues()
        Assert.That(Calc.RandomInts(21, 1, 10000000, 77), [Is].EqualTo(Calc.RandomInts(21, 1, 10000000, 77)))
        Dim places As Integer() = Calc.RandomSpread(20, 1, 37, 5)
        Assert.That(places.Distinct().Count(), [Is].EqualTo(20))
        Assert.That(Calc.Shuffle(Calc.Sequence(0, 5), 9).OrderBy(Function(x) x).ToArray(), [Is].EqualTo(Calc.Sequence(0, 5)))
    End Sub

    <Test>
    Public Sub SliceIncludesItsLastByteAndStopsAtTheEnd()
        Dim data As Byte() = {1, 2, 3, 4, 5}
        Assert.That(Calc.Slice(data, 1, 3), [Is].EqualTo(New Byte() {2, 3, 4}))
        Assert.That(Calc.Slice(data, 3, 99), [Is].EqualTo(New Byte() {4, 5}))
        Assert.That(Calc.Slice(data, 9, 12), [Is].Empty)
    End Sub

    <Test>
    Public Sub AppendLineSkipsEmptyPartsAndTrimLastCharToleratesNothing()
        Assert.That(Calc.AppendLine("", "b"), [Is].EqualTo("b"))
        Assert.That(Calc.AppendLine("a", ""), [Is].EqualTo("a"))
        Assert.That(Calc.AppendLine("a", "b"), [Is].EqualTo("a" & vbCrLf & "b"))
        Assert.That(Calc.TrimLastChar("a:b:"), [Is].EqualTo("a:b"))
        Assert.That(Calc.TrimLastChar(Nothing), [Is].EqualTo(""))
    End Sub

    <Test>
    Public Sub CounterKeepsItsValueAndItsMaximum()
        Dim money As New Counter("体験版", 3000, "money")
        money.Maximum = 99999999
        money.AddValue(500)
        money.Subtract(1000)
        Assert.That(money.GetValue(), [Is].EqualTo(2500))
        money.SetValue(123456789)
        Assert.That(money.GetValue(), [Is].EqualTo(99999999))
    End Sub
End Class
