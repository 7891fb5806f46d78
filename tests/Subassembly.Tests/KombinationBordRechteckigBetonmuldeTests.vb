Imports Xunit

Public Class KombinationBordRechteckigBetonmuldeTests

    <Fact>
    Public Sub DrawsArcTroughCurbAndBaseFromDefaults()
        Dim state = Corridor.Draw(New KombinationBordRechteckigBetonmulde())

        Assert.Equal(20, state.Points.Count)
        Assert.Equal(22, state.Links.Count)
        Assert.Equal(3, state.Shapes.Count)
        ' Trough 0.4 wide with rims of 0.03 and 0.15 high; curb 0.15 wide, 0.12 up and 0.3 high.
        AssertPoint(0.37, 0, state.Points(0))
        AssertPoint(0.03, 0, state.Points(7))
        AssertPoint(0.4, -0.15, state.Points(10))
        AssertPoint(0.4, 0.12, state.Points(12))
        AssertPoint(0.55, -0.18, state.Points(14))
        ' Base 0.2 under the curb bottom, falling by -0.025 over 0.4 + 0.15 + 0.1; back support
        ' at 0.12 - 0.11 and 0.12 - 0.11 - 0.03.
        AssertPoint(0, -0.38, state.Points(16))
        AssertPoint(0.65, -0.39625, state.Points(17))
        AssertPoint(0.65, -0.02, state.Points(18))
        AssertPoint(0.55, 0.01, state.Points(19))
        ' The bottom points lie on the circle through both rims with sagitta 0.03: half chord
        ' 0.17, centre 0.17² / 0.06 - 0.015 above the rims, radius centre + 0.03.
        Dim centre As Double = 0.0289 / 0.06 - 0.015
        For i = 1 To 6
            Dim p = state.Points(i)
            Assert.Equal(centre + 0.03, Distance(0.2, centre, p), 6)
            Assert.InRange(p.Elevation, -0.03, 0)
        Next
        Assert.Equal({"OK_Fertigteilmulde", "Planung"}, state.Links(0).Codes)
        Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(13).Codes)
        Assert.Equal({"Fertigteilmulde"}, state.Shapes(0).Codes)
        Assert.Equal(12, state.Shapes(0).Links.Length)
        Assert.Equal({"Bordstein"}, state.Shapes(1).Codes)
        Assert.Equal({"Unterbeton"}, state.Shapes(2).Codes)
        Assert.Equal(8, state.Shapes(2).Links.Length)
    End Sub

    <Fact>
    Public Sub ChoosesFlatCollapsedOrParabolicTroughBottom()
        ' Depth 0 draws a flat bottom in seven equal steps of 0.34 / 7.
        Dim state = Corridor.Draw(New KombinationBordRechteckigBetonmulde(), "muldentiefe=0")
        AssertPoint(0.37 - 0.34 / 7, 0, state.Points(1))
        AssertPoint(0.37 - 6 * 0.34 / 7, 0, state.Points(6))

        ' Rims wider than half the trough are cut to 0.2: all bottom points meet in the middle,
        ' and the links stay as many.
        state = Corridor.Draw(New KombinationBordRechteckigBetonmulde(), "seitenbreite=0.5")
        For i = 0 To 7
            AssertPoint(0.2, 0, state.Points(i))
        Next
        Assert.Equal(22, state.Links.Count)

        ' Depth 0.2 is more than the half bottom width 0.17: a parabola
        ' -0.2 * (1 - ((offset - 0.2) / 0.17)²), at offsets 0.2 + 5/7 * 0.17 and 0.2 + 1/7 * 0.17.
        state = Corridor.Draw(New KombinationBordRechteckigBetonmulde(), "muldentiefe=0.2", "muldenhoehe=0.3")
        AssertPoint(0.37 - 0.34 / 7, -0.2 * 24 / 49, state.Points(1))
        AssertPoint(0.37 - 3 * 0.34 / 7, -0.2 * 48 / 49, state.Points(3))
        AssertPoint(0, -0.3, state.Points(9))

        ' Mirrored, the parabola keeps its shape.
        state = Corridor.Draw(New KombinationBordRechteckigBetonmulde(), "Side=1", "muldentiefe=0.2", "muldenhoehe=0.3")
        AssertPoint(-0.37 + 0.34 / 7, -0.2 * 24 / 49, state.Points(1))
        AssertPoint(-0.65, -0.39625, state.Points(17))
    End Sub

    <Fact>
    Public Sub ClampsSizesAgainstTheCurb()
        ' bordhoehe -0.4 and dickeUnterbeton -0.2 count by their size; auftrittshoehe and versatz
        ' 0.5 are cut to 0.399, the step to 0.4 - 0.399 - 0.001 = 0, muldenhoehe 0.9 to
        ' 0.4 + 0.2 - 0.399 - 0.001 = 0.2, and the trough 0.1 is widened to its height 0.2.
        Dim state = Corridor.Draw(New KombinationBordRechteckigBetonmulde(), "bordhoehe=-0.4", "auftrittshoehe=0.5",
                                  "versatzRueckenstuetze=0.5", "muldenhoehe=0.9", "muldenbreite=0.1", "dickeUnterbeton=-0.2")
        AssertPoint(0.2, -0.2, state.Points(10))
        AssertPoint(0.2, 0.399, state.Points(12))
        AssertPoint(0.35, -0.001, state.Points(14))
        AssertPoint(0, -0.201, state.Points(16))
        AssertPoint(0.45, 0, state.Points(18))
        AssertPoint(0.35, 0, state.Points(19))
    End Sub

    <Fact>
    Public Sub SlopesTheBaseBottomWithTheSuperelevationOfItsSide()
        Dim state = Corridor.Draw(New KombinationBordRechteckigBetonmulde(), "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(0.65, -0.38 - 0.04 * 0.65, state.Points(17))

        state = Corridor.Draw(New KombinationBordRechteckigBetonmulde(), "Side=1", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(-0.65, -0.38 + 0.06 * 0.65, state.Points(17))
    End Sub

End Class
