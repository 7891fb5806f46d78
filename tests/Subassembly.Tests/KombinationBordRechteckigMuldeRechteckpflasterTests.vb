Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Xunit

Public Class KombinationBordRechteckigMuldeRechteckpflasterTests

    Private Shared Function Gesamtbreite(ByVal state As CorridorState) As ParamDouble
        Return state.ParamsDouble.Single(Function(p) p.Key = "gesamtbreite")
    End Function

    <Fact>
    Public Sub DrawsFiveStonesCurbAndBaseFromDefaults()
        Dim state = Corridor.Draw(New KombinationBordRechteckigMuldeRechteckpflaster())

        Assert.Equal(26, state.Points.Count)
        Assert.Equal(32, state.Links.Count)
        Assert.Equal(7, state.Shapes.Count)
        ' gesamtbreite, read-only after Draw, is the offset of the curb face; with the defaults
        ' it is the value the code registers, 0.5336958971900989.
        Dim g As Double = Gesamtbreite(state).Value
        Assert.Equal(0.5336959, g, 6)
        Assert.Equal(ParamAccessType.ReadOnly, Gesamtbreite(state).Access)
        ' The bottom corner of the last stone sits at offset 0; both gutter ends at elevation 0.
        AssertPoint(0, 0, state.Points(21))
        Assert.Equal(0, state.Points(15).Offset, 6)
        Assert.Equal(0, state.Points(0).Elevation, 6)
        Assert.Equal(0, state.Points(5).Elevation, 6)
        ' Curb 0.15 wide from 0.12 up to 0.18 down; base 0.2 below; bottom falls -0.025 over
        ' g + 0.15 + 0.1; back support at 0.12 - 0.11 and 0.12 - 0.11 - 0.03.
        AssertPoint(g, 0.12, state.Points(16))
        AssertPoint(g + 0.15, -0.18, state.Points(18))
        AssertPoint(0, -0.38, state.Points(22))
        AssertPoint(g + 0.25, -0.38 - 0.025 * (g + 0.25), state.Points(23))
        AssertPoint(g + 0.25, -0.02, state.Points(24))
        AssertPoint(g + 0.15, 0.01, state.Points(25))
        Assert.Equal({"OK_Pflastermulde", "Planung"}, state.Links(0).Codes)
        Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(21).Codes)
        Assert.Equal({"Pflastermulde"}, state.Shapes(0).Codes)
        Assert.Equal({"Bordstein"}, state.Shapes(5).Codes)
        Assert.Equal({"Unterbeton"}, state.Shapes(6).Codes)
        Assert.Equal(24, state.Shapes(6).Links.Length)
    End Sub

    <Fact>
    Public Sub LaysStonesOfTheirWidthOnTheArc()
        ' Two stones 0.1 wide meet at the arc bottom -0.03, each spanning sqrt(0.01 - 0.0009)
        ' across. Stone 2 tilts by 0.03 over 0.1, so its corner under the gutter end lies 0.03
        ' further in; the shift puts that corner at offset 0.
        Dim s As Double = Math.Sqrt(0.0091)
        Dim state = Corridor.Draw(New KombinationBordRechteckigMuldeRechteckpflaster(), "anzahlPflastersteine=2")
        Assert.Equal(17, state.Points.Count)
        Assert.Equal(20, state.Links.Count)
        Assert.Equal(4, state.Shapes.Count)
        AssertPoint(0.03 + 2 * s, 0, state.Points(0))
        AssertPoint(0.03 + s, -0.03, state.Points(1))
        AssertPoint(0.03, 0, state.Points(2))
        AssertPoint(0.06 + 2 * s, -s, state.Points(3))
        AssertPoint(0, -s, state.Points(6))
        AssertPoint(0.06 + 2 * s, 0.12, state.Points(7))
        Assert.Equal(0.06 + 2 * s, Gesamtbreite(state).Value, 6)

        ' With the defaults every stone top is 0.1 long and every stone 0.1 thick.
        state = Corridor.Draw(New KombinationBordRechteckigMuldeRechteckpflaster())
        For i = 1 To 5
            Assert.Equal(0.1, Distance(state.Points(i - 1), state.Points(i)), 5)
            Assert.Equal(0.1, Distance(state.Points(i), state.Points(2 * i + 5)), 5)
        Next
        Assert.InRange(state.Points(2).Elevation, -0.03, -0.02)
    End Sub

    <Fact>
    Public Sub DrawsDeepGutterAsParabolaAndMirrorsSideOne()
        ' Depth 0.3 over 0.5: -0.3 * (1 - ((x - 0.25) / 0.25)²) at steps of 0.1; the middle stone
        ' lies flat, so its corners are 0.1 straight below.
        Dim state = Corridor.Draw(New KombinationBordRechteckigMuldeRechteckpflaster(), "muldentiefe=0.3")
        Assert.Equal(0.1, state.Points(0).Offset - state.Points(1).Offset, 6)
        Assert.Equal(-0.192, state.Points(1).Elevation, 6)
        Assert.Equal(-0.288, state.Points(2).Elevation, 6)
        Assert.Equal(-0.288, state.Points(3).Elevation, 6)
        AssertPoint(state.Points(2).Offset, -0.388, state.Points(10))
        AssertPoint(state.Points(3).Offset, -0.388, state.Points(11))
        Assert.Equal(0, state.Points(15).Offset, 6)

        Dim mirrored = Corridor.Draw(New KombinationBordRechteckigMuldeRechteckpflaster(), "Side=1", "muldentiefe=0.3")
        Assert.Equal(state.Points.Count, mirrored.Points.Count)
        For i = 0 To state.Points.Count - 1
            AssertPoint(-state.Points(i).Offset, state.Points(i).Elevation, mirrored.Points(i))
        Next
        Assert.Equal(Gesamtbreite(state).Value, Gesamtbreite(mirrored).Value, 6)
    End Sub

    <Fact>
    Public Sub FallsBackOnCountAndLaysDepthZeroFlat()
        ' Fewer than two stones fall back to five, a negative count counts by its size.
        Dim state = Corridor.Draw(New KombinationBordRechteckigMuldeRechteckpflaster(), "anzahlPflastersteine=1")
        Assert.Equal(26, state.Points.Count)
        state = Corridor.Draw(New KombinationBordRechteckigMuldeRechteckpflaster(), "anzahlPflastersteine=-2")
        Assert.Equal(17, state.Points.Count)

        ' Depth 0 lays the five stones flat, 0.5 wide.
        state = Corridor.Draw(New KombinationBordRechteckigMuldeRechteckpflaster(), "muldentiefe=0")
        Assert.Equal(0.5, Gesamtbreite(state).Value, 6)
        AssertPoint(0.3, 0, state.Points(2))
    End Sub

    <Fact>
    Public Sub SlopesTheBaseBottomWithTheSuperelevationOfItsSide()
        Dim state = Corridor.Draw(New KombinationBordRechteckigMuldeRechteckpflaster(), "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        Dim x As Double = Gesamtbreite(state).Value + 0.25
        AssertPoint(x, -0.38 - 0.04 * x, state.Points(23))

        state = Corridor.Draw(New KombinationBordRechteckigMuldeRechteckpflaster(), "Side=1", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(-x, -0.38 + 0.06 * x, state.Points(23))
    End Sub

End Class
