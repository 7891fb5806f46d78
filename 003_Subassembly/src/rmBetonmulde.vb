' Builds a corridor cross-section: a rectangular block whose top has a dip between two side
' strips, resting on a lower layer whose bottom edge follows a cross slope.
' GetInputParametersImplement registers the side, dimension, slope and code parameters with their
' defaults. DrawImplement reads them back under the same keys, falls back to the constants when a
' read fails, and corrects invalid values. It then adds fourteen points, sixteen links and two
' shapes to the corridor state. The dip is flat, circular or parabolic depending on its depth
' compared with its half-span, and a Side value of 1 mirrors every x offset.
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

''' <summary>
''' The constants serve both as registered defaults and as fallbacks when a read fails or a value is
''' zero; offsets are measured from the origin, where p(8) sits.
''' </summary>
Public Class rmBetonmulde
    Inherits SATemplate
    ' Defaultwerte fuer alle Berechnungen

    Const seiteDefault As Integer = 0        ' Standard bei Pars=0
    ' Erstes Pars
    ' Zweites Pars
    Const muldenhoeheDefault As Double = 0.15    ' Standard bei Pars=0
    ''' <summary>
    ''' Depth is later clamped below the height, so with the default height the dip can be at most
    ''' 0.149 deep.
    ''' </summary>
    Const muldentiefeDefault As Double = 0.03    ' Standard bei Pars=0
    Const muldenbreiteDefault As Double = 0.4    ' Standard bei Pars=0
    ''' <summary>
    ''' The side strip is later kept below half the width, leaving a positive span for the dip.
    ''' </summary>
    Const seitenbreiteDefault As Double = 0.03   ' Standard bei Pars=0
    Const dickeUnterbetonDefault As Double = 0.2 ' Standard bei Pars=0
    ' Drittes Pars
    Const vorgabequerneigungDefault As Double = -0.025     ' Standard bei Pars=0
    ' Viertes Pars
    Const ueberhoehungsneigungVerwendenDefault As Integer = 0 ' Standard bei Pars=0

    ''' <summary>
    ''' Calls the base registration first, then adds each input under the exact key DrawImplement
    ''' reads, so a renamed key here needs the same change there.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetInputParametersImplement(corridorState)

        ' Add default parameter values

        ' Weg in Blickrichtung
        corridorState.ParamsLong.Add("Side", seiteDefault)
        corridorState.ParamsDouble.Add("muldenhoehe", muldenhoeheDefault)
        corridorState.ParamsDouble.Add("muldentiefe", muldentiefeDefault)
        corridorState.ParamsDouble.Add("muldenbreite", muldenbreiteDefault)
        corridorState.ParamsDouble.Add("seitenbreite", seitenbreiteDefault)
        corridorState.ParamsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
        corridorState.ParamsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
        corridorState.ParamsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
        ' The Byte loop registers l1 to l7; DrawImplement uses l1 for the top links, l2 to l4 for
        ' the three block sides and l5 to l7 for the lower layer edges.
        For index As Byte = 0 To 7 - 1
            If index = 0 Then
                corridorState.ParamsString.Add("l" & (index + 1).ToString(), "OK_Mulde,Planung")
            Else
                corridorState.ParamsString.Add("l" & (index + 1).ToString(), "NONE")
            End If
        Next
        ' p1 to p6 become the point codes of p(8) through p(13).
        For index As Byte = 0 To 5
            corridorState.ParamsString.Add("p" & (index + 1).ToString(), "NONE")
        Next
        ' Codes
        corridorState.ParamsString.Add("s1", "Bordstein")        ' Betonbordstein
        ' s1 and s2 are the shape codes for the block and for the lower layer.
        corridorState.ParamsString.Add("s2", "Unterbeton")        ' Unterbeton
    End Sub

    ''' <summary>
    ''' Reads and corrects parameters, builds p(0) to p(7) along the dipped top from the outer rim
    ''' inward, then the block corners p(8) to p(11) and the lower corners p(12) and p(13), and
    ''' closes two link loops into shapes.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)
        Dim muldenhoehe As Double
        Dim muldentiefe As Double
        Dim muldenbreite As Double
        Dim seitenbreite As Double
        Dim dickeUnterbeton As Double
        Dim vorgabequerneigung As Double
        Dim ueberhoehungsneigungVerwenden As Long           ' 1=ja, 0= nein
        Dim Seite As Long
        ' Multiplies every x offset, so one set of formulas serves both sides.
        Dim vorzeichen As SByte
        Dim hoehendifferenz As Double

        ' Vorgabeparameter
        Dim hz(6) As String     ' Codes der Hoehenlinien
        Dim pz(5) As String     ' Codes der Punkte

        Dim delta_x As Double
        Dim index As Byte
        ' Properties fuer DBs
        Dim p(13) As Point     ' 14 Punkte

        Dim parms As ParamDoubleCollection = corridorState.ParamsDouble
        Dim paramsL As ParamLongCollection = corridorState.ParamsLong

        Dim paramsString As ParamStringCollection = corridorState.ParamsString
        Dim MyShapesCollection As ShapeCollection

        ' Übernahme der Parameter
        Try
            ' A failed read, such as a missing key, falls back to the default constant; the same
            ' pattern repeats for each value below.
            Seite = paramsL.Value("Side")
        Catch
            Seite = seiteDefault
        End Try
        vorzeichen = 1
        ' Only the value 1 mirrors; any other value, including the default 0, keeps positive
        ' offsets.
        If Seite = 1 Then
            vorzeichen = -1
        Else
            vorzeichen = 1
        End If

        Try             ' Parameter abholen; wenn fehlerhaft, dafuer Default-Wert einsetzen
            muldenhoehe = parms.Value("muldenhoehe")
        Catch
            muldenhoehe = muldenhoeheDefault
        End Try

        Try
            muldentiefe = parms.Value("muldentiefe")
        Catch
            muldentiefe = muldentiefeDefault
        End Try

        Try
            muldenbreite = parms.Value("muldenbreite")
        Catch
            muldenbreite = muldenbreiteDefault
        End Try

        Try
            seitenbreite = parms.Value("seitenbreite")
        Catch
            seitenbreite = seitenbreiteDefault
        End Try

        Try
            dickeUnterbeton = parms.Value("dickeUnterbeton")
        Catch
            dickeUnterbeton = dickeUnterbetonDefault
        End Try

        Try
            vorgabequerneigung = parms.Value("vorgabequerneigung")
        Catch
            vorgabequerneigung = vorgabequerneigungDefault
        End Try
        Try
            ueberhoehungsneigungVerwenden = paramsL.Value("ueberhoehungsneigungVerwenden")
        Catch
            ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
        End Try
        ' The slope returned here is the one that tilts the lower layer's bottom edge at p(13).
        vorgabequerneigung = Utilities.GetSlope(Seite, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)
        ' ändert nur Parameter oder überschreibt mit Superelevation, wenn vorhanden 

        ' Abholen der Export-Codes
        ' Abholen der Vorgabeparameter
        ' Damit vorgabeparameter über Assembly Properties editieerbar sind

        For index = 0 To 7 - 1
            Try
                ' hz(0) to hz(6) map to l1 to l7; a failed read restores the registered default.
                hz(index) = paramsString.Value("l" & (index + 1).ToString())
            Catch
                If index = 0 Then
                    hz(index) = "OK_Mulde,Planung"
                Else
                    hz(index) = "NONE"
                End If
            End Try
        Next
        For index = 0 To 5
            Try
                pz(index) = paramsString.Value("p" & (index + 1).ToString())
            Catch
                pz(index) = "NONE"
            End Try
        Next

        ' Defaults überschreiben, wenn fehlerhafte Werte beim Übergabe
        If muldenhoehe = 0.0F Then muldenhoehe = muldenhoeheDefault
        ' Corrections run in dependency order, height first, then depth and width against height
        ' and side width against width, so each check sees an already corrected value.
        If muldenhoehe < 0.0F Then muldenhoehe = -muldenhoehe
        ' A zero depth is kept and selects the flat branch below.
        If muldentiefe < 0.0F Then muldentiefe = -muldentiefe
        ' Example: height 0.15 with depth 0.2 gives depth 0.149.
        If muldentiefe >= muldenhoehe Then muldentiefe = muldenhoehe - 0.001

        If muldenbreite = 0.0F Then muldenbreite = muldenbreiteDefault
        If muldenbreite < 0.0F Then muldenbreite = -muldenbreite
        ' Example: width 0.1 with height 0.15 becomes 0.15.
        If muldenbreite < muldenhoehe Then muldenbreite = muldenhoehe

        If seitenbreite = 0.0F Then seitenbreite = seitenbreiteDefault
        If seitenbreite < 0.0F Then seitenbreite = -seitenbreite
        ' With width 0.4, any side width of 0.2 or more becomes 0.199.
        If seitenbreite >= (muldenbreite * 0.5F) Then seitenbreite = (muldenbreite * 0.5F) - 0.001

        If dickeUnterbeton = 0.0F Then dickeUnterbeton = dickeUnterbetonDefault
        If dickeUnterbeton < 0.0F Then dickeUnterbeton = -dickeUnterbeton
        ' Korrektur Ende

        Dim g_winkel As Double  ' Alpha Winkel (falls Bogen)

        Dim schrittweite As Double
        Dim delta_alpha As Double
        Dim mittelpunkt_x As Double
        Dim radius As Double
        Dim mittelpunkt_y As Double

        ' Punkt 0 aufnehmen (erster Punkt)
        delta_x = vorzeichen * (muldenbreite - seitenbreite)
        hoehendifferenz = 0.0F
        ' p(0) is the outer rim of the dip, at width minus side width from the origin.
        p(0) = corridorState.Points.Add(delta_x, hoehendifferenz, "")

        ' Berechnen Punkt 3-0
        If muldentiefe = 0.0F Then
            ' Seven equal steps span the dip, so six interior points are placed and the seventh
            ' step lands on p(7); defaults give a step of 0.34/7 ≈ 0.0486 and a first point at
            ' 0.3214.
            schrittweite = (muldenbreite - (2 * seitenbreite)) / 7.0F
            For index = 1 To 6
                delta_x = delta_x - (vorzeichen * schrittweite)
                p(index) = corridorState.Points.Add(delta_x, hoehendifferenz, "")
            Next
        ElseIf muldentiefe <= (muldenbreite / 2.0F) - seitenbreite Then
            ' Circle variant
            ' a
            mittelpunkt_x = (muldenbreite * 0.5F)
            ' Hoehe des Mittelpunkts
            mittelpunkt_y = ((muldenbreite * 0.5F) - seitenbreite) ^ 2.0F / (2.0F * muldentiefe) - muldentiefe / 2.0F
            ' radius
            radius = mittelpunkt_y + muldentiefe

            ' Circle variant
            g_winkel = Math.Acos(((muldenbreite * 0.5F) - seitenbreite) / radius)
            ' radius is R, and mittelpunkt_y = R − depth is the height of the centre above
            ' the top line at mid-width. The arc therefore meets height 0 at both rims and
            ' −depth at mid-width. It sweeps from the acos angle to π minus that angle in 7
            ' equal steps. This branch only runs when depth ≤ half-span, so the arc is at most
            ' a semicircle. With the defaults (half-span 0.17, depth 0.03), mittelpunkt_y ≈ 0.4667
            ' and radius ≈ 0.4967.
            delta_alpha = 2.0F * (Math.PI / 2.0F - g_winkel) / 7.0F

            ' Adds delta_alpha six times from the rim angle; as the angle grows its cosine falls,
            ' so x moves from the outer rim toward the inner one.
            For index = 1 To 6
                g_winkel = g_winkel + delta_alpha
                ' mittelpunkt_x carries no sign; vorzeichen is applied to the whole offset, so the
                ' centre is mirrored with the points.
                delta_x = vorzeichen * (mittelpunkt_x + Math.Cos(g_winkel) * radius)
                hoehendifferenz = mittelpunkt_y - Math.Sin(g_winkel) * radius

                p(index) = corridorState.Points.Add(delta_x, hoehendifferenz, "")
            Next
        Else
            ' Parabola variant
            schrittweite = (muldenbreite - (2.0F * seitenbreite)) / 7.0F
            ' Parabola branch, reached when depth exceeds the half-span, where a circle through
            ' both rims and the bottom would need more than a semicircle; x steps exactly as in
            ' the flat case.
            For index = 1 To 6
                delta_x = delta_x - (vorzeichen * schrittweite)
                ' Factors as 4·depth·(x − v·s)(x − v·(B − s)) / (B − 2s)², zero at both rims and
                ' −depth at mid-width for either sign v. Example with B 0.4, s 0.03, depth 0.2:
                ' first x 0.3214 gives a height of about −0.098.
                hoehendifferenz = (4.0F * muldentiefe * delta_x ^ 2.0F - vorzeichen * (4.0F * muldenbreite * muldentiefe) * delta_x + 4.0F * (muldenbreite - seitenbreite) * seitenbreite * muldentiefe) / (muldenbreite - 2.0F * seitenbreite) ^ 2.0F
                p(index) = corridorState.Points.Add(delta_x, hoehendifferenz, "")
            Next
        End If

        ' Punkt 3
        delta_x = vorzeichen * seitenbreite
        hoehendifferenz = 0.0F
        ' p(7) is the inner rim, where the dip ends.
        p(7) = corridorState.Points.Add(delta_x, hoehendifferenz, "")
        ' Punkt 0 aufnehmen
        delta_x = 0.0F
        ' p(8) is the top corner at the origin.
        p(8) = corridorState.Points.Add(delta_x, hoehendifferenz, "")
        ' Punkt 0M aufnehmen
        hoehendifferenz = -muldenhoehe
        ' p(9) is the bottom corner below the origin.
        p(9) = corridorState.Points.Add(delta_x, hoehendifferenz, "")

        ' Punkt 3M aufnehmen
        delta_x = vorzeichen * muldenbreite
        ' p(10) is the bottom outer corner.
        p(10) = corridorState.Points.Add(delta_x, hoehendifferenz, "")
        ' Punkt 3 aufnehmen
        hoehendifferenz = 0.0F
        ' p(11) is the top outer corner; its link to p(0) forms the outer side strip.
        p(11) = corridorState.Points.Add(delta_x, hoehendifferenz, "")
        ' Punkt 0U aufnehmen
        delta_x = 0.0F
        hoehendifferenz = -(muldenhoehe + dickeUnterbeton)
        ' p(12) lies below p(9) by the lower layer thickness.
        p(12) = corridorState.Points.Add(delta_x, hoehendifferenz, "")
        ' Punkt 3U aufnehmen
        delta_x = vorzeichen * muldenbreite
        hoehendifferenz = hoehendifferenz + vorgabequerneigung * muldenbreite
        ' Only this corner follows the slope; with defaults and an unchanged slope, −0.35 +
        ' (−0.025 · 0.4) = −0.36.
        p(13) = corridorState.Points.Add(delta_x, hoehendifferenz, "")

        ' Codes der Punkte 8-13
        For index = 8 To 13
            ' pz(0) to pz(5) go to p(8) through p(13); the points on the dipped top stay uncoded.
            Utilities.AddCodeToPoint(corridorState.Points, p(index).Index, pz(index - 8))
        Next

        Dim links As LinkCollection = corridorState.Links
        Dim co() As Point

        ' Holds the two end points and is refilled before each links.Add call.
        ReDim co(1)    ' 2 points

        Dim l1(11) As Link    ' 9 Haupt-Links + 3 Hoehenlinien
        Dim l2(3) As Link    ' 4 Spezial-Links

        ' Linien anlegen und Codes zuweisen

        ' Superlink erzeugen (durch mehrere Einzellinien)

        co(0) = p(11)
        co(1) = p(0)
        ' l1(0) runs from p(11) to p(0); the loop then chains p(0) through p(8), nine links over
        ' the whole top surface.
        l1(0) = links.Add(co, "")
        For index = 1 To 8
            co(0) = p(index - 1)
            co(1) = p(index)
            l1(index) = links.Add(co, "")
        Next
        'Code
        For index = 0 To 8
            ' All nine top links get the code l1.
            Utilities.AddCodeToLink(links, l1(index).Index, hz(0))
        Next
        ' Hoehenlinien 0-0M, 0M-3M, 3M-3
        co(0) = p(8)
        co(1) = p(9)
        ' l1(9) to l1(11) run down the inner side, along the bottom and up the outer side, closing
        ' l1 into one loop for shape s1.
        l1(9) = links.Add(co, "")
        co(0) = p(9)
        co(1) = p(10)
        l1(10) = links.Add(co, "")
        co(0) = p(10)
        co(1) = p(11)
        l1(11) = links.Add(co, "")

        For index = 1 To 3
            ' Assigns hz(1) to hz(3), the codes l2 to l4.
            Utilities.AddCodeToLink(links, l1(index + 8).Index, hz(index))
        Next

        ' ------- Unterbeton 0M-0U, 0U-3U, 3U-3M
        co(0) = p(9)
        co(1) = p(12)
        ' The lower layer loop runs p(9), p(12), p(13), p(10).
        l2(0) = links.Add(co, "")
        co(0) = p(12)
        co(1) = p(13)
        l2(1) = links.Add(co, "")
        co(0) = p(13)
        co(1) = p(10)
        l2(2) = links.Add(co, "")

        For index = 0 To 2
            ' Assigns hz(4) to hz(6), the codes l5 to l7.
            Utilities.AddCodeToLink(links, l2(index).Index, hz(4 + index))
        Next

        co(0) = p(10)
        co(1) = p(9)
        ' This closing link stays uncoded; it covers the same edge as l1(10) in reverse, so the
        ' lower layer forms its own closed loop.
        l2(3) = links.Add(co, "")

        MyShapesCollection = corridorState.Shapes
        ' Each shape takes its link array as built; s1 and s2 are read without a fallback, unlike
        ' the other parameters.
        MyShapesCollection.Add(l1, paramsString.Value("s1"))
        MyShapesCollection.Add(l2, paramsString.Value("s2"))

        ' Take existing default parameter values
        ' Weg in Blickrichtung
        corridorState.ParamsLong.Add("Side", seiteDefault)
        ' Repeats the registrations of GetInputParametersImplement with the same keys and default
        ' values.
        corridorState.ParamsDouble.Add("muldenhoehe", muldenhoeheDefault)
        corridorState.ParamsDouble.Add("muldentiefe", muldentiefeDefault)
        corridorState.ParamsDouble.Add("muldenbreite", muldenbreiteDefault)
        corridorState.ParamsDouble.Add("seitenbreite", seitenbreiteDefault)
        corridorState.ParamsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
        corridorState.ParamsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
        corridorState.ParamsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
        ' Fetches the string collection again from corridorState before adding to it.
        paramsString = corridorState.ParamsString
        For index = 0 To 7 - 1
            If index = 0 Then
                paramsString.Add("l" & (index + 1).ToString(), "OK_Mulde,Planung")
            Else
                paramsString.Add("l" & (index + 1).ToString(), "NONE")
            End If
        Next
        For index = 0 To 5
            paramsString.Add("p" & (index + 1).ToString(), "NONE")
        Next
        ' Codes
        paramsString.Add("s1", "Bordstein")        ' Betonbordstein
        paramsString.Add("s2", "Unterbeton")        ' Unterbeton
    End Sub
End Class
