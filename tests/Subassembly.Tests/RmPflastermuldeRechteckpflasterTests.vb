Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Xunit

Public Class RmPflastermuldeRechteckpflasterTests

    ' Two stones 0.1 wide on an arc 0.03 deep meet at its bottom: half the chord is
    ' sqrt(0.1^2 - 0.03^2).
    Private Shared ReadOnly HalfChord As Double = Math.Sqrt(0.0091)
    ' The section is shifted so that the last stone's inner bottom corner lies at offset 0;
    ' that stone rises 0.03 over HalfChord, so its corner lies 0.1 * 0.03 / 0.1 inside.
    Private Shared ReadOnly TwoStoneWidth As Double = 2 * HalfChord + 0.06

    <Fact>
    Public Sub DrawsTwoStonesAlongTheArcAndReportsTheWidth()
        Dim state = Corridor.Draw(New rmPflastermuldeRechteckpflaster(), "anzahlPflastersteine=2")

        Assert.Equal(11, state.Points.Count)
        Assert.Equal(13, state.Links.Count)
        AssertPoint(2 * HalfChord + 0.03, 0, state.Points(0))
        AssertPoint(HalfChord + 0.03, -0.03, state.Points(1))
        AssertPoint(0.03, 0, state.Points(2))
        ' Bottom corners 0.1 below each stone, square to it.
        AssertPoint(TwoStoneWidth, -HalfChord, state.Points(3))
        AssertPoint(HalfChord + 0.06, -0.03 - HalfChord, state.Points(4))
        AssertPoint(HalfChord, -0.03 - HalfChord, state.Points(5))
        AssertPoint(0, -HalfChord, state.Points(6))
        ' Bed face at 0 down to 0.03 + 0.1 + 0.2, bottom falling by -0.025 to the outer edge.
        AssertPoint(0, 0, state.Points(7))
        AssertPoint(0, -0.33, state.Points(8))
        AssertPoint(TwoStoneWidth, -0.33 - 0.025 * TwoStoneWidth, state.Points(9))
        AssertPoint(TwoStoneWidth, 0, state.Points(10))
        Assert.Equal(TwoStoneWidth, state.ParamsDouble.Value("gesamtbreite"), 4)
        Assert.Equal(ParamAccessType.Output, state.ParamsDouble.Single(Function(p) p.Key = "gesamtbreite").Access)
        Assert.Equal({"OK_Pflastermulde", "Planung"}, state.Links(0).Codes)
        Assert.Equal({"OK_Pflastermulde", "Planung"}, state.Links(12).Codes)
        Assert.Empty(state.Links(1).Codes)
        Assert.Equal(3, state.Shapes.Count)
        Assert.Equal({"Bordstein"}, state.Shapes(0).Codes)
        Assert.Equal({0, 1, 2, 3}, LinkIndices(state.Shapes(0)))
        ' The bed runs along both stones' sides and bottoms, then its own five links.
        Assert.Equal({"Unterbeton"}, state.Shapes(2).Codes)
        Assert.Equal({3, 2, 1, 7, 6, 5, 8, 9, 10, 11, 12}, LinkIndices(state.Shapes(2)))
    End Sub

    <Fact>
    Public Sub LaysEqualStonesAlongTheArcForAnyCount()
        ' Five stones (odd): equal chords of 0.1, both rims at 0, a level middle stone.
        Dim state = Corridor.Draw(New rmPflastermuldeRechteckpflaster())
        Assert.Equal(20, state.Points.Count)
        Assert.Equal(25, state.Links.Count)
        For index As Integer = 1 To 5
            Assert.Equal(0.1, Distance(state.Points(index - 1), state.Points(index)), 4)
        Next
        Assert.Equal(0.1, Distance(state.Points(0), state.Points(6)), 4)
        Assert.Equal(0, state.Points(0).Elevation, 4)
        Assert.Equal(0, state.Points(5).Elevation, 4)
        Assert.Equal(state.Points(2).Elevation, state.Points(3).Elevation, 4)
        Assert.Equal(0, state.Points(15).Offset, 4)
        Assert.Equal(state.Points(6).Offset, state.Points(19).Offset, 6)
        Assert.Equal(state.Points(19).Offset, state.ParamsDouble.Value("gesamtbreite"), 6)

        ' Four stones (even), sizes given negative: chords 0.12, the middle joint at depth 0.05.
        state = Corridor.Draw(New rmPflastermuldeRechteckpflaster(), "anzahlPflastersteine=-4", "pflastersteinbreite=-0.12", "muldentiefe=-0.05")
        Assert.Equal(17, state.Points.Count)
        For index As Integer = 1 To 4
            Assert.Equal(0.12, Distance(state.Points(index - 1), state.Points(index)), 4)
        Next
        Assert.Equal(-0.05, state.Points(2).Elevation, 4)
    End Sub

    <Fact>
    Public Sub ReplacesZeroAndNegativeSizes()
        ' A count below 2 takes the default 5.
        Dim state = Corridor.Draw(New rmPflastermuldeRechteckpflaster(), "anzahlPflastersteine=1")
        Assert.Equal(20, state.Points.Count)

        ' Depth 0 lays the stones flat; width 0 takes 0.1; height 0.12 and bed 0.3 from their negatives.
        state = Corridor.Draw(New rmPflastermuldeRechteckpflaster(), "anzahlPflastersteine=2", "pflastersteinhoehe=-0.12", "muldentiefe=0", "pflastersteinbreite=0", "dickeUnterbeton=-0.3")
        AssertPoint(0.1, 0, state.Points(1))
        AssertPoint(0.2, -0.12, state.Points(3))
        AssertPoint(0, -0.12, state.Points(6))
        AssertPoint(0, -0.42, state.Points(8))
        Assert.Equal(0.2, state.ParamsDouble.Value("gesamtbreite"), 6)
    End Sub

    <Fact>
    Public Sub FallsBackToAParabolaForADeepGutter()
        ' Depth 0.3 exceeds half of 5 * 0.1: stones 0.1 apart on 4 * 0.3 / 0.5^2 * (x - 0.25)^2 - 0.3.
        ' The last stone rises 0.192 over 0.1, so its inner corner lies 0.1 * 0.192 / len inside.
        Dim len As Double = Math.Sqrt(0.01 + 0.192 ^ 2)
        Dim shift As Double = 0.0192 / len
        Dim state = Corridor.Draw(New rmPflastermuldeRechteckpflaster(), "muldentiefe=0.3")
        AssertPoint(0.5 + shift, 0, state.Points(0))
        AssertPoint(0.4 + shift, -0.192, state.Points(1))
        AssertPoint(0.3 + shift, -0.288, state.Points(2))
        AssertPoint(shift, 0, state.Points(5))
        AssertPoint(0.5 + 2 * shift, -0.01 / len, state.Points(6))
        AssertPoint(0, -0.01 / len, state.Points(15))
        AssertPoint(0, -0.6, state.Points(17))
        Assert.Equal(0.5 + 2 * shift, state.ParamsDouble.Value("gesamtbreite"), 4)

        state = Corridor.Draw(New rmPflastermuldeRechteckpflaster(), "Side=1", "muldentiefe=0.3")
        AssertPoint(-0.4 - shift, -0.192, state.Points(1))
        AssertPoint(-0.5 - 2 * shift, -0.6 - 0.025 * (0.5 + 2 * shift), state.Points(18))
        Assert.Equal(0.5 + 2 * shift, state.ParamsDouble.Value("gesamtbreite"), 4)
    End Sub

    <Fact>
    Public Sub MirrorsSideOneAndCodesGivenPointsAndLinks()
        Dim state = Corridor.Draw(New rmPflastermuldeRechteckpflaster(), "Side=1", "anzahlPflastersteine=2", "p1=A", "p2=B", "p3=C", "p4=D", "p5=E", "p6=F", "l2=U", "l3=V", "l4=W")

        AssertPoint(-2 * HalfChord - 0.03, 0, state.Points(0))
        AssertPoint(-TwoStoneWidth, -HalfChord, state.Points(3))
        Assert.Equal(TwoStoneWidth, state.ParamsDouble.Value("gesamtbreite"), 4)
        ' p1 bed face top, p2 inner stone corner, p3 outer stone corner, p4 outer top, p5 p6 bed bottom.
        Assert.Equal({"A"}, state.Points(7).Codes)
        Assert.Equal({"B"}, state.Points(6).Codes)
        Assert.Equal({"C"}, state.Points(3).Codes)
        Assert.Equal({"D"}, state.Points(10).Codes)
        Assert.Equal({"E"}, state.Points(8).Codes)
        Assert.Equal({"F"}, state.Points(9).Codes)
        Assert.Empty(state.Points(4).Codes)
        Assert.Equal({"U"}, state.Links(9).Codes)
        Assert.Equal({"V"}, state.Links(10).Codes)
        Assert.Equal({"W"}, state.Links(11).Codes)
        Assert.Equal({"OK_Pflastermulde", "Planung"}, state.Links(8).Codes)
    End Sub

    <Fact>
    Public Sub TakesSuperelevationOfTheOuterLaneOnItsSide()
        Dim state = Corridor.Draw(New rmPflastermuldeRechteckpflaster(), "anzahlPflastersteine=2", "RightOutLane=-0.04")
        AssertPoint(TwoStoneWidth, -0.33 - 0.025 * TwoStoneWidth, state.Points(9))

        state = Corridor.Draw(New rmPflastermuldeRechteckpflaster(), "anzahlPflastersteine=2", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(TwoStoneWidth, -0.33 - 0.04 * TwoStoneWidth, state.Points(9))

        state = Corridor.Draw(New rmPflastermuldeRechteckpflaster(), "Side=1", "anzahlPflastersteine=2", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(-TwoStoneWidth, -0.33 + 0.06 * TwoStoneWidth, state.Points(9))
    End Sub

End Class
