Imports Xunit

Public Class KombinationBordFaseBetonmuldeTests

    <Fact>
    Public Sub DrawsGutterCurbAndBaseFromDefaults()
        Dim state = Corridor.Draw(New KombinationBordFaseBetonmulde())

        Assert.Equal(21, state.Points.Count)
        Assert.Equal(23, state.Links.Count)
        Assert.Equal(3, state.Shapes.Count)
        ' Gutter 0.4 wide with 0.03 edge strips, 0.15 high.
        AssertPoint(0.37, 0, state.Points(0))
        AssertPoint(0.03, 0, state.Points(7))
        AssertPoint(0, -0.15, state.Points(9))
        AssertPoint(0.4, -0.15, state.Points(10))
        ' Chamfer from 0.12 - 0.12 at the gutter edge up to auftrittshoehe 0.12, 0.03 further out.
        AssertPoint(0.4, 0, state.Points(12))
        AssertPoint(0.43, 0.12, state.Points(13))
        AssertPoint(0.55, -0.18, state.Points(15))
        ' Base 0.2 below the curb bottom, falling -0.025 over 0.65; support 0.12 - 0.11 - 0.03.
        AssertPoint(0, -0.38, state.Points(17))
        AssertPoint(0.65, -0.39625, state.Points(18))
        AssertPoint(0.65, -0.02, state.Points(19))
        AssertPoint(0.55, 0.01, state.Points(20))
        ' l2 codes the chamfer, l6 the gutter top.
        Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(13).Codes)
        Assert.Same(state.Points(12), state.Links(13).Points(0))
        Assert.Equal({"OK_Fertigteilmulde", "Planung"}, state.Links(0).Codes)
        Assert.Equal({"Fertigteilmulde"}, state.Shapes(0).Codes)
        Assert.Equal(12, state.Shapes(0).Links.Length)
        Assert.Equal({"Bordstein"}, state.Shapes(1).Codes)
        Assert.Equal({"Unterbeton"}, state.Shapes(2).Codes)
        Assert.Equal(8, state.Shapes(2).Links.Length)
    End Sub

    <Fact>
    Public Sub ChoosesArcFlatParabolaOrNoDip()
        ' Depth 0.03 within half the dip width 0.34: arc through both edges with centre
        ' (0.2, 0.17² / 0.06 - 0.015) and radius centre height + 0.03.
        Dim state = Corridor.Draw(New KombinationBordFaseBetonmulde())
        Dim my As Double = 0.17 ^ 2 / 0.06 - 0.015
        For i As Integer = 1 To 6
            Dim p = state.Points(i)
            Assert.Equal(my + 0.03, Distance(0.2, my, p), 6)
            Assert.True(p.Elevation < 0)
        Next
        Assert.Equal(state.Points(3).Elevation, state.Points(4).Elevation, 9)

        ' Depth 0: seven level steps of 0.34 / 7.
        state = Corridor.Draw(New KombinationBordFaseBetonmulde(), "muldentiefe=0")
        AssertPoint(0.37 - 0.34 / 7, 0, state.Points(1))

        ' Depth 0.12 over a dip 0.16 wide: parabola, 4 * d * (6/7 * 0.16) * (-1/7 * 0.16) / 0.16².
        state = Corridor.Draw(New KombinationBordFaseBetonmulde(), "Side=1", "muldentiefe=0.12", "muldenbreite=0.2", "seitenbreite=0.02")
        AssertPoint(-(0.18 - 0.16 / 7), -24 * 0.12 / 49, state.Points(1))
        AssertPoint(-0.02, 0, state.Points(7))

        ' Edge strips of half the width or more: no dip, all eight points at 0.2.
        state = Corridor.Draw(New KombinationBordFaseBetonmulde(), "seitenbreite=0.3")
        For i As Integer = 0 To 7
            AssertPoint(0.2, 0, state.Points(i))
        Next
        Assert.Equal(21, state.Points.Count)
    End Sub

    <Fact>
    Public Sub SettlesSizesBeforeTheLimitsThatUseThem()
        ' A negative base thickness becomes 0.2 before it bounds the gutter height.
        Dim state = Corridor.Draw(New KombinationBordFaseBetonmulde(), "dickeUnterbeton=-0.2")
        AssertPoint(0, -0.15, state.Points(9))
        AssertPoint(0, -0.38, state.Points(17))

        ' Gutter height capped 0.001 below 0.3 + 0.2 - 0.12, chamfer height 0.001 below bordhoehe,
        ' chamfer width 0.001 below bordbreite; muldenbreite 0 is 0.4.
        state = Corridor.Draw(New KombinationBordFaseBetonmulde(), "dickeUnterbeton=0", "muldenhoehe=0.9", "hoeheDerFase=0.5", "breiteFase=-0.5", "muldenbreite=0")
        AssertPoint(0, -0.379, state.Points(9))
        AssertPoint(0.4, 0.12 - 0.299, state.Points(12))
        AssertPoint(0.549, 0.12, state.Points(13))

        ' The step is kept 0.001 above the curb bottom of the settled bordhoehe 0.2.
        state = Corridor.Draw(New KombinationBordFaseBetonmulde(), "bordhoehe=-0.2", "versatzRueckenstuetze=0.15", "abtreppungRueckenstuetze=0.1")
        AssertPoint(0.55, -0.03, state.Points(20))
        AssertPoint(0.65, -0.079, state.Points(19))
    End Sub

    <Fact>
    Public Sub TakesSuperelevationOfItsSideForTheBase()
        Dim state = Corridor.Draw(New KombinationBordFaseBetonmulde(), "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(0.65, -0.406, state.Points(18))

        state = Corridor.Draw(New KombinationBordFaseBetonmulde(), "Side=1", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(-0.65, -0.341, state.Points(18))
        AssertPoint(-0.43, 0.12, state.Points(13))
    End Sub

End Class
