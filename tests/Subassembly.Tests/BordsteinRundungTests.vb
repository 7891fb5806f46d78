Imports Xunit

Public Class BordsteinRundungTests

    <Fact>
    Public Sub DrawsRoundedStoneAndBedFromDefaults()
        Dim state = Corridor.Draw(New bordsteinRundung())

        Assert.Equal(13, state.Points.Count)
        Assert.Equal(15, state.Links.Count)
        ' Arc of radius 0.03 about (0.03, 0) from the top at auftrittshoehe 0.03 to the front face.
        AssertPoint(0.03, 0.03, state.Points(0))
        ' 108 degrees: 0.03 + 0.03 * cos 108 = 0.02073, 0.03 * sin 108 = 0.02853.
        AssertPoint(0.0207295, 0.0285317, state.Points(1))
        ' 144 degrees: 0.03 - 0.03 * 0.80902, 0.03 * 0.58779.
        AssertPoint(0.0057295, 0.0176336, state.Points(3))
        AssertPoint(0, 0, state.Points(5))
        ' Stone 0.3 high and 0.15 wide, bed 0.2 below, falling -0.025 over 0.25.
        AssertPoint(0.15, -0.27, state.Points(7))
        AssertPoint(0, -0.47, state.Points(9))
        AssertPoint(0.25, -0.47625, state.Points(10))
        ' Back support: 0.03 - 0.09 - 0.03 and 0.03 - 0.09.
        AssertPoint(0.25, -0.09, state.Points(11))
        AssertPoint(0.15, -0.06, state.Points(12))
        ' l2 codes all five arc links, l1 the top.
        Assert.Empty(state.Links(0).Codes)
        For i = 1 To 5
            Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(i).Codes)
        Next
        Assert.Empty(state.Links(6).Codes)
        Assert.Equal(2, state.Shapes.Count)
        Assert.Equal({"Bordstein"}, state.Shapes(0).Codes)
        Assert.Equal(9, state.Shapes(0).Links.Length)
        Assert.Equal({"Unterbeton"}, state.Shapes(1).Codes)
        Assert.Equal(6, state.Shapes(1).Links.Length)
    End Sub

    <Fact>
    Public Sub MirrorsSideOneAndKeepsTheRadiusInsideTheStone()
        ' radius -0.5 becomes 0.5, then 0.199 inside bordbreite 0.2, then 0.099 inside bordhoehe 0.1;
        ' auftrittshoehe 0.2 becomes 0.099 and abtreppung 0.03 shrinks to 0.1 - 0.09 - 0.001.
        Dim state = Corridor.Draw(New bordsteinRundung(), "Side=1", "bordhoehe=0.1", "bordbreite=-0.2",
                                  "radius=-0.5", "auftrittshoehe=0.2", "versatzRueckenstuetze=0")

        AssertPoint(-0.099, 0.099, state.Points(0))
        AssertPoint(0, 0, state.Points(5))
        AssertPoint(0, -0.001, state.Points(6))
        AssertPoint(-0.2, -0.001, state.Points(7))
        AssertPoint(-0.3, -0.2085, state.Points(10))
        AssertPoint(-0.3, 0, state.Points(11))
        AssertPoint(-0.2, 0.009, state.Points(12))

        ' Within the height but wider than the stone, the radius stays 1 mm inside bordbreite.
        state = Corridor.Draw(New bordsteinRundung(), "bordbreite=0.05", "radius=0.08")
        AssertPoint(0.049, 0.03, state.Points(0))
        AssertPoint(0, -0.019, state.Points(5))
    End Sub

    <Fact>
    Public Sub CodesTheEndsOfTheArcAndTheStonePoints()
        Dim state = Corridor.Draw(New bordsteinRundung(), "p1=A", "p2=B", "p9=C", "l3=D", "l5=E", "l6=F", "l9=G")

        Assert.Equal({"A"}, state.Points(0).Codes)
        ' p2 goes to the arc's lower end; the inner arc points take no code.
        Assert.Equal({"B"}, state.Points(5).Codes)
        For i = 1 To 4
            Assert.Empty(state.Points(i).Codes)
        Next
        Assert.Equal({"C"}, state.Points(12).Codes)
        Assert.Equal({"D"}, state.Links(6).Codes)
        Assert.Equal({"E"}, state.Links(8).Codes)
        Assert.Equal({"F"}, state.Links(9).Codes)
        Assert.Equal({"G"}, state.Links(12).Codes)
        Assert.Empty(state.Links(13).Codes)
        Assert.Empty(state.Links(14).Codes)
    End Sub

    <Fact>
    Public Sub TakesSuperelevationOfTheOuterLaneOnItsSide()
        Dim state = Corridor.Draw(New bordsteinRundung(), "RightOutLane=-0.04")
        AssertPoint(0.25, -0.47625, state.Points(10))

        state = Corridor.Draw(New bordsteinRundung(), "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(0.25, -0.48, state.Points(10))

        state = Corridor.Draw(New bordsteinRundung(), "Side=1", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(-0.25, -0.455, state.Points(10))
    End Sub

End Class
