Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Xunit

Public Class KombinationBordRundungMuldeRechteckpflasterTests

    <Fact>
    Public Sub DrawsPavedArcKerbAndBaseFromDefaults()
        Dim state = Corridor.Draw(New KombinationBordRundungMuldeRechteckpflaster())

        ' Five stones: 3n + 16 points, 4n + 17 links, n + 2 shapes.
        Assert.Equal(31, state.Points.Count)
        Assert.Equal(37, state.Links.Count)
        ' The arc ends at elevation 0 and every stone top spans 0.1 of it; the bottom corner
        ' under the inner end (3n) lies at offset 0.
        Assert.Equal(0, state.Points(0).Elevation, 6)
        Assert.Equal(0, state.Points(5).Elevation, 6)
        For i = 1 To 5
            Assert.Equal(0.1, Distance(state.Points(i - 1), state.Points(i)), 6)
        Next
        Assert.Equal(0, state.Points(15).Offset, 6)
        ' Kerb face through the bottom corner under point 0 (n + 1).
        Dim face As Double = state.Points(6).Offset
        AssertPoint(face, 0, state.Points(16))
        AssertPoint(face + 0.03, 0.03, state.Points(21))
        AssertPoint(face + 0.15, -0.27, state.Points(23))
        AssertPoint(0, 0, state.Points(26))
        AssertPoint(0, -0.47, state.Points(27))
        AssertPoint(face + 0.25, -0.47 - 0.025 * (face + 0.25), state.Points(28))
        AssertPoint(face + 0.15, -0.08, state.Points(30))
        ' gesamtbreite is the width up to the kerb face.
        Dim width = state.ParamsDouble.Single(Function(p) p.Key = "gesamtbreite")
        Assert.Equal(face, width.Value, 6)
        Assert.Equal(ParamAccessType.Output, width.Access)
        Assert.Equal({"OK_Pflastermulde", "Planung"}, state.Links(0).Codes)
        Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(21).Codes)
        ' Both connectors from the gutter ends to the kerb face and to offset 0 carry l6.
        Assert.Equal({"OK_Pflastermulde", "Planung"}, state.Links(30).Codes)
        Assert.Equal({"OK_Pflastermulde", "Planung"}, state.Links(31).Codes)
        Assert.Equal(7, state.Shapes.Count)
        Assert.Equal({"Pflastermulde"}, state.Shapes(4).Codes)
        Assert.Equal(4, state.Shapes(4).Links.Length)
        Assert.Equal({"Bordstein"}, state.Shapes(5).Codes)
        Assert.Equal(9, state.Shapes(5).Links.Length)
        Assert.Equal({"Unterbeton"}, state.Shapes(6).Codes)
        Assert.Equal(24, state.Shapes(6).Links.Length)
    End Sub

    <Fact>
    Public Sub DeepGutterFollowsParabolaMirroredOnSideOne()
        ' Depth 0.3 exceeds half of any chord up to n * b = 0.5: parabola 4 * 0.3 / 0.25 *
        ' (x - 0.25)^2 - 0.3 at x = 0.5, 0.4 .. 0. The last stone's bottom corner lies 0.1
        ' along (-0.192, -0.1) / 0.216481 from x = 0, so everything moves out by 0.088691.
        Dim state = Corridor.Draw(New KombinationBordRundungMuldeRechteckpflaster(), "Side=1", "muldentiefe=0.3")
        AssertPoint(-0.588691, 0, state.Points(0))
        AssertPoint(-0.488691, -0.192, state.Points(1))
        AssertPoint(-0.388691, -0.288, state.Points(2))
        AssertPoint(-0.088691, 0, state.Points(5))
        AssertPoint(-0.677383, -0.046193, state.Points(6))
        AssertPoint(0, -0.046193, state.Points(15))
        AssertPoint(-0.677383, 0, state.Points(16))
        Assert.Equal(0.677383, state.ParamsDouble.Value("gesamtbreite"), 6)
    End Sub

    <Fact>
    Public Sub ClampsCountWidthAndRadius()
        ' Three stones of |-0.2|: 25 points, 29 links, 5 shapes, chords of 0.2.
        Dim state = Corridor.Draw(New KombinationBordRundungMuldeRechteckpflaster(), "anzahlPflastersteine=3", "pflastersteinbreite=-0.2")
        Assert.Equal(25, state.Points.Count)
        Assert.Equal(29, state.Links.Count)
        Assert.Equal(5, state.Shapes.Count)
        Assert.Equal(0.2, Distance(state.Points(0), state.Points(1)), 6)
        Assert.Equal(0, state.Points(9).Offset, 6)

        ' One stone becomes five; depth 0 lays them flat; radius -0.2 -> 0.2 -> bordbreite - 0.001.
        state = Corridor.Draw(New KombinationBordRundungMuldeRechteckpflaster(), "anzahlPflastersteine=1", "muldentiefe=0", "radius=-0.2")
        Assert.Equal(31, state.Points.Count)
        AssertPoint(0.3, 0, state.Points(2))
        Dim face As Double = state.Points(6).Offset
        AssertPoint(face, 0.03 - 0.149, state.Points(16))
        AssertPoint(face + 0.149, 0.03, state.Points(21))
    End Sub

    <Fact>
    Public Sub TakesSuperelevationForTheBaseBottom()
        Dim state = Corridor.Draw(New KombinationBordRundungMuldeRechteckpflaster(), "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04")
        Dim outer As Double = state.Points(6).Offset + 0.25
        AssertPoint(outer, -0.47 - 0.04 * outer, state.Points(28))
    End Sub

End Class
