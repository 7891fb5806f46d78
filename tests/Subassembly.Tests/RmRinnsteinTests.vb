Imports Autodesk.Civil.Runtime
Imports Xunit

Public Class RmRinnsteinTests

    <Fact>
    Public Sub DrawsOneFlatStoneOnItsBeddingFromDefaults()
        Dim state = Corridor.Draw(New rmRinnstein())

        ' One stone: 2n+6 points, 3n+9 links, n+1 shapes.
        Assert.Equal(8, state.Points.Count)
        Assert.Equal(12, state.Links.Count)
        ' Stone 0.1 wide and 0.1 thick at slope 0; top row even, bottom row odd.
        AssertPoint(0, 0, state.Points(0))
        AssertPoint(0, -0.1, state.Points(1))
        AssertPoint(0.1, -0.1, state.Points(3))
        ' Origin, then the bedding 0.2 below point 1, falling -0.025 over 0.1, and the top line point.
        AssertPoint(0, 0, state.Points(4))
        AssertPoint(0, -0.3, state.Points(5))
        AssertPoint(0.1, -0.3025, state.Points(6))
        AssertPoint(0.1, 0, state.Points(7))
        Assert.Equal({"OK_Rinnstein", "Planung"}, state.Links(0).Codes)
        Assert.Empty(state.Links(1).Codes)
        Assert.Equal(2, state.Shapes.Count)
        Assert.Equal({"Bordstein"}, state.Shapes(0).Codes)
        Assert.Equal(4, state.Shapes(0).Links.Length)
        Assert.Equal({"Unterbeton"}, state.Shapes(1).Codes)
        Assert.Equal(8, state.Shapes(1).Links.Length)
    End Sub

    <Fact>
    Public Sub LaysSeveralStonesOnAFallingSlopeWithIndicesFromTheirCount()
        Dim state = Corridor.Draw(New rmRinnstein(), "anzahlRinnsteine=3", "querneigungRinnstein=-0.04",
                                  "l2=IN", "l4=OUT", "p3=B", "p4=T")

        Assert.Equal(12, state.Points.Count)
        Assert.Equal(18, state.Links.Count)
        Assert.Equal(4, state.Shapes.Count)
        ' s = sqrt(1.0016); the top row starts 0.004 / s out, each step is 0.1 / s.
        AssertPoint(0.0039968, -0.0001599, state.Points(0))
        AssertPoint(0.3037571, -0.0121503, state.Points(6))
        ' The bottom row starts at x = 0, 0.1 * s below the top line.
        AssertPoint(0, -0.10008, state.Points(1))
        AssertPoint(0.2997603, -0.1120704, state.Points(7))
        ' The bedding reaches the outer top corner (point 2n) for a falling slope.
        AssertPoint(0, -0.30008, state.Points(9))
        AssertPoint(0.3037571, -0.3076739, state.Points(10))
        AssertPoint(0.3037571, -0.0121503, state.Points(11))
        ' Codes of the outer corners and of the inner (2n) and outer (3n) sides.
        Assert.Equal({"T"}, state.Points(6).Codes)
        Assert.Equal({"B"}, state.Points(7).Codes)
        Assert.Equal({"IN"}, state.Links(6).Codes)
        Assert.Equal({"OUT"}, state.Links(9).Codes)
        ' The middle stone: its top edge, the two joints beside it and its bottom edge.
        Assert.Equal({1, 7, 4, 8}, state.Shapes(1).Links.Select(Function(l) l.Index))
        Assert.Equal({10, 11, 12, 13, 14, 15, 16, 17}, state.Shapes(3).Links.Select(Function(l) l.Index))
    End Sub

    <Fact>
    Public Sub CorrectsZeroAndNegativeSizesAndCount()
        Dim state = Corridor.Draw(New rmRinnstein(), "anzahlRinnsteine=0")
        Assert.Equal(8, state.Points.Count)

        ' -2 stones become 2, height -0.12 becomes 0.12, width and bedding 0 their defaults.
        state = Corridor.Draw(New rmRinnstein(), "anzahlRinnsteine=-2", "rinnsteinHoehe=-0.12",
                              "rinnsteinBreite=0", "dickeUnterbeton=0")
        Assert.Equal(10, state.Points.Count)
        AssertPoint(0.2, -0.12, state.Points(5))
        AssertPoint(0, -0.32, state.Points(7))
        AssertPoint(0.2, -0.325, state.Points(8))
    End Sub

    <Fact>
    Public Sub ClampsTheStoneSlopeToTwelvePercentAndReportsIt()
        Dim state = Corridor.Draw(New rmRinnstein(), "querneigungRinnstein=0.2")
        ' s = sqrt(1.0144): a rising slope shifts the bottom row 0.012 / s out, steps are 0.1 / s.
        AssertPoint(0.0992877, 0.0119145, state.Points(2))
        AssertPoint(0.1112022, -0.0873732, state.Points(3))
        ' The first bottom corner lies 0.1 square to the slope below point 0: (0.012 / s, -0.1 / s),
        ' on the bottom line; the bedding at x = 0 lies 0.2 below it.
        AssertPoint(0.0119145, -0.0992877, state.Points(1))
        AssertPoint(0, -0.2992877, state.Points(5))
        ' The bedding reaches the outer bottom corner (point 2n+1) for a rising slope.
        Assert.Equal(0.1112022, state.Points(6).Offset, 4)
        AssertPoint(0.1112022, 0.0133443, state.Points(7))
        AssertOutput(0.12, state)

        ' A slope taken from superelevation is clamped as well; Side 1 reads the left lane.
        state = Corridor.Draw(New rmRinnstein(), "Side=1", "rsUeberhoehungsneigungVerwenden=1",
                              "LeftOutLane=-0.3", "RightOutLane=0.05")
        AssertPoint(-0.0119145, -0.0014297, state.Points(0))
        AssertPoint(-0.1112022, -0.0133443, state.Points(2))
        AssertOutput(-0.12, state)
    End Sub

    <Fact>
    Public Sub TakesEachSlopeFromSuperelevationOnlyWithItsOwnFlag()
        ' ub: the bedding follows the lane at -0.2, unclamped; the stone stays flat.
        Dim state = Corridor.Draw(New rmRinnstein(), "ubUeberhoehungsneigungVerwenden=1", "RightOutLane=-0.2")
        AssertPoint(0.1, 0, state.Points(2))
        AssertPoint(0.1, -0.32, state.Points(6))
        AssertOutput(0, state)

        ' rs: the stone follows the lane at -0.05; the bedding keeps -0.025.
        state = Corridor.Draw(New rmRinnstein(), "rsUeberhoehungsneigungVerwenden=1", "RightOutLane=-0.05")
        Dim s = Math.Sqrt(1.0025)
        AssertPoint(0.005 / s + 0.1 / s, -0.05 * (0.005 / s + 0.1 / s), state.Points(2))
        AssertPoint(0.005 / s + 0.1 / s, -0.1 * s - 0.2 - 0.025 * (0.005 / s + 0.1 / s), state.Points(6))
        AssertOutput(-0.05, state)
    End Sub

    Private Shared Sub AssertOutput(ByVal expected As Double, ByVal state As CorridorState)
        Dim output = state.ParamsDouble.First(Function(p) p.Key = "querneigungRinnstein")
        Assert.Equal(ParamAccessType.Output, output.Access)
        Assert.Equal(expected, output.Value, 6)
    End Sub

End Class
