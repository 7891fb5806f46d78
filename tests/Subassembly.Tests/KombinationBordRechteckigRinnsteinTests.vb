Imports Xunit

Public Class KombinationBordRechteckigRinnsteinTests

    <Fact>
    Public Sub DrawsThreeStonesCurbAndBaseFromDefaults()
        Dim state = Corridor.Draw(New KombinationBordRechteckigRinnstein())

        Assert.Equal(18, state.Points.Count)
        Assert.Equal(25, state.Links.Count)
        Assert.Equal(5, state.Shapes.Count)
        ' The origin comes first, then the top row and the bottom row of three flat stones 0.1
        ' wide and 0.1 high.
        AssertPoint(0, 0, state.Points(0))
        AssertPoint(0, 0, state.Points(1))
        AssertPoint(0.3, 0, state.Points(4))
        AssertPoint(0, -0.1, state.Points(5))
        AssertPoint(0.3, -0.1, state.Points(8))
        ' Curb at the last stone, 0.15 wide from 0.12 up to 0.18 down; base 0.2 below, falling
        ' -0.025 over 0.55; back support at 0.12 - 0.11 and 0.12 - 0.11 - 0.03.
        AssertPoint(0.3, 0, state.Points(9))
        AssertPoint(0.3, 0.12, state.Points(10))
        AssertPoint(0.45, -0.18, state.Points(12))
        AssertPoint(0, -0.38, state.Points(14))
        AssertPoint(0.55, -0.39375, state.Points(15))
        AssertPoint(0.55, -0.02, state.Points(16))
        AssertPoint(0.45, 0.01, state.Points(17))
        Assert.Equal({"OK_Rinnstein", "Planung"}, state.Links(0).Codes)
        Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(11).Codes)
        Assert.Equal({"Rinnstein"}, state.Shapes(0).Codes)
        Assert.Equal(4, state.Shapes(0).Links.Length)
        Assert.Equal({"Bordstein"}, state.Shapes(3).Codes)
        Assert.Equal({"Unterbeton"}, state.Shapes(4).Codes)
        Assert.Equal(12, state.Shapes(4).Links.Length)
    End Sub

    <Fact>
    Public Sub SetsTheStonesSquareToTheirSlope()
        ' Stones 0.1 wide along the slope step 0.1 / k across, k = sqrt(1 + 0.04²); the rows lie
        ' 0.1 * k apart vertically. Falling, the top row starts 0.04 * 0.1 / k out.
        Dim k As Double = Math.Sqrt(1.0016)
        Dim state = Corridor.Draw(New KombinationBordRechteckigRinnstein(), "querneigungRinnstein=-0.04")
        AssertPoint(0.004 / k, -0.04 * 0.004 / k, state.Points(1))
        AssertPoint(0.304 / k, -0.04 * 0.304 / k, state.Points(4))
        AssertPoint(0, -0.1 * k, state.Points(5))
        AssertPoint(0.3 / k, -0.04 * 0.3 / k - 0.1 * k, state.Points(8))
        ' The curb stands on the top line at the outer top corner.
        AssertPoint(0.304 / k, -0.04 * 0.304 / k, state.Points(9))
        AssertPoint(0.304 / k, -0.04 * 0.304 / k + 0.12, state.Points(10))

        ' Rising, the bottom row starts out instead, and the curb stands at the outer bottom
        ' corner. Side 1 mirrors it.
        state = Corridor.Draw(New KombinationBordRechteckigRinnstein(), "Side=1", "querneigungRinnstein=0.04")
        AssertPoint(0, 0, state.Points(1))
        AssertPoint(-0.3 / k, 0.012 / k, state.Points(4))
        ' The first bottom corner lies 0.1 square to the slope below the origin.
        AssertPoint(-0.004 / k, -0.1 / k, state.Points(5))
        AssertPoint(-0.304 / k, 0.04 * 0.304 / k - 0.1 * k, state.Points(8))
        AssertPoint(-0.304 / k, 0.04 * 0.304 / k, state.Points(9))
        AssertPoint(-0.304 / k - 0.15, 0.04 * 0.304 / k + 0.12, state.Points(11))
    End Sub

    <Fact>
    Public Sub IndexesByTheStoneCountAndCapsTheStoneHeight()
        ' One stone: 2n + 12 points, 3n + 16 links, n + 2 shapes.
        Dim state = Corridor.Draw(New KombinationBordRechteckigRinnstein(), "anzahlRinnsteine=1")
        Assert.Equal(14, state.Points.Count)
        Assert.Equal(19, state.Links.Count)
        Assert.Equal(3, state.Shapes.Count)
        AssertPoint(0.1, 0, state.Points(2))
        AssertPoint(0.1, -0.1, state.Points(4))
        AssertPoint(0.1, 0.12, state.Points(6))
        Assert.Equal(12, state.Shapes(2).Links.Length)

        ' A count of 0 falls back to 3, a negative one counts by its size, as do width -0.2 and
        ' dickeUnterbeton -0.2; the stone height 0.5 is capped at 0.3 + 0.2 - 0.12 = 0.38.
        state = Corridor.Draw(New KombinationBordRechteckigRinnstein(), "anzahlRinnsteine=0")
        Assert.Equal(18, state.Points.Count)
        state = Corridor.Draw(New KombinationBordRechteckigRinnstein(), "anzahlRinnsteine=-5", "rinnsteinBreite=-0.2", "rinnsteinHoehe=0.5", "dickeUnterbeton=-0.2")
        Assert.Equal(22, state.Points.Count)
        Assert.Equal(31, state.Links.Count)
        AssertPoint(1, 0, state.Points(6))
        AssertPoint(1, -0.38, state.Points(12))
        AssertPoint(1, 0.12, state.Points(14))
        AssertPoint(0, -0.38, state.Points(18))
    End Sub

    <Fact>
    Public Sub TakesEachSlopeFromSuperelevationByItsOwnFlag()
        Dim k As Double = Math.Sqrt(1.0016)
        ' The stones' flag alone slopes the stones, not the base bottom.
        Dim state = Corridor.Draw(New KombinationBordRechteckigRinnstein(), "rsUeberhoehungsneigungVerwenden=1", "RightOutLane=-0.04")
        AssertPoint(0.304 / k, -0.04 * 0.304 / k, state.Points(4))
        Dim bottom As Double = -0.04 * 0.304 / k - 0.18 - 0.2
        AssertPoint(0.304 / k + 0.25, bottom - 0.025 * (0.304 / k + 0.25), state.Points(15))

        ' The base's flag alone slopes the base bottom, not the stones; on side 1 from LeftOutLane.
        state = Corridor.Draw(New KombinationBordRechteckigRinnstein(), "Side=1", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(-0.3, 0, state.Points(4))
        AssertPoint(-0.55, -0.38 + 0.06 * 0.55, state.Points(15))
    End Sub

End Class
