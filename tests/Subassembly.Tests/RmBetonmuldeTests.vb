Imports Autodesk.Civil.DatabaseServices
Imports Xunit

Public Class RmBetonmuldeTests

    <Fact>
    Public Sub DrawsCircularTroughAndBaseFromDefaults()
        Dim state = Corridor.Draw(New rmBetonmulde())

        Assert.Equal(14, state.Points.Count)
        Assert.Equal(16, state.Links.Count)
        ' Trough rims at muldenbreite - seitenbreite = 0.37 and seitenbreite = 0.03.
        AssertPoint(0.37, 0, state.Points(0))
        AssertPoint(0.03, 0, state.Points(7))
        AssertPoint(0, 0, state.Points(8))
        ' Gutter underside at -muldenhoehe, base 0.2 below it, its far corner 0.4 * -0.025 lower.
        AssertPoint(0.4, -0.15, state.Points(10))
        AssertPoint(0, -0.35, state.Points(12))
        AssertPoint(0.4, -0.36, state.Points(13))
        ' Half-span 0.17, depth 0.03: centre 0.17^2 / 0.06 - 0.015 = 7/15 above mid-width,
        ' radius 7/15 + 0.03; the arc is symmetric about mid-width 0.2.
        For index As Integer = 1 To 6
            Assert.Equal(7 / 15 + 0.03, Distance(0.2, 7 / 15, state.Points(index)), 4)
        Next
        Assert.Equal(0.4, state.Points(3).Offset + state.Points(4).Offset, 4)
        Assert.True(state.Points(3).Elevation > -0.03)
        Assert.Equal({"OK_Mulde", "Planung"}, state.Links(0).Codes)
        Assert.Equal({"OK_Mulde", "Planung"}, state.Links(8).Codes)
        Assert.Empty(state.Links(9).Codes)
        Assert.Equal(2, state.Shapes.Count)
        Assert.Equal({"Bordstein"}, state.Shapes(0).Codes)
        Assert.Equal(12, state.Shapes(0).Links.Length)
        Assert.Equal({"Unterbeton"}, state.Shapes(1).Codes)
        Assert.Equal(4, state.Shapes(1).Links.Length)
    End Sub

    <Fact>
    Public Sub ChoosesFlatCircularOrParabolicTroughByDepth()
        ' Depth 0: flat, the span 0.34 in seven equal steps.
        Dim state = Corridor.Draw(New rmBetonmulde(), "muldentiefe=0")
        AssertPoint(0.37 - 0.34 / 7, 0, state.Points(1))
        AssertPoint(0.37 - 6 * 0.34 / 7, 0, state.Points(6))

        ' Depth equal to the half-span 0.125: still a circle, a semicircle of radius 0.125.
        state = Corridor.Draw(New rmBetonmulde(), "muldentiefe=0.125", "muldenbreite=0.5", "seitenbreite=0.125")
        For index As Integer = 1 To 6
            Assert.Equal(0.125, Distance(0.25, 0, state.Points(index)), 4)
        Next

        ' Deeper than the half-span: parabola 4 * 0.1 * (x - 0.15)(x - 0.25) / 0.1^2 in
        ' steps of 0.1 / 7; point 3 at x = 0.25 - 3/70.
        state = Corridor.Draw(New rmBetonmulde(), "muldentiefe=0.1", "seitenbreite=0.15")
        AssertPoint(0.25, 0, state.Points(0))
        AssertPoint(0.25 - 3 / 70, 40 * (4 / 70) * (-3 / 70), state.Points(3))
        AssertPoint(0.15, 0, state.Points(7))

        ' Mirrored, the parabola keeps its shape.
        state = Corridor.Draw(New rmBetonmulde(), "Side=1", "muldentiefe=0.1", "seitenbreite=0.15")
        AssertPoint(-(0.25 - 3 / 70), 40 * (4 / 70) * (-3 / 70), state.Points(3))
    End Sub

    <Fact>
    Public Sub ClampsSizesToABuildableGutter()
        ' Negative sizes turn positive, the depth stops 1 mm short of the height 0.2, the width
        ' grows to the height and seitenbreite 0 takes its default 0.03.
        Dim state = Corridor.Draw(New rmBetonmulde(), "muldenhoehe=-0.2", "muldentiefe=0.5", "muldenbreite=0.1", "seitenbreite=0", "dickeUnterbeton=-0.3")
        AssertPoint(0.17, 0, state.Points(0))
        AssertPoint(0.2, -0.2, state.Points(10))
        AssertPoint(0.2, -0.505, state.Points(13))
        ' Depth 0.199 exceeds the half-span 0.07: parabola, point 3 at x = 0.11.
        AssertPoint(0.11, 4 * 0.199 * 0.08 * -0.06 / 0.14 ^ 2, state.Points(3))

        ' Zero height and width take their defaults; seitenbreite stops 1 mm short of half the width.
        state = Corridor.Draw(New rmBetonmulde(), "muldenhoehe=0", "muldenbreite=0", "seitenbreite=0.3")
        AssertPoint(0.201, 0, state.Points(0))
        AssertPoint(0.199, 0, state.Points(7))
        AssertPoint(0.4, -0.15, state.Points(10))
    End Sub

    <Fact>
    Public Sub MirrorsSideOneAndCodesGivenPointsAndLinks()
        Dim state = Corridor.Draw(New rmBetonmulde(), "Side=1", "p1=A", "p6=B", "l2=U", "l4=W", "l5=X", "l7=Z")

        AssertPoint(-0.37, 0, state.Points(0))
        AssertPoint(-0.4, -0.36, state.Points(13))
        ' p1..p6 go to points 8..13, l2..l4 to the gutter's sides and underside, l5..l7 to the base.
        Assert.Equal({"A"}, state.Points(8).Codes)
        Assert.Equal({"B"}, state.Points(13).Codes)
        Assert.Empty(state.Points(0).Codes)
        Assert.Equal({"U"}, state.Links(9).Codes)
        Assert.Equal({"W"}, state.Links(11).Codes)
        Assert.Equal({"X"}, state.Links(12).Codes)
        Assert.Equal({"Z"}, state.Links(14).Codes)
        Assert.Empty(state.Links(15).Codes)
    End Sub

    <Fact>
    Public Sub TakesSuperelevationOfTheOuterLaneOnItsSide()
        Dim state = Corridor.Draw(New rmBetonmulde(), "RightOutLane=-0.04")
        AssertPoint(0.4, -0.36, state.Points(13))

        state = Corridor.Draw(New rmBetonmulde(), "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(0.4, -0.366, state.Points(13))

        state = Corridor.Draw(New rmBetonmulde(), "Side=1", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(-0.4, -0.326, state.Points(13))
    End Sub

End Class
