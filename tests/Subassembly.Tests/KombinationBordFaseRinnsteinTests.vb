Imports Xunit

Public Class KombinationBordFaseRinnsteinTests

    ' Points are added in this order: the axis point, the top row (slots 0, 2 .. 2n), the bottom
    ' row (slots 1, 3 .. 2n + 1), then the curb, base and back support.

    <Fact>
    Public Sub DrawsThreeStonesCurbAndBaseFromDefaults()
        Dim state = Corridor.Draw(New KombinationBordFaseRinnstein())

        ' 2n + 13 points, 3n + 17 links, three stones, curb and base.
        Assert.Equal(19, state.Points.Count)
        Assert.Equal(26, state.Links.Count)
        Assert.Equal(5, state.Shapes.Count)
        ' Level stones 0.1 wide and 0.1 high from the axis outward.
        AssertPoint(0, 0, state.Points(0))
        AssertPoint(0.3, 0, state.Points(4))
        AssertPoint(0, -0.1, state.Points(5))
        AssertPoint(0.3, -0.1, state.Points(8))
        ' Curb at the last stone: chamfer from 0.12 - 0.12 up to 0.12, 0.03 out; 0.15 by 0.3.
        AssertPoint(0.3, 0, state.Points(10))
        AssertPoint(0.33, 0.12, state.Points(11))
        AssertPoint(0.45, -0.18, state.Points(13))
        ' Base 0.2 below the curb bottom, falling -0.025 over 0.55; support 0.12 - 0.11 - 0.03.
        AssertPoint(0, -0.38, state.Points(15))
        AssertPoint(0.55, -0.39375, state.Points(16))
        AssertPoint(0.55, -0.02, state.Points(17))
        AssertPoint(0.45, 0.01, state.Points(18))
        Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(11).Codes)
        Assert.Same(state.Points(11), state.Links(11).Points(1))
        Assert.Equal({"OK_Rinnstein", "Planung"}, state.Links(0).Codes)
        Assert.Equal({"Rinnstein"}, state.Shapes(0).Codes)
        Assert.Equal({"Bordstein"}, state.Shapes(3).Codes)
        Assert.Equal({"Unterbeton"}, state.Shapes(4).Codes)
        Assert.Equal(12, state.Shapes(4).Links.Length)
    End Sub

    <Fact>
    Public Sub SetsStonesSquareToTheirSlopeOnEitherSide()
        ' Falling -0.04: the top row starts 0.04 * 0.1 / sqrt(1.0016) out, steps are
        ' 0.1 / sqrt(1.0016) and the bottom row lies 0.1 * sqrt(1.0016) lower; the curb stands on
        ' the outer top corner.
        Dim state = Corridor.Draw(New KombinationBordFaseRinnstein(), "querneigungRinnstein=-0.04")
        AssertPoint(0.0039968, -0.00016, state.Points(1))
        AssertPoint(0.3037571, -0.0121503, state.Points(4))
        AssertPoint(0, -0.10008, state.Points(5))
        AssertPoint(0.2997602, -0.1120704, state.Points(8))
        AssertPoint(0.3037571, -0.0121503, state.Points(9))

        ' Rising 0.04 on the left: the bottom row takes the shift and the curb its outer corner.
        state = Corridor.Draw(New KombinationBordFaseRinnstein(), "Side=1", "querneigungRinnstein=0.04")
        AssertPoint(0, 0, state.Points(1))
        AssertPoint(-0.0999201, 0.0039968, state.Points(2))
        ' The first bottom corner lies 0.1 square to the slope below the origin: (-0.004 / k, -0.1 / k).
        AssertPoint(-0.0039968, -0.0999201, state.Points(5))
        AssertPoint(-0.303757, -0.0879297, state.Points(8))
        AssertPoint(-0.303757, 0.0121503, state.Points(9))
        AssertPoint(-0.333757, 0.1321503, state.Points(11))
    End Sub

    <Fact>
    Public Sub PlacesLinksAndShapesByTheStoneCount()
        Dim state = Corridor.Draw(New KombinationBordFaseRinnstein(), "anzahlRinnsteine=1")
        Assert.Equal(15, state.Points.Count)
        Assert.Equal(20, state.Links.Count)
        Assert.Equal(3, state.Shapes.Count)

        ' -5 stones are five; 0 stones are three.
        Assert.Equal(19, Corridor.Draw(New KombinationBordFaseRinnstein(), "anzahlRinnsteine=0").Points.Count)
        state = Corridor.Draw(New KombinationBordFaseRinnstein(), "anzahlRinnsteine=-5", "l9=W")
        Assert.Equal(23, state.Points.Count)
        Assert.Equal(32, state.Links.Count)
        Assert.Equal(7, state.Shapes.Count)
        ' The outer end wall 3n runs from the last top to the last bottom point and closes stone 5.
        Dim wall = state.Links(15)
        Assert.Equal({"W"}, wall.Codes)
        AssertPoint(0.5, 0, wall.Points(0))
        AssertPoint(0.5, -0.1, wall.Points(1))
        Assert.Same(wall, state.Shapes(4).Links(3))
        ' Curb and base share the curb bottom 3n + 5.
        Assert.Same(state.Links(20), state.Shapes(5).Links(4))
        Assert.Same(state.Links(20), state.Shapes(6).Links(0))
    End Sub

    <Fact>
    Public Sub SettlesSizesBeforeTheLimitsThatUseThem()
        ' A negative base thickness becomes 0.2 before it bounds the stone height.
        Dim state = Corridor.Draw(New KombinationBordFaseRinnstein(), "dickeUnterbeton=-0.2")
        AssertPoint(0, -0.1, state.Points(5))
        AssertPoint(0, -0.38, state.Points(15))

        ' Stone height capped at 0.25 + 0.2 - 0.12; chamfer width 0.001 below bordbreite.
        state = Corridor.Draw(New KombinationBordFaseRinnstein(), "bordhoehe=-0.25", "rinnsteinHoehe=-0.5", "breiteFase=0.3")
        AssertPoint(0, -0.33, state.Points(5))
        AssertPoint(0.449, 0.12, state.Points(11))
    End Sub

    <Fact>
    Public Sub TakesStoneAndBaseSlopesFromSuperelevationByTheirOwnFlags()
        ' The stones' flag alone: stones fall -0.04, the base keeps -0.025.
        Dim state = Corridor.Draw(New KombinationBordFaseRinnstein(), "rsUeberhoehungsneigungVerwenden=1", "RightOutLane=-0.04")
        AssertPoint(0.3037571, -0.0121503, state.Points(4))
        AssertPoint(0.5537571, -0.3921503 - 0.025 * 0.5537571, state.Points(16))

        ' The base's flag alone: stones stay level, the base falls -0.04.
        state = Corridor.Draw(New KombinationBordFaseRinnstein(), "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04")
        AssertPoint(0.3, 0, state.Points(4))
        AssertPoint(0.55, -0.402, state.Points(16))

        ' Both on the left with 0.06 and two stones.
        state = Corridor.Draw(New KombinationBordFaseRinnstein(), "Side=1", "anzahlRinnsteine=2", "rsUeberhoehungsneigungVerwenden=1", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(-0.2056302, 0.0123378, state.Points(7))
        AssertPoint(-0.4556302, -0.3403244, state.Points(14))
    End Sub

End Class
