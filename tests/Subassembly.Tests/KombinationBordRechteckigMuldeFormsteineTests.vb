Imports Xunit

Public Class KombinationBordRechteckigMuldeFormsteineTests

    <Fact>
    Public Sub DrawsThreeStonesCurbAndBaseFromDefaults()
        Dim state = Corridor.Draw(New KombinationBordRechteckigMuldeFormsteine())

        Assert.Equal(16, state.Points.Count)
        Assert.Equal(21, state.Links.Count)
        Assert.Equal(5, state.Shapes.Count)
        ' Outer stones 0.12 high, the inner one 0.1 with its top at -0.12 + 0.1; each 0.1 wide.
        AssertPoint(0, 0, state.Points(0))
        AssertPoint(0, -0.12, state.Points(1))
        AssertPoint(0.1, -0.02, state.Points(2))
        AssertPoint(0.2, -0.02, state.Points(4))
        AssertPoint(0.3, 0, state.Points(6))
        AssertPoint(0.3, -0.12, state.Points(7))
        ' Curb 0.15 wide from 0.12 up to 0.18 down; base 0.2 below, falling -0.025 over 0.55.
        AssertPoint(0.3, 0.12, state.Points(8))
        AssertPoint(0.45, -0.18, state.Points(10))
        AssertPoint(0, -0.38, state.Points(12))
        AssertPoint(0.55, -0.39375, state.Points(13))
        AssertPoint(0.55, -0.02, state.Points(14))
        AssertPoint(0.45, 0.01, state.Points(15))
        Assert.Equal({"OK_Pflastermulde", "Planung"}, state.Links(0).Codes)
        Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(11).Codes)
        Assert.Equal({"Pflastermulde"}, state.Shapes(0).Codes)
        Assert.Equal(4, state.Shapes(0).Links.Length)
        Assert.Equal({"Bordstein"}, state.Shapes(3).Codes)
        Assert.Equal({"Unterbeton"}, state.Shapes(4).Codes)
        Assert.Equal(8, state.Shapes(4).Links.Length)
    End Sub

    <Fact>
    Public Sub IndexesPointsLinksAndShapesByTheStoneCount()
        ' Five stones: 2n + 10 points, 3n + 12 links, n + 2 shapes; three inner stones of 0.08.
        Dim state = Corridor.Draw(New KombinationBordRechteckigMuldeFormsteine(), "anzahlPflastersteine=5", "steinbreiteInnen=0.08")
        Assert.Equal(20, state.Points.Count)
        Assert.Equal(27, state.Links.Count)
        Assert.Equal(7, state.Shapes.Count)
        AssertPoint(0.34, -0.02, state.Points(8))
        AssertPoint(0.44, 0, state.Points(10))
        AssertPoint(0.44, 0.12, state.Points(12))
        AssertPoint(0.69, -0.38 - 0.025 * 0.69, state.Points(17))
        ' The last stone is closed by the corners 8, 9, 10 and 11.
        Dim corners = state.Shapes(4).Links.SelectMany(Function(l) l.Points).Select(Function(p) p.Index).Distinct().OrderBy(Function(i) i)
        Assert.Equal({8, 9, 10, 11}, corners)
        Assert.Equal(8, state.Shapes(6).Links.Length)

        ' Fewer than three stones become three; a negative count counts by its size.
        state = Corridor.Draw(New KombinationBordRechteckigMuldeFormsteine(), "anzahlPflastersteine=1")
        Assert.Equal(16, state.Points.Count)
        state = Corridor.Draw(New KombinationBordRechteckigMuldeFormsteine(), "anzahlPflastersteine=-4")
        Assert.Equal(18, state.Points.Count)
        AssertPoint(0.4, 0, state.Points(8))
    End Sub

    <Fact>
    Public Sub ClampsHeightsAgainstTheCurb()
        ' The outer stones are never lower than the inner one: 0.15 both, inner top at 0.
        ' bordhoehe 0 falls back to 0.3; auftrittshoehe -0.4 counts as 0.4 and is cut to 0.299;
        ' the step 0.5 is cut to 0.3 - 0.11 - 0.001 = 0.189.
        Dim state = Corridor.Draw(New KombinationBordRechteckigMuldeFormsteine(), "steinhoeheMittig=0.15", "bordhoehe=0",
                                  "auftrittshoehe=-0.4", "abtreppungRueckenstuetze=0.5")
        AssertPoint(0, -0.15, state.Points(1))
        AssertPoint(0.1, 0, state.Points(2))
        AssertPoint(0.3, 0.299, state.Points(8))
        AssertPoint(0.45, -0.001, state.Points(10))
        AssertPoint(0.55, 0, state.Points(14))
        AssertPoint(0.45, 0.189, state.Points(15))
    End Sub

    <Fact>
    Public Sub MirrorsSideOneAndTakesTheSuperelevationOfItsSide()
        Dim state = Corridor.Draw(New KombinationBordRechteckigMuldeFormsteine(), "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(0.55, -0.38 - 0.04 * 0.55, state.Points(13))

        state = Corridor.Draw(New KombinationBordRechteckigMuldeFormsteine(), "Side=1", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(-0.1, -0.02, state.Points(2))
        AssertPoint(-0.45, 0.12, state.Points(9))
        AssertPoint(-0.55, -0.38 + 0.06 * 0.55, state.Points(13))
    End Sub

End Class
