Imports Xunit

Public Class BordsteinRechteckigTests

    <Fact>
    Public Sub DrawsStoneAndBedFromDefaults()
        Dim state = Corridor.Draw(New bordsteinRechteckig())

        Assert.Equal(8, state.Points.Count)
        Assert.Equal(10, state.Links.Count)
        ' Top at auftrittshoehe 0.03, stone 0.25 high and 0.1 wide, bed 0.2 below it.
        AssertPoint(0, 0.03, state.Points(0))
        AssertPoint(0.1, -0.22, state.Points(2))
        AssertPoint(0, -0.42, state.Points(4))
        ' Bed bottom falls by -0.025 over bordbreite + breiteRueckenstuetze = 0.2.
        AssertPoint(0.2, -0.425, state.Points(5))
        ' Back support: 0.03 - 0.09 - 0.03 and 0.03 - 0.09.
        AssertPoint(0.2, -0.09, state.Points(6))
        AssertPoint(0.1, -0.06, state.Points(7))
        Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(0).Codes)
        Assert.Empty(state.Points(0).Codes)
        Assert.Equal(2, state.Shapes.Count)
        Assert.Equal({"Bordstein"}, state.Shapes(0).Codes)
        Assert.Equal(4, state.Shapes(0).Links.Length)
        Assert.Equal({"Unterbeton"}, state.Shapes(1).Codes)
        Assert.Equal(6, state.Shapes(1).Links.Length)
    End Sub

    <Fact>
    Public Sub MirrorsSideOneAndCodesGivenPoints()
        Dim state = Corridor.Draw(New bordsteinRechteckig(), "Side=1", "bordhoehe=0", "p3=A,B")

        ' bordhoehe 0 falls back to its default 0.25.
        AssertPoint(-0.1, -0.22, state.Points(2))
        AssertPoint(-0.2, -0.425, state.Points(5))
        Assert.Equal({"A", "B"}, state.Points(2).Codes)
    End Sub

    <Fact>
    Public Sub TakesSuperelevationOfTheOuterLaneOnItsSide()
        ' Without the flag the entered slope stays, whatever the alignment holds.
        Dim state = Corridor.Draw(New bordsteinRechteckig(), "RightOutLane=-0.04")
        AssertPoint(0.2, -0.425, state.Points(5))

        state = Corridor.Draw(New bordsteinRechteckig(), "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(0.2, -0.428, state.Points(5))

        state = Corridor.Draw(New bordsteinRechteckig(), "Side=1", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(-0.2, -0.408, state.Points(5))

        ' With the flag but no slope on the alignment, the entered slope stays.
        state = Corridor.Draw(New bordsteinRechteckig(), "ueberhoehungsneigungVerwenden=1", "vorgabequerneigung=-0.05")
        AssertPoint(0.2, -0.43, state.Points(5))
    End Sub

End Class
