Imports Autodesk.Civil.DatabaseServices
Imports Xunit

Public Class RmPflastermuldeFormsteineTests

    <Fact>
    Public Sub DrawsThreeStonesOnABedFromDefaults()
        Dim state = Corridor.Draw(New rmPflastermuldeFormsteine())

        Assert.Equal(10, state.Points.Count)
        Assert.Equal(14, state.Links.Count)
        ' Stones 0.1 wide on a common bottom at -0.12; inner tops 0.1 above it, outer rims at 0.
        AssertPoint(0, 0, state.Points(0))
        AssertPoint(0, -0.12, state.Points(1))
        AssertPoint(0.1, -0.02, state.Points(2))
        AssertPoint(0.2, -0.02, state.Points(4))
        AssertPoint(0.3, 0, state.Points(6))
        AssertPoint(0.3, -0.12, state.Points(7))
        ' Bed 0.2 thick, its far corner 0.3 * -0.025 lower.
        AssertPoint(0, -0.32, state.Points(8))
        AssertPoint(0.3, -0.3275, state.Points(9))
        Assert.Equal({"OK_Pflastermulde", "Planung"}, state.Links(0).Codes)
        Assert.Same(state.Points(2), state.Links(0).Points(0))
        Assert.Equal(4, state.Shapes.Count)
        Assert.Equal({"Bordstein"}, state.Shapes(0).Codes)
        ' First stone: its top, the outer edge, its bottom, the first joint.
        Assert.Equal({0, 6, 3, 7}, LinkIndices(state.Shapes(0)))
        Assert.Equal({"Unterbeton"}, state.Shapes(3).Codes)
        Assert.Equal({10, 11, 12, 13}, LinkIndices(state.Shapes(3)))
    End Sub

    <Fact>
    Public Sub DrawsEachCountAndClampsIt()
        ' Four stones mirrored: 2n + 4 points, 3n + 5 links; the last stone closes on the far edge.
        Dim state = Corridor.Draw(New rmPflastermuldeFormsteine(), "Side=1", "anzahlPflastersteine=4")
        Assert.Equal(12, state.Points.Count)
        Assert.Equal(17, state.Links.Count)
        Assert.Equal(5, state.Shapes.Count)
        AssertPoint(-0.3, -0.02, state.Points(6))
        AssertPoint(-0.4, 0, state.Points(8))
        AssertPoint(-0.4, -0.33, state.Points(11))
        Assert.Equal({3, 11, 7, 12}, LinkIndices(state.Shapes(3)))
        Assert.Equal({13, 14, 15, 16}, LinkIndices(state.Shapes(4)))

        ' Two stones: only the two outer ones, no inner stone.
        state = Corridor.Draw(New rmPflastermuldeFormsteine(), "anzahlPflastersteine=2")
        Assert.Equal(8, state.Points.Count)
        Assert.Equal(11, state.Links.Count)
        AssertPoint(0.1, -0.02, state.Points(2))
        AssertPoint(0.2, 0, state.Points(4))

        ' A count below 2 falls back to 3; a negative count takes its absolute value.
        state = Corridor.Draw(New rmPflastermuldeFormsteine(), "anzahlPflastersteine=1")
        Assert.Equal(10, state.Points.Count)
        state = Corridor.Draw(New rmPflastermuldeFormsteine(), "anzahlPflastersteine=-4")
        Assert.Equal(12, state.Points.Count)
    End Sub

    <Fact>
    Public Sub ReplacesZeroAndNegativeSizes()
        ' 0 takes the default, a negative size its absolute value.
        Dim state = Corridor.Draw(New rmPflastermuldeFormsteine(), "steinhoeheMittig=-0.08", "steinhoeheAussen=0", "steinbreiteAussen=-0.12", "steinbreiteInnen=0", "dickeUnterbeton=-0.25")
        AssertPoint(0.12, -0.04, state.Points(2))
        AssertPoint(0.22, -0.04, state.Points(4))
        AssertPoint(0.34, 0, state.Points(6))
        AssertPoint(0.34, -0.12 - 0.25 - 0.025 * 0.34, state.Points(9))

        ' The outer height rises to a larger middle height, so the trough is flat.
        state = Corridor.Draw(New rmPflastermuldeFormsteine(), "steinhoeheMittig=0.15")
        AssertPoint(0.1, 0, state.Points(2))
        AssertPoint(0.1, -0.15, state.Points(3))
    End Sub

    <Fact>
    Public Sub CodesGivenPointsAndLinks()
        Dim state = Corridor.Draw(New rmPflastermuldeFormsteine(), "p1=A", "p2=B", "p3=C", "p4=D", "p5=E", "p6=F", "l2=U", "l3=V", "l4=W", "l5=X", "l6=Y", "l7=Z")

        Assert.Equal({"A"}, state.Points(0).Codes)
        Assert.Equal({"B"}, state.Points(1).Codes)
        ' p4 on the far top, p3 on the far bottom.
        Assert.Equal({"D"}, state.Points(6).Codes)
        Assert.Equal({"C"}, state.Points(7).Codes)
        Assert.Equal({"E"}, state.Points(8).Codes)
        Assert.Equal({"F"}, state.Points(9).Codes)
        Assert.Empty(state.Points(2).Codes)
        ' l3 on every stone bottom, l2 on the outer edge, joints uncoded, l4..l7 far edge and bed.
        Assert.Equal({"V"}, state.Links(3).Codes)
        Assert.Equal({"V"}, state.Links(5).Codes)
        Assert.Equal({"U"}, state.Links(6).Codes)
        Assert.Empty(state.Links(7).Codes)
        Assert.Equal({"W"}, state.Links(9).Codes)
        Assert.Equal({"X"}, state.Links(10).Codes)
        Assert.Equal({"Y"}, state.Links(11).Codes)
        Assert.Equal({"Z"}, state.Links(12).Codes)
        Assert.Empty(state.Links(13).Codes)
    End Sub

    <Fact>
    Public Sub TakesSuperelevationOfTheOuterLaneOnItsSide()
        Dim state = Corridor.Draw(New rmPflastermuldeFormsteine(), "RightOutLane=-0.04")
        AssertPoint(0.3, -0.3275, state.Points(9))

        state = Corridor.Draw(New rmPflastermuldeFormsteine(), "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(0.3, -0.332, state.Points(9))

        state = Corridor.Draw(New rmPflastermuldeFormsteine(), "Side=1", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(-0.3, -0.302, state.Points(9))
    End Sub

End Class
