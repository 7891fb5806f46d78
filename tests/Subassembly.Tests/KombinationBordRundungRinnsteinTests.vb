Imports Xunit

Public Class KombinationBordRundungRinnsteinTests

    ' Points are added as: origin, top corners 0, 2 .. 2n, bottom corners 1, 3 .. 2n+1, then
    ' the curb (2n+3 .. 2n+12) and the base (2n+13 .. 2n+16). With n = 3 the curb face on the
    ' gutter surface is state point 9 and the base points are 19 .. 22.

    <Fact>
    Public Sub DrawsStonesCurbAndBaseFromDefaults()
        Dim state = Corridor.Draw(New KombinationBordRundungRinnstein())

        ' Three stones: 2n + 17 points, 3n + 21 links, n + 2 shapes.
        Assert.Equal(23, state.Points.Count)
        Assert.Equal(30, state.Links.Count)
        AssertPoint(0, 0, state.Points(0))
        AssertPoint(0.3, 0, state.Points(4))
        AssertPoint(0.3, -0.1, state.Points(8))
        ' Curb face at 0.3, rounding about (0.33, 0): first step at 162 degrees.
        AssertPoint(0.301468, 0.009271, state.Points(11))
        AssertPoint(0.33, 0.03, state.Points(15))
        AssertPoint(0.45, -0.27, state.Points(17))
        ' Base 0.2 below the curb, falling -0.025 over 0.55; back support -0.11 / -0.08,
        ' both measured from the curb top 0.03.
        AssertPoint(0, -0.47, state.Points(19))
        AssertPoint(0.55, -0.48375, state.Points(20))
        AssertPoint(0.55, -0.11, state.Points(21))
        AssertPoint(0.45, -0.08, state.Points(22))
        Assert.Equal({"OK_Rinnstein", "Planung"}, state.Links(0).Codes)
        Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(11).Codes)
        Assert.Empty(state.Links(3).Codes)
        Assert.Equal(5, state.Shapes.Count)
        Assert.Equal({"Rinnstein"}, state.Shapes(0).Codes)
        Assert.Equal(4, state.Shapes(0).Links.Length)
        Assert.Equal({"Bordstein"}, state.Shapes(3).Codes)
        Assert.Equal(9, state.Shapes(3).Links.Length)
        Assert.Equal({"Unterbeton"}, state.Shapes(4).Codes)
        Assert.Equal(12, state.Shapes(4).Links.Length)
    End Sub

    <Fact>
    Public Sub DrawsOneOrSeveralStones()
        Dim state = Corridor.Draw(New KombinationBordRundungRinnstein(), "anzahlRinnsteine=1")
        Assert.Equal(19, state.Points.Count)
        Assert.Equal(24, state.Links.Count)
        Assert.Equal(3, state.Shapes.Count)
        ' The single stone's shape: top, first joint, bottom, last joint.
        Assert.Same(state.Links(2), state.Shapes(0).Links(1))
        Assert.Same(state.Links(3), state.Shapes(0).Links(3))
        AssertPoint(0.1, 0, state.Points(5))
        AssertPoint(0.25, -0.08, state.Points(18))

        ' -5 stones -> 5; 0 stones -> the default 3.
        state = Corridor.Draw(New KombinationBordRundungRinnstein(), "anzahlRinnsteine=-5", "rinnsteinBreite=0.2")
        Assert.Equal(27, state.Points.Count)
        Assert.Equal(36, state.Links.Count)
        Assert.Equal(7, state.Shapes.Count)
        AssertPoint(1.0, 0, state.Points(13))
        Assert.Same(state.Links(15), state.Shapes(4).Links(3))
        state = Corridor.Draw(New KombinationBordRundungRinnstein(), "anzahlRinnsteine=0")
        Assert.Equal(23, state.Points.Count)
    End Sub

    <Fact>
    Public Sub TiltsStonesPerpendicularToTheGutterSlope()
        ' Slope -0.04 from superelevation: the top starts 0.04 * 0.1 / sqrt(1.0016) outward,
        ' each stone is 0.1 along the slope; the bottom starts at 0, 0.1 * sqrt(1.0016) down.
        ' The base bottom keeps the entered -0.025.
        Dim state = Corridor.Draw(New KombinationBordRundungRinnstein(), "rsUeberhoehungsneigungVerwenden=1", "RightOutLane=-0.04")
        AssertPoint(0.003997, -0.00016, state.Points(1))
        AssertPoint(0.303757, -0.01215, state.Points(4))
        AssertPoint(0, -0.10008, state.Points(5))
        AssertPoint(0.303757, -0.01215, state.Points(9))
        AssertPoint(0.333757, 0.01785, state.Points(15))
        AssertPoint(0.553757, -0.48215 - 0.025 * 0.553757, state.Points(20))
        AssertPoint(0.453757, -0.09215, state.Points(22))

        ' Rising slope on side 1: the bottom corners lie further out, so the curb face starts
        ' above the last bottom corner, on the gutter surface line.
        state = Corridor.Draw(New KombinationBordRundungRinnstein(), "Side=1", "querneigungRinnstein=0.05")
        AssertPoint(-0.299626, 0.014981, state.Points(4))
        ' The first bottom corner lies 0.1 square to the slope below the origin: (-0.005 / k, -0.1 / k).
        AssertPoint(-0.0049938, -0.0998752, state.Points(5))
        AssertPoint(-0.304619, 0.015231, state.Points(9))

        ' The base flag alone slopes only the base bottom.
        state = Corridor.Draw(New KombinationBordRundungRinnstein(), "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04")
        AssertPoint(0.3, 0, state.Points(4))
        AssertPoint(0.55, -0.492, state.Points(20))
    End Sub

    <Fact>
    Public Sub ClampsHeights()
        ' bordhoehe 0 -> 0.3; auftrittshoehe -0.5 -> 0.5 -> 0.3; rinnsteinHoehe 0.9 -> 0.3 +
        ' 0.2 - 0.3 = 0.2, down to the base bottom.
        Dim state = Corridor.Draw(New KombinationBordRundungRinnstein(), "bordhoehe=0", "auftrittshoehe=-0.5", "rinnsteinHoehe=0.9")
        AssertPoint(0.3, -0.2, state.Points(8))
        AssertPoint(0.33, 0.3, state.Points(15))
        AssertPoint(0.3, 0, state.Points(18))
        AssertPoint(0, -0.2, state.Points(19))
        AssertPoint(0.45, 0.19, state.Points(22))

        ' dickeUnterbeton -0.2 counts by its size before it caps rinnsteinHoehe 0.3 at
        ' 0.3 + 0.2 - 0.03, so the stones keep their 0.3.
        state = Corridor.Draw(New KombinationBordRundungRinnstein(), "dickeUnterbeton=-0.2", "rinnsteinHoehe=0.3")
        AssertPoint(0.3, -0.3, state.Points(8))
    End Sub

End Class
