Imports Xunit

Public Class BordsteinFaseTests

    <Fact>
    Public Sub DrawsChamferedStoneAndBedFromDefaults()
        Dim state = Corridor.Draw(New bordsteinFase())

        Assert.Equal(9, state.Points.Count)
        Assert.Equal(11, state.Links.Count)
        ' Top at auftrittshoehe 0.12; chamfer 0.03 wide and 0.12 high down to the origin.
        AssertPoint(0.03, 0.12, state.Points(0))
        AssertPoint(0, 0, state.Points(1))
        ' Stone 0.3 high and 0.15 wide, bed 0.2 below it.
        AssertPoint(0.15, -0.18, state.Points(3))
        AssertPoint(0, -0.38, state.Points(5))
        ' Bed bottom falls by -0.025 over bordbreite + breiteRueckenstuetze = 0.25.
        AssertPoint(0.25, -0.38625, state.Points(6))
        ' Back support: 0.12 - 0.11 - 0.03 and 0.12 - 0.11.
        AssertPoint(0.25, -0.02, state.Points(7))
        AssertPoint(0.15, 0.01, state.Points(8))
        ' l1 is the top, l2 (with the surface code) the chamfer.
        Assert.Empty(state.Links(0).Codes)
        Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(1).Codes)
        Assert.Equal(2, state.Shapes.Count)
        Assert.Equal({"Bordstein"}, state.Shapes(0).Codes)
        Assert.Equal(5, state.Shapes(0).Links.Length)
        Assert.Equal({"Unterbeton"}, state.Shapes(1).Codes)
        Assert.Equal(6, state.Shapes(1).Links.Length)
    End Sub

    <Fact>
    Public Sub MirrorsSideOneAndClampsSizesToTheStone()
        Dim state = Corridor.Draw(New bordsteinFase(), "Side=1", "bordhoehe=-0.4", "hoeheDerFase=0.5",
                                  "auftrittshoehe=0", "breiteFase=0.2", "versatzRueckenstuetze=0.3",
                                  "abtreppungRueckenstuetze=0.2")

        ' bordhoehe -0.4 is taken as 0.4, auftrittshoehe 0 as its default 0.12.
        AssertPoint(0, -0.28, state.Points(2))
        ' Chamfer height and width stay 1 mm inside the stone: 0.399 and 0.149.
        AssertPoint(-0.149, 0.12, state.Points(0))
        AssertPoint(0, -0.279, state.Points(1))
        ' abtreppung is limited by what versatz leaves of the stone: 0.4 - 0.3 - 0.001.
        AssertPoint(-0.25, -0.279, state.Points(7))
        AssertPoint(-0.15, -0.18, state.Points(8))
        AssertPoint(-0.25, -0.48625, state.Points(6))

        ' versatz above the stone height stays 1 mm inside it, and abtreppung shrinks to nothing.
        state = Corridor.Draw(New bordsteinFase(), "auftrittshoehe=0.5", "versatzRueckenstuetze=0.5")
        AssertPoint(0, -0.001, state.Points(2))
        AssertPoint(0.15, 0, state.Points(8))
        AssertPoint(0.25, 0, state.Points(7))
    End Sub

    <Fact>
    Public Sub CodesEachPointAndTheNineOpenLinks()
        Dim state = Corridor.Draw(New bordsteinFase(), "p1=A", "p2=B,C", "p9=D", "l1=E", "l5=F", "l6=G", "l9=H")

        Assert.Equal({"A"}, state.Points(0).Codes)
        Assert.Equal({"B", "C"}, state.Points(1).Codes)
        Assert.Equal({"D"}, state.Points(8).Codes)
        Assert.Equal({"E"}, state.Links(0).Codes)
        Assert.Equal({"F"}, state.Links(4).Codes)
        Assert.Equal({"G"}, state.Links(5).Codes)
        Assert.Equal({"H"}, state.Links(8).Codes)
        ' The two links that close the bed around the stone carry no code.
        Assert.Empty(state.Links(9).Codes)
        Assert.Empty(state.Links(10).Codes)
    End Sub

    <Fact>
    Public Sub TakesSuperelevationOfTheOuterLaneOnItsSide()
        Dim state = Corridor.Draw(New bordsteinFase(), "RightOutLane=-0.04")
        AssertPoint(0.25, -0.38625, state.Points(6))

        state = Corridor.Draw(New bordsteinFase(), "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(0.25, -0.39, state.Points(6))

        state = Corridor.Draw(New bordsteinFase(), "Side=1", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(-0.25, -0.365, state.Points(6))
    End Sub

End Class
