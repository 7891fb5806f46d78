Imports Xunit

Public Class RmEntwaesserungsrinneTests

    ' Points are added as p(0)..p(6), p(9), p(8), p(7), p(10)..p(20): p(7) is Points(9), p(9) Points(7).

    <Fact>
    Public Sub DrawsCoverChannelAndBeddingFromDefaults()
        Dim state = Corridor.Draw(New rmEntwaesserungsrinne())

        Assert.Equal(21, state.Points.Count)
        Assert.Equal(25, state.Links.Count)
        ' Channel 0.2 wide and 0.3 high; the bedding 0.2 deeper, with both supports 0.1 wide.
        AssertPoint(0.2, -0.3, state.Points(2))
        AssertPoint(-0.1, -0.14, state.Points(5))
        AssertPoint(-0.1, -0.5, state.Points(6))
        ' The bedding bottom falls -0.025 over 0.4.
        AssertPoint(0.3, -0.51, state.Points(9))
        ' Cover 0.05 thick; the trough 0.16 wide with its arc from -0.17 down to -0.25.
        AssertPoint(0.02, -0.05, state.Points(11))
        AssertPoint(0.1 - 0.08 * Math.Cos(Math.PI / 6), -0.21, state.Points(13))
        AssertPoint(0.1, -0.25, state.Points(15))
        AssertPoint(0.18, -0.05, state.Points(19))
        Assert.Equal({"OK_Rinne", "Planung"}, state.Links(0).Codes)
        Assert.Equal(3, state.Shapes.Count)
        Assert.Equal({"Abdeckung"}, state.Shapes(0).Codes)
        Assert.Equal(4, state.Shapes(0).Links.Length)
        Assert.Equal({"Bordstein"}, state.Shapes(1).Codes)
        Assert.Equal(13, state.Shapes(1).Links.Length)
        Assert.Equal({"Unterbeton"}, state.Shapes(2).Codes)
        Assert.Equal(8, state.Shapes(2).Links.Length)
    End Sub

    <Fact>
    Public Sub MirrorsSideOneWithoutSupportsAndCodesItsPointsAndLinks()
        Dim state = Corridor.Draw(New rmEntwaesserungsrinne(), "Side=1", "rueckenstuetzeVorderseite=1",
                                  "rueckenstuetzeAussenseite=1", "p1=A", "p10=B", "l2=I", "l3=U", "l4=O")

        ' Any flag but 0 keeps the supports on the channel's faces.
        AssertPoint(0, -0.14, state.Points(5))
        AssertPoint(-0.2, -0.14, state.Points(8))
        AssertPoint(-0.2, -0.505, state.Points(9))
        AssertPoint(-0.1, -0.25, state.Points(15))
        Assert.Equal({"A"}, state.Points(0).Codes)
        Assert.Equal({"B"}, state.Points(7).Codes)
        ' l2 and l4 code the inner and outer faces of cover and channel, l3 the channel bottom.
        Assert.Equal({"I"}, state.Links(1).Codes)
        Assert.Equal({"I"}, state.Links(16).Codes)
        Assert.Equal({"O"}, state.Links(3).Codes)
        Assert.Equal({"O"}, state.Links(14).Codes)
        Assert.Equal({"U"}, state.Links(15).Codes)
        Assert.Empty(state.Links(2).Codes)
    End Sub

    <Fact>
    Public Sub KeepsCoverAboveTroughAndTroughAboveBottom()
        ' A negative depth turns positive before it limits the cover, which stays at -0.05.
        Dim state = Corridor.Draw(New rmEntwaesserungsrinne(), "rinnentiefe=-0.2")
        AssertPoint(0, -0.05, state.Points(10))
        AssertPoint(0.1, -0.2, state.Points(15))

        ' Height 0.12: the depth 0.119 leaves the arc top above the cover, so the trough sinks to
        ' 0.05 + 0.08 + 0.001 = 0.131 and the height follows to 0.132; the step is cut to 0.022.
        state = Corridor.Draw(New rmEntwaesserungsrinne(), "rinnenhoehe=0.12")
        AssertPoint(0, -0.132, state.Points(1))
        AssertPoint(0.1, -0.131, state.Points(15))
        AssertPoint(-0.1, -0.132, state.Points(5))

        ' The arc top limits the cover to 0.021; the height 0.23 stays.
        state = Corridor.Draw(New rmEntwaesserungsrinne(), "rinnenhoehe=0.23", "rinnentiefe=0.102")
        AssertPoint(0, -0.23, state.Points(1))
        AssertPoint(0, -0.021, state.Points(10))
        AssertPoint(0.1, -0.102, state.Points(15))

        ' A trough 0.05 deep has its arc top above the channel top: the cover keeps 0.05 and the
        ' trough sinks to 0.131 inside the height 0.5.
        state = Corridor.Draw(New rmEntwaesserungsrinne(), "rinnenhoehe=0.5", "rinnentiefe=0.05")
        AssertPoint(0, -0.5, state.Points(1))
        AssertPoint(0, -0.05, state.Points(10))
        AssertPoint(0.1, -0.131, state.Points(15))

        ' Inner width 0.5 shrinks to 0.198; the cover 0.5 to 0.25 - 0.099 - 0.001 = 0.15.
        state = Corridor.Draw(New rmEntwaesserungsrinne(), "rinnenbreiteInnen=0.5", "hoeheAbdeckung=0.5")
        AssertPoint(0.001, -0.15, state.Points(11))
        AssertPoint(0.001, -0.151, state.Points(12))
        AssertPoint(0.199, -0.15, state.Points(19))
    End Sub

    <Fact>
    Public Sub TakesTheBeddingSlopeFromTheOuterLaneOnItsSide()
        Dim state = Corridor.Draw(New rmEntwaesserungsrinne(), "ueberhoehungsneigungVerwenden=1",
                                  "RightOutLane=-0.06", "LeftOutLane=0.04")
        AssertPoint(0.3, -0.524, state.Points(9))

        state = Corridor.Draw(New rmEntwaesserungsrinne(), "Side=1", "ueberhoehungsneigungVerwenden=1",
                              "RightOutLane=-0.06", "LeftOutLane=0.04")
        AssertPoint(-0.3, -0.484, state.Points(9))
    End Sub

End Class
