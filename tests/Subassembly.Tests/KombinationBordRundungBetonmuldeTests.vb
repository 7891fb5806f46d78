Imports Xunit

Public Class KombinationBordRundungBetonmuldeTests

    <Fact>
    Public Sub DrawsGutterCurbAndBaseFromDefaults()
        Dim state = Corridor.Draw(New KombinationBordRundungBetonmulde())

        Assert.Equal(25, state.Points.Count)
        Assert.Equal(27, state.Links.Count)
        ' Gutter 0.4 wide with 0.03 flat lips, 0.15 high; the arc (R = 0.4967, centre 0.4667
        ' above the lips) starts at the outer lip.
        AssertPoint(0.37, 0, state.Points(0))
        AssertPoint(0.322652, -0.014617, state.Points(1))
        AssertPoint(0.03, 0, state.Points(7))
        AssertPoint(0.4, -0.15, state.Points(10))
        ' Curb 0.15 wide and 0.3 high, its top 0.03 above the gutter, rounded with r = 0.03.
        AssertPoint(0.43, 0.03, state.Points(12))
        AssertPoint(0.4, 0, state.Points(17))
        AssertPoint(0.55, -0.27, state.Points(19))
        ' Base 0.2 under the curb, falling -0.025 over 0.65; back support -0.08 / -0.11.
        AssertPoint(0, -0.47, state.Points(21))
        AssertPoint(0.65, -0.48625, state.Points(22))
        AssertPoint(0.65, -0.11, state.Points(23))
        AssertPoint(0.55, -0.08, state.Points(24))
        Assert.Equal({"OK_Fertigteilmulde", "Planung"}, state.Links(0).Codes)
        Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(13).Codes)
        ' The curb back face carries l5, which has no code by default.
        Assert.Empty(state.Links(20).Codes)
        Assert.Equal(3, state.Shapes.Count)
        Assert.Equal({"Fertigteilmulde"}, state.Shapes(0).Codes)
        Assert.Equal(12, state.Shapes(0).Links.Length)
        Assert.Equal({"Bordstein"}, state.Shapes(1).Codes)
        Assert.Equal(9, state.Shapes(1).Links.Length)
        Assert.Equal({"Unterbeton"}, state.Shapes(2).Codes)
        Assert.Equal(8, state.Shapes(2).Links.Length)
    End Sub

    <Fact>
    Public Sub ChoosesFlatArcOrParabolaByDepth()
        ' Depth 0: six points evenly along the lip line, 0.34 / 7 apart.
        Dim state = Corridor.Draw(New KombinationBordRundungBetonmulde(), "muldentiefe=0")
        AssertPoint(0.321429, 0, state.Points(1))
        AssertPoint(0.078571, 0, state.Points(6))

        ' Depth within the half chord: arc, symmetric about mid width.
        state = Corridor.Draw(New KombinationBordRundungBetonmulde())
        AssertPoint(0.224777, -0.029382, state.Points(3))
        AssertPoint(0.175223, -0.029382, state.Points(4))

        ' Depth 0.1 beyond the half chord 0.07: parabola, 0.02 steps, mirrored on side 1.
        state = Corridor.Draw(New KombinationBordRundungBetonmulde(), "Side=1", "muldentiefe=0.1", "muldenbreite=0.2")
        AssertPoint(-0.15, -0.04898, state.Points(1))
        AssertPoint(-0.05, -0.04898, state.Points(6))
        AssertPoint(-0.2, -0.15, state.Points(10))
    End Sub

    <Fact>
    Public Sub ClampsSizesToFitTheBase()
        ' bordhoehe -0.4 -> 0.4, radius 0 -> 0.03, muldenbreite 0 -> 0.4, muldenhoehe 0.9 ->
        ' 0.4 + 0.2 - 0.03 - 0.001 = 0.569, which then widens the gutter to 0.569;
        ' seitenbreite 0.3 -> 0.569 / 2 - 0.001 = 0.2835.
        Dim state = Corridor.Draw(New KombinationBordRundungBetonmulde(), "bordhoehe=-0.4", "radius=0",
                                  "muldenbreite=0", "muldenhoehe=0.9", "seitenbreite=0.3")
        AssertPoint(0.2855, 0, state.Points(0))
        AssertPoint(0.569, -0.569, state.Points(10))
        AssertPoint(0.599, 0.03, state.Points(12))
        AssertPoint(0.569, -0.37, state.Points(18))
        AssertPoint(0, -0.57, state.Points(21))

        ' auftrittshoehe above bordhoehe is cut to it, so the curb bottom sits at 0.
        state = Corridor.Draw(New KombinationBordRundungBetonmulde(), "auftrittshoehe=0.5")
        AssertPoint(0.4, 0, state.Points(18))
        AssertPoint(0.43, 0.3, state.Points(12))

        ' dickeUnterbeton -0.2 counts by its size before it limits muldenhoehe 0.5 to
        ' 0.3 + 0.2 - 0.03 - 0.001 = 0.469.
        state = Corridor.Draw(New KombinationBordRundungBetonmulde(), "dickeUnterbeton=-0.2", "muldenhoehe=0.5")
        AssertPoint(0, -0.469, state.Points(9))
    End Sub

    <Fact>
    Public Sub TakesSuperelevationAndGivenCodes()
        Dim state = Corridor.Draw(New KombinationBordRundungBetonmulde(), "Side=1", "ueberhoehungsneigungVerwenden=1",
                                  "RightOutLane=-0.04", "LeftOutLane=0.06", "l6=Rinne", "l5=Ruecken", "p1=A")
        AssertPoint(-0.65, -0.47 + 0.06 * 0.65, state.Points(22))
        ' l6 codes the nine gutter top links, l5 the curb back face, p1 the curb top edge.
        Assert.Equal({"Rinne"}, state.Links(0).Codes)
        Assert.Equal({"Rinne"}, state.Links(8).Codes)
        Assert.Equal({"Ruecken"}, state.Links(20).Codes)
        Assert.Equal({"A"}, state.Points(12).Codes)
    End Sub

End Class
