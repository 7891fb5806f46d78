Imports Xunit

Public Class RmSchlitzrinneTests

    ' Points are added as p(0)..p(21), p(24), p(23), p(22): p(22) is Points(24), p(24) Points(22).

    <Fact>
    Public Sub DrawsSlottedChannelAndBeddingFromDefaults()
        Dim state = Corridor.Draw(New rmSchlitzrinne())

        Assert.Equal(25, state.Points.Count)
        Assert.Equal(28, state.Links.Count)
        ' Slot 0.02 wide in the middle of the 0.2 wide top.
        AssertPoint(0.09, 0, state.Points(0))
        AssertPoint(0.2, -0.25, state.Points(3))
        AssertPoint(0.11, 0, state.Points(5))
        ' Hollow of radius 0.08 centred at (0.1, -0.12): it starts below p5 at
        ' -0.12 + 0.08 * sqrt(1 - 0.125²), is lowest at -0.2 and ends below p0.
        Dim top = -0.12 + 0.08 * Math.Sqrt(1 - 0.125 ^ 2)
        AssertPoint(0.11, top, state.Points(6))
        AssertPoint(0.1, -0.2, state.Points(12))
        AssertPoint(0.09, top, state.Points(18))
        ' Bedding 0.2 under the 0.25 channel, supports 0.1 wide, bottom falling -0.025 over 0.4.
        AssertPoint(-0.1, -0.45, state.Points(21))
        AssertPoint(0.2, -0.11, state.Points(22))
        AssertPoint(0.3, -0.46, state.Points(24))
        ' The top is coded whole and in both pieces beside the slot.
        Assert.Equal({"OK_Rinne", "Planung"}, state.Links(0).Codes)
        Assert.Equal({"OK_Rinne", "Planung"}, state.Links(4).Codes)
        Assert.Equal({"OK_Rinne", "Planung"}, state.Links(19).Codes)
        Assert.Equal(2, state.Shapes.Count)
        Assert.Equal({"Bordstein"}, state.Shapes(0).Codes)
        Assert.Equal(19, state.Shapes(0).Links.Length)
        Assert.Equal({"Unterbeton"}, state.Shapes(1).Codes)
        Assert.Equal(8, state.Shapes(1).Links.Length)
    End Sub

    <Fact>
    Public Sub MirrorsSideOneAndTakesTheLeftLaneForItsBedding()
        Dim state = Corridor.Draw(New rmSchlitzrinne(), "Side=1", "rueckenstuetzeVorderseite=1",
                                  "ueberhoehungsneigungVerwenden=1", "RightOutLane=-0.06", "LeftOutLane=0.04",
                                  "p1=A", "p5=B", "p10=C")

        AssertPoint(-0.11, -0.12 + 0.08 * Math.Sqrt(1 - 0.125 ^ 2), state.Points(6))
        ' A flag other than 0 keeps the inner support on the channel face.
        AssertPoint(0, -0.14, state.Points(20))
        AssertPoint(0, -0.45, state.Points(21))
        ' The bottom rises 0.04 over 0.3.
        AssertPoint(-0.3, -0.438, state.Points(24))
        ' p1..p4 code p(1)..p(4); p5..p10 code p(19)..p(24).
        Assert.Equal({"A"}, state.Points(1).Codes)
        Assert.Empty(state.Points(0).Codes)
        Assert.Equal({"B"}, state.Points(19).Codes)
        Assert.Equal({"C"}, state.Points(22).Codes)
    End Sub

    <Fact>
    Public Sub LimitsEachSizeByTheOneBeforeIt()
        ' Depth 0 takes its default 0.2, so the hollow stays below the top.
        Dim state = Corridor.Draw(New rmSchlitzrinne(), "rinnentiefe=0")
        AssertPoint(0.1, -0.2, state.Points(12))
        AssertPoint(0.11, -0.12 + 0.08 * Math.Sqrt(1 - 0.125 ^ 2), state.Points(6))

        ' Height 0.15: outer width 0.148, inner 0.146, slot 0.144, depth 0.149.
        state = Corridor.Draw(New rmSchlitzrinne(), "rinnenhoehe=0.15", "schlitzbreite=0.5")
        AssertPoint(0.002, 0, state.Points(0))
        AssertPoint(0.148, -0.15, state.Points(3))
        AssertPoint(0.146, 0, state.Points(5))
        AssertPoint(0.074, -0.149, state.Points(12))

        ' The support step cannot reach below the channel: versatz 0.5 becomes 0.25, the step 0.
        state = Corridor.Draw(New rmSchlitzrinne(), "versatzRueckenstuetze=0.5")
        AssertPoint(0, -0.25, state.Points(19))
        AssertPoint(-0.1, -0.25, state.Points(20))
    End Sub

End Class
