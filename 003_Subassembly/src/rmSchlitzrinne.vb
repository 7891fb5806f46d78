' Builds a corridor cross-section made of a rectangular block with a circular channel cut into it,
' opened to the top by a narrow slot, sitting on a base with optional stepped ledges on either
' side. GetInputParametersImplement registers the side, dimension, flag and code parameters under
' fixed names with their defaults. DrawImplement reads them back by the same names, falls back to
' the defaults, clamps them into a consistent range, then adds 25 points, 28 links and two closed
' shapes to the corridor state. The Side parameter mirrors every offset, and the base's cross
' slope is routed through Utilities.GetSlope.
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.Runtime

''' <summary>
''' The parameter names registered in GetInputParametersImplement must match the keys DrawImplement
''' reads, or DrawImplement silently uses the constant defaults below.
''' </summary>
Public Class rmSchlitzrinne
Inherits SATemplate

    ''' <summary>
    ''' A Side value of 1 mirrors the section to negative offsets; 0 or any other value draws toward
    ''' positive offsets.
    ''' </summary>
    Const seiteDefault As Integer = 0
    Const rinnenhoeheDefault As Double = 0.25
    Const rinnentiefeDefault As Double = 0.2
    Const rinnenbreiteAussenDefault As Double = 0.2
    Const rinnenbreiteInnenDefault As Double = 0.16
    Const schlitzbreiteDefault As Double = 0.02
    ''' <summary>
    ''' For both ledge flags, 0 extends the ledge sideways by breiteRueckenstuetze; any other value
    ''' leaves that ledge flush with the block wall.
    ''' </summary>
    Const rueckenstuetzeVorderseiteDefault As Integer = 0
    Const rueckenstuetzeAussenseiteDefault As Integer = 0
    Const dickeUnterbetonDefault As Double = 0.2
    Const breiteRueckenstuetzeDefault As Double = 0.1
    Const versatzRueckenstuetzeDefault As Double = 0.11
    Const abtreppungRueckenstuetzeDefault As Double = 0.03
    ''' <summary>
    ''' Fallback cross slope of the base, passed to Utilities.GetSlope together with the flag below,
    ''' which decide the value actually used.
    ''' </summary>
    Const vorgabequerneigungDefault As Double = -0.025
    Const ueberhoehungsneigungVerwendenDefault As Integer = 0

    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)

        MyBase.GetInputParametersImplement(corridorState)
        Dim ParamsLong As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim ParamsDouble As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim ParamsString As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString
        Dim i As Byte

        ParamsLong.Add("Side", seiteDefault)
        ParamsDouble.Add("rinnenhoehe", rinnenhoeheDefault)

        ParamsDouble.Add("rinnentiefe", rinnentiefeDefault)

        ParamsDouble.Add("rinnenbreiteAussen", rinnenbreiteAussenDefault)

        ParamsDouble.Add("rinnenbreiteInnen", rinnenbreiteInnenDefault)

        ParamsDouble.Add("schlitzbreite", schlitzbreiteDefault)

        ParamsLong.Add("rueckenstuetzeVorderseite", rueckenstuetzeVorderseiteDefault)

        ParamsLong.Add("rueckenstuetzeAussenseite", rueckenstuetzeAussenseiteDefault)

        ParamsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)

        ParamsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)

        ParamsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)

        ParamsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)

        ParamsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)

        ParamsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        ' Registers l1..l9, read back into l_codes(0..8); only l1 has a non-NONE default.
        For i = 0 To 8
            If i = 0 Then
                ParamsString.Add("l" & (i + 1).ToString(), "OK_Rinne,Planung")
            Else
                ParamsString.Add("l" & (i + 1).ToString(), "NONE")
            End If
        Next

        ' Registers p1..p10: p1..p4 code block points p1..p4, p5..p10 code the base points
        ' p19..p24.
        For i = 0 To 9
            ParamsString.Add("p" & (i + 1).ToString(), "NONE")
        Next

        ' Names passed to the two shapes: s1 for the block ring, s2 for the base ring.
        ParamsString.Add("s1", "Bordstein")
        ParamsString.Add("s2", "Unterbeton")
    End Sub

    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)

        Dim ParamsLong As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim ParamsDouble As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim ParamsString As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString

        Dim p() As Autodesk.Civil.DatabaseServices.Point
        Dim l() As Autodesk.Civil.DatabaseServices.Link
        Dim l_codes() As String
        Dim theta_, rinnentiefe, rinnenhoehe, aussenrinnenbreite, innenrinnenbreite, schlitzbreite, utk_höhe, rueck_breite, rueck_versatz, rueck_abtreppung, vorgabequerneigung As Double
        Dim seite, rueckenstuetze_vorderseite, rueckenstuetze_aussenseite, ueberhoehungsneigungVerwenden As Long
        Dim c_pt As Autodesk.Civil.DatabaseServices.PointCollection
        Dim c_link As Autodesk.Civil.DatabaseServices.LinkCollection
        Dim c_shape As Autodesk.Civil.DatabaseServices.ShapeCollection
        Dim p_codes() As String
        Dim l_links() As Autodesk.Civil.DatabaseServices.Link
        Dim dval As Double
        Dim hval As Double
        Dim seite_ As SByte
        Dim d_theta As Double
        Dim counter As Byte

        Dim i As Byte
        Dim k As Integer


        ' Each read is wrapped so that a missing or unreadable parameter falls back to its
        ' constant default instead of aborting the draw.
        Try
            seite = ParamsLong.Value("Side")
        Catch ex As Exception
            seite = seiteDefault
        End Try

        seite_ = 1
        ' seite_ multiplies every offset below, so Side = 1 produces the mirror image of the
        ' default section.
        If seite = 1 Then seite_ = -1 Else seite_ = 1
        Try
            rinnenhoehe = ParamsDouble.Value("rinnenhoehe")
        Catch ex As Exception
            rinnenhoehe = rinnenhoeheDefault
        End Try
        Try
            rinnentiefe = ParamsDouble.Value("rinnentiefe")
        Catch ex As Exception
            rinnentiefe = rinnentiefeDefault
        End Try
        Try
            aussenrinnenbreite = ParamsDouble.Value("rinnenbreiteAussen")
        Catch ex As Exception
            aussenrinnenbreite = rinnenbreiteAussenDefault
        End Try
        Try
            innenrinnenbreite = ParamsDouble.Value("rinnenbreiteInnen")
        Catch ex As Exception
            innenrinnenbreite = rinnenbreiteInnenDefault
        End Try
        Try
            schlitzbreite = ParamsDouble.Value("schlitzbreite")
        Catch ex As Exception
            schlitzbreite = schlitzbreiteDefault
        End Try
        Try
            rueckenstuetze_vorderseite = ParamsLong.Value("rueckenstuetzeVorderseite")
        Catch ex As Exception
            rueckenstuetze_vorderseite = rueckenstuetzeVorderseiteDefault
        End Try
        Try
            rueckenstuetze_aussenseite = ParamsLong.Value("rueckenstuetzeAussenseite")
        Catch ex As Exception
            rueckenstuetze_aussenseite = rueckenstuetzeAussenseiteDefault
        End Try
        Try
            utk_höhe = ParamsDouble.Value("dickeUnterbeton")
        Catch ex As Exception
            utk_höhe = dickeUnterbetonDefault
        End Try
        Try
            rueck_breite = ParamsDouble.Value("breiteRueckenstuetze")
        Catch ex As Exception
            rueck_breite = breiteRueckenstuetzeDefault
        End Try
        Try
            rueck_versatz = ParamsDouble.Value("versatzRueckenstuetze")
        Catch ex As Exception
            rueck_versatz = versatzRueckenstuetzeDefault
        End Try
        Try
            rueck_abtreppung = ParamsDouble.Value("abtreppungRueckenstuetze")
        Catch ex As Exception
            rueck_abtreppung = abtreppungRueckenstuetzeDefault
        End Try
        Try
            vorgabequerneigung = ParamsDouble.Value("vorgabequerneigung")
        Catch ex As Exception
            vorgabequerneigung = vorgabequerneigungDefault
        End Try
        Try
            ueberhoehungsneigungVerwenden = ParamsLong.Value("ueberhoehungsneigungVerwenden")
        Catch ex As Exception
            ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
        End Try

        ' The slope passed in is only a fallback; the helper's return value replaces it and is
        ' used for p22.
        vorgabequerneigung = Utilities.GetSlope(seite, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)

        ReDim l_codes(8)
        ReDim p_codes(9)


        ' On a failed read, l1 falls back to the same default as in GetInputParametersImplement
        ' and the rest to NONE.
        For i = 0 To 8
            Try
                l_codes(i) = ParamsString.Value("l" & (i + 1).ToString())
            Catch ex As Exception
                If i = 0 Then
                    l_codes(i) = "OK_Rinne,Planung"
                Else
                    l_codes(i) = "NONE"
                End If
            End Try
        Next

        For i = 0 To 9
            Try
                p_codes(i) = ParamsString.Value("p" & (i + 1).ToString())
            Catch ex As Exception
                p_codes(i) = "NONE"
            End Try
        Next

        ' Clamps run in dependency order: height first, then widths from outer to slot, since each
        ' is capped against the one before. Zero takes the default, negatives their absolute
        ' value.
        If rinnenhoehe = 0 Then rinnenhoehe = rinnenhoeheDefault
        If rinnenhoehe < 0 Then rinnenhoehe = -rinnenhoehe
        If rinnentiefe <= 0 Then rinnentiefe = rinnentiefeDefault
        ' Keeps the channel bottom at least 1 mm above the block base, e.g. depth 0.3 with height
        ' 0.25 becomes 0.249.
        If rinnentiefe > rinnenhoehe - 0.001 Then rinnentiefe = rinnenhoehe - 0.001

        If aussenrinnenbreite = 0 Then aussenrinnenbreite = rinnenbreiteAussenDefault
        If aussenrinnenbreite < 0 Then aussenrinnenbreite = -aussenrinnenbreite
        ' The outer width is capped against the height, not against another width.
        If aussenrinnenbreite > rinnenhoehe - 0.002 Then aussenrinnenbreite = rinnenhoehe - 0.002

        If innenrinnenbreite = 0 Then innenrinnenbreite = rinnenbreiteInnenDefault
        If innenrinnenbreite < 0 Then innenrinnenbreite = -innenrinnenbreite
        If innenrinnenbreite > aussenrinnenbreite - 0.002 Then innenrinnenbreite = aussenrinnenbreite - 0.002

        If schlitzbreite = 0 Then schlitzbreite = schlitzbreiteDefault
        If schlitzbreite < 0 Then schlitzbreite = -schlitzbreite
        ' Keeping the slot narrower than the inner width keeps schlitzbreite / innenrinnenbreite
        ' below 1, so the Acos below is defined.
        If schlitzbreite > innenrinnenbreite - 0.002 Then schlitzbreite = innenrinnenbreite - 0.002

        If utk_höhe = 0 Then utk_höhe = dickeUnterbetonDefault
        If utk_höhe < 0 Then utk_höhe = -utk_höhe

        If rueck_breite = 0 Then rueck_breite = breiteRueckenstuetzeDefault
        If rueck_breite < 0 Then rueck_breite = -rueck_breite

        If rueck_versatz = 0 Then rueck_versatz = versatzRueckenstuetzeDefault
        If rueck_versatz < 0 Then rueck_versatz = -rueck_versatz
        If rueck_versatz > rinnenhoehe Then rueck_versatz = rinnenhoehe

        If rueck_abtreppung = 0 Then rueck_abtreppung = abtreppungRueckenstuetzeDefault
        If rueck_abtreppung < 0 Then rueck_abtreppung = -rueck_abtreppung
        ' Caps the step so the ledge top at -(versatz + abtreppung) never falls below the block
        ' base at -rinnenhoehe.
        If rueck_abtreppung > rinnenhoehe - rueck_versatz Then rueck_abtreppung = rinnenhoehe - rueck_versatz

        c_pt = corridorState.Points

        dval = 0
        hval = 0

        ReDim p(24)

        ' p0 is the left lip of the slot; with defaults it sits at offset (0.2 - 0.02) / 2 = 0.09.
        dval = seite_ * (aussenrinnenbreite - schlitzbreite) * 0.5
        p(0) = c_pt.Add(dval, hval, "")
        dval = 0

        ' p1..p4 trace the block outline: top-inner, bottom-inner, bottom-outer, top-outer, e.g.
        ' (0,0), (0,-0.25), (0.2,-0.25), (0.2,0) with defaults.
        p(1) = c_pt.Add(dval, hval, "")
        hval = -rinnenhoehe

        p(2) = c_pt.Add(dval, hval, "")
        dval = seite_ * (aussenrinnenbreite)

        p(3) = c_pt.Add(dval, hval, "")
        hval = 0

        p(4) = c_pt.Add(dval, hval, "")

        ' Only p1..p4 get user codes here; p0 and the slot and arc points p5..p18 stay uncoded.
        For i = 0 To 3
            Utilities.AddCodeToPoint(c_pt, p(i + 1).Index, p_codes(i))
        Next

        ' p5 is the right lip of the slot, at 0.11 with defaults, so the slot is centred on
        ' aussenrinnenbreite / 2 with width schlitzbreite.
        dval = seite_ * (aussenrinnenbreite + schlitzbreite) * 0.5
        p(5) = c_pt.Add(dval, hval, "")
        Dim dy As Double
        Dim dz As Double
        ' Circle centre: halfway across the block, raised by the radius innenrinnenbreite / 2
        ' above the depth, so its lowest point lies exactly at -rinnentiefe. Defaults give centre
        ' (0.1, -0.12) and radius 0.08.
        dy = aussenrinnenbreite * 0.5
        dz = -rinnentiefe + innenrinnenbreite * 0.5
        ' cos(theta) * radius equals schlitzbreite / 2, so the arc starts directly below p5;
        ' defaults give Acos(0.125).
        theta_ = System.Math.Acos(schlitzbreite / innenrinnenbreite)
        ' The arc sweeps clockwise from theta to -pi - theta, where the cosine flips sign and the
        ' sine is unchanged, so the last point lies directly below p0 at the same height as the
        ' first.
        d_theta = (System.Math.PI + theta_ * 2) / 12

        ' Thirteen points p6..p18 split the sweep into 12 segments; with defaults p6 and p18 lie
        ' near elevation -0.041 at offsets 0.11 and 0.09.
        For i = 1 To 13
            dval = seite_ * (dy + System.Math.Cos(theta_) * innenrinnenbreite * 0.5)
            hval = dz + System.Math.Sin(theta_) * innenrinnenbreite * 0.5
            p(i + 5) = c_pt.Add(dval, hval, "")
            theta_ -= d_theta
        Next

        ' p19 starts the inner ledge on the block's inner wall at depth -rueck_versatz; p20 is
        ' that depth lowered by the step.
        dval = 0
        hval = -rueck_versatz
        p(19) = c_pt.Add(dval, hval, "")
        hval = hval - rueck_abtreppung
        ' When the flag is non-zero, dval keeps its value 0 and the ledge stays flush with the
        ' inner wall.
        If rueckenstuetze_vorderseite = 0 Then
            dval = -seite_ * rueck_breite
        Else
        End If
        p(20) = c_pt.Add(dval, hval, "")

        hval = -rinnenhoehe - utk_höhe
        ' p21 is the base's bottom corner under the inner ledge, at the block base minus the base
        ' thickness (-0.45 with defaults).
        p(21) = c_pt.Add(dval, hval, "")

        ' The outer ledge mirrors the inner one from the outer wall p4, extending away from the
        ' block when its flag is 0.
        dval = p(4).Offset
        hval = -rueck_versatz
        p(24) = c_pt.Add(dval, hval, "")
        hval = hval - rueck_abtreppung
        If rueckenstuetze_aussenseite = 0 Then
            dval = dval + seite_ * rueck_breite
        Else
        End If
        p(23) = c_pt.Add(dval, hval, "")

        ' The bedding base slopes by vorgabequerneigung across its full width. With the defaults,
        ' the width is 0.4 and the slope is -0.025, so p22 lies 0.01 below p21.
        hval = p(21).Elevation + System.Math.Abs(p(23).Offset - p(20).Offset) * vorgabequerneigung
        ' p22 reuses dval from p23, so it lies vertically under the outer ledge.
        p(22) = c_pt.Add(dval, hval, "")

        ' p_codes(4..9) go to p19..p24 in order.
        For i = 19 To 24
            Utilities.AddCodeToPoint(c_pt, p(i).Index, p_codes(i - 15))
        Next

        c_link = corridorState.Links

        Dim plink(1) As Autodesk.Civil.DatabaseServices.Point
        ReDim l(27)

        ' l0 spans the whole top p4 to p1 across the slot; it is coded but is not part of either
        ' shape.
        plink(0) = p(4)
        plink(1) = p(1)

        l(0) = c_link.Add(plink, "")
        plink(0) = p(1)
        plink(1) = p(2)
        l(1) = c_link.Add(plink, "")
        plink(0) = p(2)
        plink(1) = p(3)
        l(2) = c_link.Add(plink, "")
        plink(0) = p(3)
        plink(1) = p(4)
        l(3) = c_link.Add(plink, "")

        For k = 0 To 3
            Utilities.AddCodeToLink(c_link, l(k).Index, l_codes(k))
        Next

        plink(0) = p(4)
        plink(1) = p(5)

        l(4) = c_link.Add(plink, "")

        ' The two lip links l4 and l19 carry the same code as the top link l0.
        Utilities.AddCodeToLink(c_link, l(4).Index, l_codes(0))

        ' l5 is the right slot wall p5 to p6; l6..l17 follow the arc down to p18.
        For i = 5 To 17
            plink(0) = p(i)
            plink(1) = p(i + 1)
            l(i) = c_link.Add(plink, "")
        Next
        ' l18 closes the slot's left wall back up to p0.
        plink(0) = p(18)
        plink(1) = p(0)
        l(18) = c_link.Add(plink, "")

        plink(0) = p(0)
        plink(1) = p(1)

        l(19) = c_link.Add(plink, "")

        Utilities.AddCodeToLink(c_link, l(19).Index, l_codes(0))

        ' l20..l24 run the base outline p19 to p20 to p21 to p22 to p23 to p24, coded by
        ' l_codes(4..8).
        plink(0) = p(19)
        plink(1) = p(20)
        l(20) = c_link.Add(plink, "")
        plink(0) = p(20)
        plink(1) = p(21)
        l(21) = c_link.Add(plink, "")
        plink(0) = p(21)
        plink(1) = p(22)
        l(22) = c_link.Add(plink, "")
        plink(0) = p(22)
        plink(1) = p(23)
        l(23) = c_link.Add(plink, "")
        plink(0) = p(23)
        plink(1) = p(24)
        l(24) = c_link.Add(plink, "")

        For i = 0 To 4
            Utilities.AddCodeToLink(c_link, l(i + 20).Index, l_codes(i + 4))
        Next
        ' l25..l27 close the base ring through the block's bottom edge, so the base and the block
        ' share the p2-p3 edge.
        plink(0) = p(24)
        plink(1) = p(3)
        l(25) = c_link.Add(plink, "")
        plink(0) = p(3)
        plink(1) = p(2)
        l(26) = c_link.Add(plink, "")
        plink(0) = p(2)
        plink(1) = p(19)
        l(27) = c_link.Add(plink, "")

        c_shape = corridorState.Shapes
        'this subassembly will draw two shapes
        ReDim l_links(18)

        ' l1..l19 form one closed ring p1, p2, p3, p4, p5, the arc, p18, p0, back to p1, so the
        ' block shape contains the channel as a cut-out.
        For k = 0 To 18
            l_links(k) = l(k + 1)
        Next

        c_shape.Add(l_links, ParamsString.Value("s1")) 'Bordstein
        ReDim l_links(7)

        ' l20..l27 form the closed base ring starting and ending at p19.
        For k = 0 To 7
            l_links(k) = l(k + 20)
        Next

        c_shape.Add(l_links, ParamsString.Value("s2")) 'Unterbeton

        ' After drawing, the same parameter names and defaults as in GetInputParametersImplement
        ' are added once more.
        ParamsLong.Add("Side", seiteDefault)
        ParamsDouble.Add("rinnenhoehe", rinnenhoeheDefault)

        ParamsDouble.Add("rinnentiefe", rinnentiefeDefault)

        ParamsDouble.Add("rinnenbreiteAussen", rinnenbreiteAussenDefault)

        ParamsDouble.Add("rinnenbreiteInnen", rinnenbreiteInnenDefault)

        ParamsDouble.Add("schlitzbreite", schlitzbreiteDefault)

        ParamsLong.Add("rueckenstuetzeVorderseite", rueckenstuetzeVorderseiteDefault)

        ParamsLong.Add("rueckenstuetzeAussenseite", rueckenstuetzeAussenseiteDefault)

        ParamsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)

        ParamsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)

        ParamsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)

        ParamsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)

        ParamsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)

        ParamsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        ParamsString = corridorState.ParamsString

        For counter = 0 To 8
            If counter = 0 Then
                ParamsString.Add("l" & (counter + 1).ToString(), "OK_Rinne,Planung")
            Else
                ParamsString.Add("l" & (counter + 1).ToString(), "NONE")
            End If
        Next

        For counter = 0 To 9
            ParamsString.Add("p" & (counter + 1).ToString(), "NONE")
        Next

        ParamsString.Add("s1", "Bordstein")
        ParamsString.Add("s2", "Unterbeton")

    End Sub

End Class
