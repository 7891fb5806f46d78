Imports Autodesk.Civil.Runtime
Imports Xunit

''' <summary>
''' Each test builds a fresh corridor state through Corridor.Draw, so the facts do not depend on
''' each other, and compares points to a tenth of a millimetre.
''' </summary>
Public Class BordKasslerSonderbordTests

    <Fact>
    Public Sub DrawsKerbAndBedFromDefaults()
        ' No settings are given, so every parameter keeps its registered default, with
        ' auftrittshoehe 1.
        Dim state = Corridor.Draw(New bordKasslerSonderbord())

        Assert.Equal(20, state.Points.Count)
        Assert.Equal(22, state.Links.Count)
        ' auftrittshoehe 1: the top at 0.18, the back 0.004 higher, the base 0.33 below the top.
        AssertPoint(0, 0, state.Points(0))
        AssertPoint(0.04, 0, state.Points(1))
        AssertPoint(0.15, 0.18, state.Points(12))
        AssertPoint(0.435, 0.184, state.Points(13))
        ' The base sits at 0.18 - 0.33 = -0.15, so its depth below the top matches the
        ' bordhoeheVorn output of 0.33.
        AssertPoint(0.435, -0.15, state.Points(14))
        AssertPoint(0, -0.15, state.Points(15))
        ' The flank is the inner tangent of the arcs about (0.04, 0.075), r 0.075, and
        ' (0.15, 0.165), r 0.015; its normal is (-0.9802, 0.1980). The lower end (Pkt 6) is added
        ' third, the upper end (Pkt 7) eighth.
        AssertPoint(0.113515, 0.060149, state.Points(2))
        ' The upper end is the arc centre plus 0.015 times the normal: 0.15 - 0.0147 = 0.1353 and
        ' 0.165 + 0.0030 = 0.1680. The lower end is the lower centre minus 0.075 times it, which
        ' puts the two ends on opposite sides of the flank.
        AssertPoint(0.135297, 0.16797, state.Points(7))
        ' Bed 0.2 thick, falling -0.025 over 0.435 + 0.1; back support 0.184 - 0.09 (- 0.03).
        AssertPoint(0, -0.35, state.Points(16))
        ' The bed bottom is -0.35 + (-0.025 × 0.535) = -0.363375.
        AssertPoint(0.535, -0.363375, state.Points(17))
        AssertPoint(0.535, 0.064, state.Points(18))
        AssertPoint(0.435, 0.094, state.Points(19))
        ' l2 codes the five links of the upper arc; the bed links carry no code by default.
        For i = 8 To 12
            ' Each link gets both comma-separated parts of its code, in order.
            Assert.Equal({"OK_Bordstein", "Planung"}, state.Links(i).Codes)
        Next
        Assert.Empty(state.Links(13).Codes)
        Assert.Empty(state.Links(17).Codes)
        Assert.Equal(2, state.Shapes.Count)
        Assert.Equal({"Bordstein"}, state.Shapes(0).Codes)
        Assert.Equal(16, state.Shapes(0).Links.Length)
        Assert.Equal({"Unterbeton"}, state.Shapes(1).Codes)
        Assert.Equal(6, state.Shapes(1).Links.Length)
    End Sub

    <Fact>
    Public Sub HeightsFollowAuftrittshoeheWithBothArcsTangentToTheFlank()
        Dim tops = {0.16, 0.18, 0.21, 0.24}
        For a = 0 To 3
            ' Each pass draws a new subassembly with only auftrittshoehe changed, so the rest of
            ' the shape must move with the top.
            Dim state = Corridor.Draw(New bordKasslerSonderbord(), "auftrittshoehe=" & a)
            Dim top = tops(a)
            AssertPoint(0.15, top, state.Points(12))
            AssertPoint(0.435, top + 0.004, state.Points(13))
            AssertPoint(0.435, -0.15, state.Points(14))
            Assert.Equal(top + 0.15, state.ParamsDouble.Value("bordhoeheVorn"), 6)
            Assert.Equal(top + 0.154, state.ParamsDouble.Value("bordhoeheHinten"), 6)
            ' Pkt 1, 2 to 5 and 6 (indexes 1, 3 to 6 and 2) lie on the lower arc, rising outward.
            Dim lastX = 0.0
            ' This order follows the drawn arc from the bottom of the lower arc up to the flank
            ' end. Offsets must not fall along it, and lastX carries over into the upper-arc loop
            ' below.
            For Each i In {1, 3, 4, 5, 6, 2}
                Dim p = state.Points(i)
                Assert.Equal(0.075, Distance(0.04, 0.075, p), 6)
                Assert.True(p.Offset >= lastX)
                lastX = p.Offset
            Next
            ' Pkt 7 to 12 lie on the upper arc about (0.15, top - 0.015).
            For i = 7 To 12
                Dim p = state.Points(i)
                Assert.Equal(0.015, Distance(0.15, top - 0.015, p), 6)
                Assert.True(p.Offset >= lastX)
                lastX = p.Offset
            Next
            ' The flank Pkt 6 - Pkt 7 is square to both radii at its ends.
            Dim p6 = state.Points(2)
            Dim p7 = state.Points(7)
            Dim fx = p7.Offset - p6.Offset
            Dim fy = p7.Elevation - p6.Elevation
            ' A zero dot product between the flank and the radius means the flank touches the
            ' lower arc at Pkt 6. The next line checks the same at Pkt 7 against the upper centre,
            ' (0.15, top - 0.015).
            Assert.Equal(0, fx * (p6.Offset - 0.04) + fy * (p6.Elevation - 0.075), 9)
            Assert.Equal(0, fx * (p7.Offset - 0.15) + fy * (p7.Elevation - top + 0.015), 9)
        Next
    End Sub

    <Fact>
    Public Sub MirrorsSideOneAndClampsTheBackSupport()
        ' versatz 0.5 stays 1 mm inside bordhoeheVorn 0.33; abtreppung 0.05 then shrinks to nothing.
        Dim state = Corridor.Draw(New bordKasslerSonderbord(), "Side=1", "dickeUnterbeton=-0.1",
                                  "breiteRueckenstuetze=0", "versatzRueckenstuetze=0.5", "abtreppungRueckenstuetze=-0.05")

        ' Side 1 mirrors the shape by negating offsets only. Elevations match the right side.
        AssertPoint(-0.04, 0, state.Points(1))
        AssertPoint(-0.113515, 0.060149, state.Points(2))
        AssertPoint(-0.15, 0.18, state.Points(12))
        AssertPoint(-0.435, -0.15, state.Points(14))
        ' dickeUnterbeton -0.1 is taken as a 0.1 bed, so the bed bottom is at -0.15 - 0.1.
        AssertPoint(0, -0.25, state.Points(16))
        ' The slope still lowers the outer point by 0.025 × 0.535, so on side 1 it acts on width,
        ' not on signed offset. The bed still ends 0.1 past the back, as with the default support
        ' width.
        AssertPoint(-0.535, -0.263375, state.Points(17))
        ' versatz becomes 0.329, so the support top is at 0.184 - 0.329 = -0.145.
        AssertPoint(-0.535, -0.145, state.Points(18))
        AssertPoint(-0.435, -0.145, state.Points(19))
    End Sub

    <Fact>
    Public Sub CodesPointsAndLinksOnceEach()
        Dim state = Corridor.Draw(New bordKasslerSonderbord(), "p1=A", "p5=B", "p8=C", "p9=D",
                                  "l4=E", "l5=F", "l6=G", "l8=H", "l9=I,J", "l12=K")

        ' p1 codes the upper arc's outer end and p5 the origin, so code names do not follow point
        ' indexes.
        Assert.Equal({"A"}, state.Points(12).Codes)
        Assert.Equal({"B"}, state.Points(0).Codes)
        Assert.Equal({"C"}, state.Points(13).Codes)
        Assert.Equal({"D"}, state.Points(16).Codes)
        ' l6 codes only link 0, l5 only link 1, and l4 the five links 2 to 6.
        Assert.Equal({"G"}, state.Links(0).Codes)
        Assert.Equal({"F"}, state.Links(1).Codes)
        For i = 2 To 6
            Assert.Equal({"E"}, state.Links(i).Codes)
        Next
        Assert.Equal({"H"}, state.Links(14).Codes)
        Assert.Equal({"I", "J"}, state.Links(17).Codes)
        Assert.Equal({"K"}, state.Links(20).Codes)
        Assert.Empty(state.Links(16).Codes)
        Assert.Empty(state.Links(21).Codes)
    End Sub

    <Fact>
    Public Sub ReportsItsSevenSizesAsOutputsAfterDraw()
        Dim state = Corridor.Draw(New bordKasslerSonderbord())

        ' bordbreiteOben is the full width less the upper arc centre offset: 0.435 - 0.15 = 0.285.
        Dim expected As New Dictionary(Of String, Double) From {
            {"bordhoeheVorn", 0.33}, {"bordhoeheHinten", 0.334}, {"bordbreiteGesamt", 0.435},
            {"bordbreiteOben", 0.285}, {"anlaufbreite", 0.04}, {"radiusOben", 0.015}, {"radiusUnten", 0.075}}
        For Each name In expected.Keys
            Dim param = state.ParamsDouble.Single(Function(p) p.Key = name)
            Assert.Equal(expected(name), param.Value, 6)
            Assert.Equal(ParamAccessType.Output, param.Access)
        Next
        ' Exactly these seven double parameters are outputs. Any other output would fail this
        ' count.
        Assert.Equal(7, state.ParamsDouble.Count(Function(p) p.Access = ParamAccessType.Output))
    End Sub

    <Fact>
    Public Sub TakesSuperelevationOfTheOuterLaneOnItsSide()
        Dim state = Corridor.Draw(New bordKasslerSonderbord(), "RightOutLane=-0.04")
        ' Without ueberhoehungsneigungVerwenden, the alignment's slope is ignored and the default
        ' -0.025 stays.
        AssertPoint(0.535, -0.363375, state.Points(17))

        state = Corridor.Draw(New bordKasslerSonderbord(), "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        ' -0.35 + (-0.04 × 0.535) = -0.3714, taken from the right outer lane.
        AssertPoint(0.535, -0.3714, state.Points(17))

        state = Corridor.Draw(New bordKasslerSonderbord(), "Side=1", "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.04", "LeftOutLane=0.06")
        ' Side 1 takes LeftOutLane 0.06, which raises the bed: -0.35 + 0.06 × 0.535 = -0.3179.
        AssertPoint(-0.535, -0.3179, state.Points(17))
    End Sub

End Class
