Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Xunit

Public Class KombinationBordFaseMuldeRechteckpflasterTests

    <Fact>
    Public Sub DrawsFiveStonesOnAnArcCurbAndBaseFromDefaults()
        Dim state = Corridor.Draw(New KombinationBordFaseMuldeRechteckpflaster())

        ' 3n + 12 points, 4n + 13 links, five stones, curb and base.
        Assert.Equal(27, state.Points.Count)
        Assert.Equal(33, state.Links.Count)
        Assert.Equal(7, state.Shapes.Count)
        ' Both gutter ends at elevation 0; the bottom corner under the inner end (3n) at offset 0.
        Assert.Equal(0, state.Points(0).Elevation, 9)
        Assert.Equal(0, state.Points(5).Elevation, 9)
        Assert.Equal(0, state.Points(15).Offset, 9)
        ' The curb stands at the outer bottom corner (n + 1) of the first stone.
        Dim front As Double = state.Points(6).Offset
        Assert.Equal(0.1, Distance(state.Points(0), state.Points(6)), 9)
        AssertPoint(front, 0, state.Points(16))
        AssertPoint(front + 0.03, 0.12, state.Points(17))
        AssertPoint(front + 0.15, -0.18, state.Points(19))
        AssertPoint(0, 0, state.Points(22))
        AssertPoint(0, -0.38, state.Points(23))
        AssertPoint(front + 0.25, -0.38 - 0.025 * (front + 0.25), state.Points(24))
        AssertPoint(front + 0.25, -0.02, state.Points(25))
        AssertPoint(front + 0.15, 0.01, state.Points(26))
        ' gesamtbreite is the gutter's width up to the curb face after Draw.
        Dim gesamtbreite = state.ParamsDouble.Single(Function(p) p.Key = "gesamtbreite")
        Assert.Equal(front, gesamtbreite.Value, 9)
        Assert.Equal(ParamAccessType.Output, gesamtbreite.Access)
        Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(21).Codes)
        Assert.Same(state.Points(17), state.Links(21).Points(1))
        Assert.Equal({"OK_Pflastermulde", "Planung"}, state.Links(0).Codes)
        Assert.Equal({"Pflastermulde"}, state.Shapes(4).Codes)
        Assert.Equal({"Bordstein"}, state.Shapes(5).Codes)
        Assert.Equal({"Unterbeton"}, state.Shapes(6).Codes)
        Assert.Equal(24, state.Shapes(6).Links.Length)
    End Sub

    <Fact>
    Public Sub ArcFitsStoneWidthsAndDeepGutterTakesAParabola()
        ' Arc: each stone's top is a chord of 0.1, the middle one level and above -0.03.
        Dim state = Corridor.Draw(New KombinationBordFaseMuldeRechteckpflaster())
        For i As Integer = 1 To 5
            Assert.Equal(0.1, Distance(state.Points(i - 1), state.Points(i)), 4)
        Next
        Assert.Equal(state.Points(2).Elevation, state.Points(3).Elevation, 9)
        Assert.InRange(state.Points(2).Elevation, -0.03, -0.02)

        ' Depth 0.2 over two stones of 0.1 is more than a half circle: parabola over 0.2, level
        ' steps of 0.1, -0.2 in the middle. Stone sides lean by 0.1 / sqrt(0.05) * (0.2, 0.1),
        ' and the inner corner is moved to 0.
        state = Corridor.Draw(New KombinationBordFaseMuldeRechteckpflaster(), "Side=1", "anzahlPflastersteine=2", "muldentiefe=0.2")
        Assert.Equal(18, state.Points.Count)
        Assert.Equal(21, state.Links.Count)
        Assert.Equal(4, state.Shapes.Count)
        AssertPoint(-0.289443, 0, state.Points(0))
        AssertPoint(-0.189443, -0.2, state.Points(1))
        AssertPoint(-0.089443, 0, state.Points(2))
        AssertPoint(-0.378885, -0.044721, state.Points(3))
        AssertPoint(0, -0.044721, state.Points(6))
        AssertPoint(-0.408885, 0.12, state.Points(8))
        Assert.Equal(0.378885, state.ParamsDouble.Value("gesamtbreite"), 6)
    End Sub

    <Fact>
    Public Sub ClampsCountAndSizes()
        ' Fewer than two stones become the default five.
        Assert.Equal(27, Corridor.Draw(New KombinationBordFaseMuldeRechteckpflaster(), "anzahlPflastersteine=1").Points.Count)

        ' -3 stones are three; depth 0 lays them flat; width 0 is 0.1 and a negative stone height
        ' is taken by its magnitude.
        Dim state = Corridor.Draw(New KombinationBordFaseMuldeRechteckpflaster(), "anzahlPflastersteine=-3", "muldentiefe=0", "pflastersteinbreite=0", "pflastersteinhoehe=-0.08", "hoeheDerFase=0.5")
        Assert.Equal(21, state.Points.Count)
        AssertPoint(0.2, 0, state.Points(1))
        Assert.Equal(0.1, Distance(state.Points(0), state.Points(1)), 4)
        Assert.Equal(0.08, Distance(state.Points(0), state.Points(4)), 9)
        ' Chamfer height 0.001 below bordhoehe.
        AssertPoint(state.Points(4).Offset, 0.12 - 0.299, state.Points(10))
    End Sub

    <Fact>
    Public Sub TakesSuperelevationOfItsSideForTheBase()
        ' Two stones of the parabola case: the support's outer edge at 0.528885 + 0.1.
        Dim state = Corridor.Draw(New KombinationBordFaseMuldeRechteckpflaster(), "anzahlPflastersteine=2", "muldentiefe=0.2", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(0.628885, -0.38 - 0.04 * 0.628885, state.Points(15))

        state = Corridor.Draw(New KombinationBordFaseMuldeRechteckpflaster(), "Side=1", "anzahlPflastersteine=2", "muldentiefe=0.2", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        AssertPoint(-0.628885, -0.38 + 0.06 * 0.628885, state.Points(15))
    End Sub

End Class
