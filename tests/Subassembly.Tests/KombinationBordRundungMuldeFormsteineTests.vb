Imports Xunit

''' <summary>
''' Checks the paved-stone gutter with its rounded curb and sloped base by drawing it through
''' Corridor.Draw, with default parameters or "name=value" overrides. Each fact compares chosen
''' points, link and shape counts, and codes against worked values. Indices follow drawing order:
''' stones first, then curb, then base. A change in stone count therefore moves every later index.
''' </summary>
Public Class KombinationBordRundungMuldeFormsteineTests

    <Fact>
    Public Sub DrawsStonesCurbAndBaseFromDefaults()
        Dim state = Corridor.Draw(New KombinationBordRundungMuldeFormsteine())

        ' Three stones: 2n + 15 points, 3n + 17 links, n + 2 shapes.
        Assert.Equal(21, state.Points.Count)
        Assert.Equal(26, state.Links.Count)
        ' Outer stones 0.12 high at the edges, joints 0.1 above the bottom at -0.12.
        AssertPoint(0, -0.12, state.Points(1))
        AssertPoint(0.1, -0.02, state.Points(2))
        AssertPoint(0.3, 0, state.Points(6))
        ' Curb face at 0.3, rounding about (0.33, 0): first step at 162 degrees.
        AssertPoint(0.3, 0, state.Points(8))
        ' The first rounding step traces to 0.33 + 0.03 * cos 162° = 0.301468 and 0.03 * sin 162°
        ' = 0.009271.
        AssertPoint(0.301468, 0.009271, state.Points(9))
        AssertPoint(0.33, 0.03, state.Points(13))
        AssertPoint(0.45, -0.27, state.Points(15))
        ' Base 0.2 below the curb, falling -0.025 over 0.55; back support -0.11 / -0.08.
        AssertPoint(0, -0.47, state.Points(17))
        ' The base end lies 0.025 * 0.55 = 0.01375 below -0.47.
        AssertPoint(0.55, -0.48375, state.Points(18))
        AssertPoint(0.55, -0.11, state.Points(19))
        AssertPoint(0.45, -0.08, state.Points(20))
        Assert.Equal({"OK_Pflastermulde", "Planung"}, state.Links(0).Codes)
        Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(11).Codes)
        Assert.Empty(state.Links(16).Codes)
        Assert.Equal(5, state.Shapes.Count)
        Assert.Equal({"Pflastermulde"}, state.Shapes(2).Codes)
        Assert.Equal(4, state.Shapes(2).Links.Length)
        Assert.Equal({"Bordstein"}, state.Shapes(3).Codes)
        Assert.Equal(9, state.Shapes(3).Links.Length)
        Assert.Equal({"Unterbeton"}, state.Shapes(4).Codes)
        Assert.Equal(8, state.Shapes(4).Links.Length)
    End Sub

    <Fact>
    Public Sub LaysOutAnyCountOfAtLeastThreeStones()
        ' Five stones: 0.1 + 3 * 0.08 + 0.1 = 0.44 wide, everything after moves along.
        Dim state = Corridor.Draw(New KombinationBordRundungMuldeFormsteine(), "anzahlPflastersteine=5", "steinbreiteInnen=0.08")
        ' With n = 5 the counts are 2 * 5 + 15 = 25 points, 3 * 5 + 17 = 32 links and 5 + 2 = 7
        ' shapes.
        Assert.Equal(25, state.Points.Count)
        Assert.Equal(32, state.Links.Count)
        Assert.Equal(7, state.Shapes.Count)
        AssertPoint(0.34, -0.02, state.Points(8))
        AssertPoint(0.44, 0, state.Points(10))
        AssertPoint(0.59, 0.03, state.Points(18))
        ' The base end sits at the stone width 0.44, plus the curb 0.15, plus the 0.1 back
        ' support: 0.69.
        AssertPoint(0.69, -0.47 - 0.025 * 0.69, state.Points(22))
        ' The last stone closes on link 3n, its outer edge.
        Dim lastStone = state.Shapes(4)
        ' Shape 4 is the fifth stone, and its fourth link is link 3 * 5 = 15.
        Assert.Same(state.Links(15), lastStone.Links(3))
        Assert.Same(state.Points(10), state.Links(15).Points(0))
        Assert.Same(state.Points(11), state.Links(15).Points(1))

        ' Fewer than three stones become three.
        state = Corridor.Draw(New KombinationBordRundungMuldeFormsteine(), "anzahlPflastersteine=1")
        ' The count of 1 is raised to 3, which gives back the default 21 points.
        Assert.Equal(21, state.Points.Count)
    End Sub

    <Fact>
    Public Sub ClampsCountHeightsAndRadius()
        ' -4 stones -> 4; outer height 0.05 below the middle 0.1 -> 0.1, so the joints are
        ' flush; bordbreite -0.2 -> 0.2 and radius 0.5 -> 0.199.
        Dim state = Corridor.Draw(New KombinationBordRundungMuldeFormsteine(), "anzahlPflastersteine=-4",
                                  "steinhoeheAussen=0.05", "bordbreite=-0.2", "radius=0.5")
        ' A count of -4 becomes 4 stones, so the points number 2 * 4 + 15 = 23.
        Assert.Equal(23, state.Points.Count)
        AssertPoint(0.1, 0, state.Points(2))
        AssertPoint(0.4, -0.1, state.Points(9))
        ' The rounding starts one clamped radius below the curb top: 0.03 - 0.199 = -0.169.
        AssertPoint(0.4, -0.169, state.Points(10))
        AssertPoint(0.599, 0.03, state.Points(15))
        AssertPoint(0.6, 0.03, state.Points(16))
    End Sub

    <Fact>
    Public Sub MirrorsSideOneWithItsSuperelevation()
        Dim state = Corridor.Draw(New KombinationBordRundungMuldeFormsteine(), "Side=1", "ueberhoehungsneigungVerwenden=1",
                                  "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(-0.1, -0.02, state.Points(2))
        AssertPoint(-0.301468, 0.009271, state.Points(9))
        ' Side 1 takes LeftOutLane 0.06, which raises the mirrored base end to -0.47 + 0.033.
        AssertPoint(-0.55, -0.47 + 0.06 * 0.55, state.Points(18))
    End Sub

End Class
