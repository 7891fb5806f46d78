Imports Xunit

Public Class KombinationBordFaseMuldeFormsteineTests

    <Fact>
    Public Sub DrawsThreeStonesCurbAndBaseFromDefaults()
        Dim state = Corridor.Draw(New KombinationBordFaseMuldeFormsteine())

        ' 2 * 3 + 11 points, 3 * 3 + 13 links, three stones, curb and base.
        Assert.Equal(17, state.Points.Count)
        Assert.Equal(22, state.Links.Count)
        Assert.Equal(5, state.Shapes.Count)
        ' Stones 0.12 high at both edges, 0.1 in between: tops 0, -0.02, -0.02, 0.
        AssertPoint(0, 0, state.Points(0))
        AssertPoint(0, -0.12, state.Points(1))
        AssertPoint(0.1, -0.02, state.Points(2))
        AssertPoint(0.2, -0.02, state.Points(4))
        AssertPoint(0.3, 0, state.Points(6))
        AssertPoint(0.3, -0.12, state.Points(7))
        ' Curb at the gutter's far edge: chamfer 0.12 high and 0.03 wide, curb 0.15 by 0.3.
        AssertPoint(0.3, 0, state.Points(8))
        AssertPoint(0.33, 0.12, state.Points(9))
        AssertPoint(0.45, -0.18, state.Points(11))
        ' Base 0.2 below the curb bottom, falling -0.025 over 0.55.
        AssertPoint(0, -0.38, state.Points(13))
        AssertPoint(0.55, -0.39375, state.Points(14))
        AssertPoint(0.55, -0.02, state.Points(15))
        AssertPoint(0.45, 0.01, state.Points(16))
        Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(11).Codes)
        Assert.Same(state.Points(9), state.Links(11).Points(1))
        Assert.Equal({"OK_Pflastermulde", "Planung"}, state.Links(0).Codes)
        Assert.Equal({"Pflastermulde"}, state.Shapes(0).Codes)
        Assert.Equal({"Bordstein"}, state.Shapes(3).Codes)
        Assert.Equal({"Unterbeton"}, state.Shapes(4).Codes)
        Assert.Equal(8, state.Shapes(4).Links.Length)
    End Sub

    <Fact>
    Public Sub PlacesPointsLinksAndShapesByTheStoneCount()
        Dim state = Corridor.Draw(New KombinationBordFaseMuldeFormsteine(), "Side=1", "anzahlPflastersteine=5", "p6=M", "l9=W")

        Assert.Equal(21, state.Points.Count)
        Assert.Equal(28, state.Links.Count)
        Assert.Equal(7, state.Shapes.Count)
        ' Outer stones 0.1, three inner stones 0.1: the gutter's far edge at 2N = 10.
        AssertPoint(-0.4, -0.02, state.Points(8))
        AssertPoint(-0.5, 0, state.Points(10))
        Assert.Equal({"M"}, state.Points(10).Codes)
        AssertPoint(-0.53, 0.12, state.Points(13))
        AssertPoint(-0.75, -0.38 - 0.025 * 0.75, state.Points(18))
        ' The far edge link 3N closes the last stone: top 4, left 3N - 1, bottom 9, right 3N.
        Assert.Equal({"W"}, state.Links(15).Codes)
        Dim lastStone = state.Shapes(4)
        Assert.Same(state.Links(4), lastStone.Links(0))
        Assert.Same(state.Links(14), lastStone.Links(1))
        Assert.Same(state.Links(9), lastStone.Links(2))
        Assert.Same(state.Links(15), lastStone.Links(3))
        ' The base starts with the curb bottom 3N + 5.
        Assert.Same(state.Links(20), state.Shapes(6).Links(0))
        Assert.Same(state.Links(20), state.Shapes(5).Links(4))
    End Sub

    <Fact>
    Public Sub ClampsCountsAndSizes()
        ' Fewer than three stones become three; a negative count is taken by its magnitude.
        Assert.Equal(17, Corridor.Draw(New KombinationBordFaseMuldeFormsteine(), "anzahlPflastersteine=1").Points.Count)
        Dim state = Corridor.Draw(New KombinationBordFaseMuldeFormsteine(), "anzahlPflastersteine=-4", "steinhoeheAussen=0.05", "steinbreiteInnen=-0.2", "hoeheDerFase=-0.5", "dickeUnterbeton=0")
        Assert.Equal(19, state.Points.Count)
        ' Outer stones never lower than the inner ones: both 0.1, so the tops stay at 0.
        AssertPoint(0.1, 0, state.Points(2))
        AssertPoint(0.3, -0.1, state.Points(5))
        AssertPoint(0.6, 0, state.Points(8))
        ' Chamfer height 0.001 below bordhoehe; base thickness 0 is 0.2.
        AssertPoint(0.6, 0.12 - 0.299, state.Points(10))
        AssertPoint(0, -0.38, state.Points(15))
    End Sub

    <Fact>
    Public Sub TakesSuperelevationOfItsSideForTheBase()
        Dim state = Corridor.Draw(New KombinationBordFaseMuldeFormsteine(), "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(0.55, -0.402, state.Points(14))

        state = Corridor.Draw(New KombinationBordFaseMuldeFormsteine(), "Side=1", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(-0.55, -0.347, state.Points(14))
    End Sub

End Class
