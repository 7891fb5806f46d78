' Builds a curb-and-trough cross-section as a Civil 3D subassembly from three closed shapes: a
' trough body with a curved bottom, a curb body with a chamfer, and an underlying body with a
' stepped back. GetInputParametersImplement registers the side, fourteen double values, a
' superelevation flag, link codes l1–l13, point codes p1–p13 and shape codes s1–s3. DrawImplement
' reads these back with per-value fallbacks and normalizes them so the geometry stays ordered. It
' then adds 21 points, 23 links and 3 shapes to the CorridorState collections, and finally re-adds
' the defaults. For side 1, every x offset is mirrored through faktor.
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

Imports GermanSubassemblies


''' <summary>
''' Only the two SATemplate hooks are overridden, and all drawing state lives in locals of
''' DrawImplement, so the class keeps no per-instance data beyond its constants.
''' </summary>
Public Class KombinationBordFaseBetonmulde

  Inherits SATemplate


  ''' <summary>
  ''' These defaults serve as the fallback when a parameter lookup fails in DrawImplement, and most
  ''' also replace a zero entry there; muldentiefe is the exception, since zero is a valid depth
  ''' that selects the straight bottom.
  ''' </summary>
  Private Const seiteDefault As Integer = 0 '0...rechts 1...links
  Private Const bordhoeheDefault As Double = 0.3
  Private Const hoeheDerFaseDefault As Double = 0.12
  Private Const auftrittshoeheDefault As Double = 0.12
  Private Const bordbreiteDefault As Double = 0.15
  Private Const breiteFaseDefault As Double = 0.03
  Private Const muldenhoeheDefault As Double = 0.15
  Private Const muldentiefeDefault As Double = 0.03
  Private Const muldenbreiteDefault As Double = 0.4
  Private Const seitenbreiteDefault As Double = 0.03
  Private Const dickeUnterbetonDefault As Double = 0.2
  Private Const breiteRueckenstuetzeDefault As Double = 0.1
  Private Const versatzRueckenstuetzeDefault As Double = 0.11
  Private Const abtreppungRueckenstuetzeDefault As Double = 0.03
  Private Const vorgabequerneigungDefault As Double = -0.025
  Private Const ueberhoehungsneigungVerwendenDefault As Integer = 0

  Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
    ' Base registration runs first, then this subassembly's own entries are added to the same
    ' collections.
    MyBase.GetInputParametersImplement(corridorState)
    Dim paramsL As ParamLongCollection = corridorState.ParamsLong
    Dim paramsD As ParamDoubleCollection = corridorState.ParamsDouble

    paramsL.Add("Side", seiteDefault) '0...rechts 1...links

    paramsD.Add("bordhoehe", bordhoeheDefault)
    paramsD.Add("hoeheDerFase", hoeheDerFaseDefault)
    paramsD.Add("auftrittshoehe", auftrittshoeheDefault)
    paramsD.Add("bordbreite", bordbreiteDefault)
    paramsD.Add("breiteFase", breiteFaseDefault)
    paramsD.Add("muldenhoehe", muldenhoeheDefault)
    paramsD.Add("muldentiefe", muldentiefeDefault)
    paramsD.Add("muldenbreite", muldenbreiteDefault)
    paramsD.Add("seitenbreite", seitenbreiteDefault)
    paramsD.Add("dickeUnterbeton", dickeUnterbetonDefault)
    paramsD.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
    paramsD.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
    paramsD.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
    paramsD.Add("vorgabequerneigung", vorgabequerneigungDefault)

    paramsL.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

    Dim sCodes = corridorState.ParamsString
    ' The index i is zero-based and the registered name is i+1, so array slot l(i) in
    ' DrawImplement reads "l{i+1}". Only l2 and l6 get a code other than NONE.
    For i As Byte = 0 To 12
      Select Case i
        Case 1
          sCodes.Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")
        Case 5
          sCodes.Add("l" & (i + 1).ToString, "OK_Fertigteilmulde,Planung")
        Case Else
          sCodes.Add("l" & (i + 1).ToString, "NONE")
      End Select
      sCodes.Add("p" & (i + 1).ToString, "NONE")
    Next i

    ' s1 to s3 name the three shapes built at the end of DrawImplement.
    sCodes.Add("s1", "Bordstein")
    sCodes.Add("s2", "Unterbeton")
    sCodes.Add("s3", "Fertigteilmulde")

  End Sub

  Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)
    Dim paramsL As ParamLongCollection = corridorState.ParamsLong
    Dim paramsD As ParamDoubleCollection = corridorState.ParamsDouble
    Dim sCodes As ParamStringCollection = corridorState.ParamsString

    Dim bordhoehe As Double
    Dim hoeheDerFase As Double
    Dim auftrittshoehe As Double
    Dim bordbreite As Double
    Dim breiteFase As Double
    Dim muldenbreite As Double
    Dim muldenhoehe As Double
    Dim muldentiefe As Double
    Dim seitenbreite As Double
    Dim dickeUnterbeton As Double
    Dim breiteRueckenstuetze As Double
    Dim versatzRueckenstuetze As Double
    Dim abtreppungRueckenstuetze As Double
    Dim vorgabequerneigung As Double
    Dim ueberhoehungsneigungVerwenden As Long

    Dim side As Long
    ' Each lookup is wrapped so that a missing or unreadable entry falls back to its default
    ' instead of aborting the draw.
    Try
      side = paramsL.Value("Side")
    Catch
      side = seiteDefault '0...rechts 1...links
    End Try

    ' Only side 1 gives -1; any other side value draws to the right. Every x coordinate below is
    ' multiplied by faktor or copied from an already mirrored point.
    Dim faktor As SByte = 1
    If side = 1 Then faktor = -1 Else faktor = 1

    Try
      bordhoehe = paramsD.Value("bordhoehe")
    Catch
      bordhoehe = bordhoeheDefault
    End Try
    Try
      hoeheDerFase = paramsD.Value("hoeheDerFase")
    Catch
      hoeheDerFase = hoeheDerFaseDefault
    End Try
    Try
      auftrittshoehe = paramsD.Value("auftrittshoehe")
    Catch
      auftrittshoehe = auftrittshoeheDefault
    End Try
    Try
      bordbreite = paramsD.Value("bordbreite")
    Catch
      bordbreite = bordbreiteDefault
    End Try
    Try
      breiteFase = paramsD.Value("breiteFase")
    Catch
      breiteFase = breiteFaseDefault
    End Try
    Try
      muldenhoehe = paramsD.Value("muldenhoehe")
    Catch
      muldenhoehe = muldenhoeheDefault
    End Try
    Try
      muldentiefe = paramsD.Value("muldentiefe")
    Catch
      muldentiefe = muldentiefeDefault
    End Try
    Try
      muldenbreite = paramsD.Value("muldenbreite")
    Catch
      muldenbreite = muldenbreiteDefault
    End Try
    Try
      seitenbreite = paramsD.Value("seitenbreite")
    Catch
      seitenbreite = seitenbreiteDefault
    End Try
    Try
      dickeUnterbeton = paramsD.Value("dickeUnterbeton")
    Catch
      dickeUnterbeton = dickeUnterbetonDefault
    End Try
    Try
      breiteRueckenstuetze = paramsD.Value("breiteRueckenstuetze")
    Catch
      breiteRueckenstuetze = breiteRueckenstuetzeDefault
    End Try
    Try
      versatzRueckenstuetze = paramsD.Value("versatzRueckenstuetze")
    Catch
      versatzRueckenstuetze = versatzRueckenstuetzeDefault
    End Try
    Try
      abtreppungRueckenstuetze = paramsD.Value("abtreppungRueckenstuetze")
    Catch
      abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
    End Try
    Try
      vorgabequerneigung = paramsD.Value("vorgabequerneigung")
    Catch
      vorgabequerneigung = vorgabequerneigungDefault
    End Try
    Try
      ueberhoehungsneigungVerwenden = paramsL.Value("ueberhoehungsneigungVerwenden")
    Catch
      ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
    End Try

    ' The value returned by Utilities.GetSlope replaces the entered slope, and it is used only for
    ' the height of ptb(18).
    vorgabequerneigung = Utilities.GetSlope(side, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)

    Dim l(12) As String
    Dim p(12) As String
    ' Codes are read with the same fallbacks that registration uses.
    For i As Byte = 0 To 12
      Try
        l(i) = sCodes.Value("l" & (i + 1).ToString)
      Catch
        Select Case i
          Case 1
            l(i) = "OK_Bordstein,Planung"
          Case 5
            l(5) = "OK_Fertigteilmulde,Planung"
          Case Else
            l(i) = "NONE"
        End Select
      End Try
      Try
        p(i) = sCodes.Value("p" & (i + 1).ToString)
      Catch
        p(i) = "NONE"
      End Try
    Next i

    'default for bordhoehe
    If bordhoehe = 0 Then bordhoehe = bordhoeheDefault
    ' Negative entries become their absolute value and zero takes the default. Later clamps
    ' compare against values already normalized, so order matters here: bordhoehe before its
    ' dependents, dickeUnterbeton before muldenhoehe, and muldenhoehe before muldentiefe and
    ' muldenbreite.
    If bordhoehe < 0 Then bordhoehe = -bordhoehe

    'default for hoeheDerFase
    If hoeheDerFase = 0 Then hoeheDerFase = hoeheDerFaseDefault
    If hoeheDerFase < 0 Then hoeheDerFase = -hoeheDerFase
    ' Keeps ptb(12) at auftrittshoehe - hoeheDerFase above ptb(16) at auftrittshoehe - bordhoehe;
    ' the 0.001 margin prevents coincident points. For example, 0.35 against bordhoehe 0.3 becomes
    ' 0.299.
    If hoeheDerFase >= bordhoehe Then hoeheDerFase = bordhoehe - 0.001

    'default for auftrittshoehe
    If auftrittshoehe = 0 Then auftrittshoehe = auftrittshoeheDefault
    If auftrittshoehe < 0 Then auftrittshoehe = -auftrittshoehe
    ' Keeps the curb bottom, auftrittshoehe - bordhoehe, below the trough top at y = 0.
    If auftrittshoehe >= bordhoehe Then auftrittshoehe = bordhoehe - 0.001

    'default for bordbreite
    If bordbreite = 0 Then bordbreite = bordbreiteDefault
    If bordbreite < 0 Then bordbreite = -bordbreite

    'default for breiteFase
    If breiteFase = 0 Then breiteFase = breiteFaseDefault
    If breiteFase < 0 Then breiteFase = -breiteFase
    ' Keeps the chamfer top ptb(13) between the front face and the back edge ptb(14).
    If breiteFase >= bordbreite Then breiteFase = bordbreite - 0.001

    'default for dickeUnterbeton
    If dickeUnterbeton = 0 Then dickeUnterbeton = dickeUnterbetonDefault
    If dickeUnterbeton < 0 Then dickeUnterbeton = -dickeUnterbeton

    'default for muldenhoehe
    If muldenhoehe = 0 Then muldenhoehe = muldenhoeheDefault
    If muldenhoehe < 0 Then muldenhoehe = -muldenhoehe
    ' Keeps ptb(9) at y = -muldenhoehe above ptb(17) at auftrittshoehe - bordhoehe -
    ' dickeUnterbeton on the x = 0 line; with the defaults the limit is 0.3 + 0.2 - 0.12 = 0.38.
    If muldenhoehe >= bordhoehe + dickeUnterbeton - auftrittshoehe Then muldenhoehe = bordhoehe + dickeUnterbeton - auftrittshoehe - 0.001

    'default for muldentiefe
    If muldentiefe < 0 Then muldentiefe = -muldentiefe
    ' With no zero check, a depth of 0 survives and selects the straight-bottom case below.
    If muldentiefe >= muldenhoehe Then muldentiefe = muldenhoehe - 0.001

    'default for muldenbreite
    If muldenbreite = 0 Then muldenbreite = muldenbreiteDefault
    If muldenbreite < 0 Then muldenbreite = -muldenbreite
    If muldenbreite < muldenhoehe Then muldenbreite = muldenhoehe

    'default for seitenbreite
    If seitenbreite = 0 Then seitenbreite = seitenbreiteDefault
    If seitenbreite < 0 Then seitenbreite = -seitenbreite
    ' Caps seitenbreite at half of muldenbreite so that the bottom ends ptb(0) and ptb(7) never
    ' cross; at exactly half they coincide, which the first geometry case handles.
    If seitenbreite > muldenbreite * 0.5 Then seitenbreite = muldenbreite * 0.5

    'default for breiteRueckenstuetze
    If breiteRueckenstuetze = 0 Then breiteRueckenstuetze = breiteRueckenstuetzeDefault
    If breiteRueckenstuetze < 0 Then breiteRueckenstuetze = -breiteRueckenstuetze

    'default for versatzRueckenstuetze
    If versatzRueckenstuetze = 0 Then versatzRueckenstuetze = versatzRueckenstuetzeDefault
    If versatzRueckenstuetze < 0 Then versatzRueckenstuetze = -versatzRueckenstuetze
    ' Keeps ptb(20) at auftrittshoehe - versatzRueckenstuetze above the curb bottom.
    If versatzRueckenstuetze >= bordhoehe Then versatzRueckenstuetze = bordhoehe - 0.001

    'default for abtreppungRueckenstuetze
    If abtreppungRueckenstuetze = 0 Then abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
    If abtreppungRueckenstuetze < 0 Then abtreppungRueckenstuetze = -abtreppungRueckenstuetze
    ' Keeps ptb(19) above the curb-bottom level; with the defaults the limit is 0.3 - 0.11 = 0.19.
    If abtreppungRueckenstuetze >= bordhoehe - versatzRueckenstuetze Then abtreppungRueckenstuetze = bordhoehe - versatzRueckenstuetze - 0.001

    Dim pts As PointCollection = corridorState.Points

    Dim x As Double = 0
    Dim y As Double = 0

    ' Index layout: 0–7 form the trough bottom from the outer end to the inner end, 8–11 are the
    ' trough corners, 12–16 the curb, and 17–20 the underlying body. Links and shapes address
    ' these fixed slots.
    Dim ptb(20) As Point

    ' ptb(0) is the outer end of the bottom, seitenbreite inside the outer edge at muldenbreite.
    x = faktor * (muldenbreite - seitenbreite)
    y = 0
    ptb(0) = pts.Add(x, y, "")

    'Bogenstück
    If seitenbreite = muldenbreite * 0.5 Then
      ' A zero-width bottom still adds six points, duplicates of ptb(0), so the point and link
      ' counts stay fixed.
      For i As Byte = 1 To 6
        ptb(i) = pts.Add(x, y, "")
      Next i
    ElseIf muldentiefe = 0 Then
      ' Seven equal x steps across the span muldenbreite - 2*seitenbreite; with the defaults that
      ' is 0.34 / 7 ≈ 0.0486.
      Dim xdPunkte As Double = (muldenbreite - 2 * seitenbreite) / 7
      For i As Byte = 1 To 6
        x = x - faktor * xdPunkte
        ptb(i) = pts.Add(x, y, "")
      Next i
    ElseIf muldentiefe <= muldenbreite / 2 - seitenbreite Then
      ' Circular arc through both bottom ends, with its lowest point at depth t = muldentiefe
      ' under mid-width. With half-span h = muldenbreite/2 - seitenbreite, the centre height my
      ' solves h² + my² = (my + t)². The condition t ≤ h keeps my ≥ 0, so the arc is at most a
      ' semicircle.
      Dim mx As Double = muldenbreite * 0.5
      Dim my As Double = ((muldenbreite * 0.5 - seitenbreite) ^ 2) / (2 * muldentiefe) - muldentiefe / 2
      Dim r As Double = my + muldentiefe
      Dim phi As Double = System.Math.Acos((muldenbreite * 0.5 - seitenbreite) / r)

      ' phi starts at the angle of ptb(0), and dphi splits the arc up to the mirrored angle π -
      ' phi into seven equal steps. Defaults: h = 0.17 and t = 0.03 give my ≈ 0.4667, r ≈ 0.4967,
      ' phi ≈ 1.221 rad and dphi ≈ 0.0998.
      Dim dphi As Double = 2 * (System.Math.PI / 2 - phi) / 7
      For i As Byte = 1 To 6
        phi = phi + dphi
        x = faktor * (mx + System.Math.Cos(phi) * r)
        y = my - System.Math.Sin(phi) * r
        ptb(i) = pts.Add(x, y, "")
      Next i

    Else
      ' When the depth exceeds the half-span, a parabola with equal x steps is used instead.
      Dim xdPunkte As Double = (muldenbreite - 2 * seitenbreite) / 7
      For i As Byte = 1 To 6
        x = x - faktor * xdPunkte
        ' The quadratic is zero at x = faktor*seitenbreite and x = faktor*(muldenbreite -
        ' seitenbreite), and equals -muldentiefe at faktor*muldenbreite/2. Because faktor² = 1,
        ' the same formula serves both sides.
        y = (4 * muldentiefe * x ^ 2 - faktor * (4 * muldenbreite * muldentiefe) * x + 4 * (muldenbreite - seitenbreite) * seitenbreite * muldentiefe) / ((muldenbreite - 2 * seitenbreite) ^ 2)
        ptb(i) = pts.Add(x, y, "")
      Next i
    End If

    ' ptb(7) is the inner bottom end; the bottom links continue from it to the origin ptb(8).
    x = faktor * seitenbreite
    y = 0
    ptb(7) = pts.Add(x, y, "")

    'Bruchkante
    x = 0
    ptb(8) = pts.Add(x, y, "")

    ' ptb(9) and ptb(10) are the lower trough corners at depth muldenhoehe, and ptb(11) is the top
    ' outer corner.
    y = -muldenhoehe
    ptb(9) = pts.Add(x, y, "")

    x = faktor * muldenbreite
    ptb(10) = pts.Add(x, y, "")

    For i As Byte = 8 To 10
      ' ptb(8) to ptb(10) take p7 to p9, and ptb(11) takes p6; ptb(0) to ptb(7) get no point code.
      Utilities.AddCodeToPoint(pts, ptb(i).Index, p(i - 2))
    Next

    y = 0
    ptb(11) = pts.Add(x, y, "")
    Utilities.AddCodeToPoint(pts, ptb(11).Index, p(5))

    'Bordstein
    y = auftrittshoehe - hoeheDerFase
    ' ptb(12) sits on the outer trough face at the chamfer foot.
    ptb(12) = pts.Add(x, y, "")
    x = faktor * (muldenbreite + breiteFase)
    y = auftrittshoehe
    ptb(13) = pts.Add(x, y, "")
    For i As Byte = 1 To 2
      ' ptb(12) takes p2 and ptb(13) takes p1.
      Utilities.AddCodeToPoint(pts, ptb(11 + i).Index, p(2 - i))
    Next
    x = faktor * (muldenbreite + bordbreite)
    ptb(14) = pts.Add(x, y, "")
    y = y - bordhoehe
    ptb(15) = pts.Add(x, y, "")
    ' Reuses the already mirrored x of the front face.
    x = ptb(12).Offset
    ptb(16) = pts.Add(x, y, "")
    For i As Byte = 1 To 3
      ' ptb(14) to ptb(16) take p5, p4 and p3.
      Utilities.AddCodeToPoint(pts, ptb(13 + i).Index, p(5 - i))
    Next

    x = 0
    ' ptb(17) lies on x = 0, dickeUnterbeton below the curb bottom.
    y = y - dickeUnterbeton
    ptb(17) = pts.Add(x, y, "")
    x = faktor * (muldenbreite + bordbreite + breiteRueckenstuetze)
    ' The slope is multiplied by the unsigned width, so the drop is the same on either side.
    ' Defaults: 0.65 * -0.025 puts ptb(18) 0.01625 below ptb(17).
    y = y + vorgabequerneigung * (muldenbreite + bordbreite + breiteRueckenstuetze)
    ptb(18) = pts.Add(x, y, "")
    ' ptb(19) and ptb(20) form the step on the curb's back face, and ptb(20) shares that face's x
    ' with ptb(14).
    y = auftrittshoehe - versatzRueckenstuetze - abtreppungRueckenstuetze
    ptb(19) = pts.Add(x, y, "")
    x = ptb(14).Offset
    y = auftrittshoehe - versatzRueckenstuetze
    ptb(20) = pts.Add(x, y, "")
    For i As Byte = 0 To 3
      ' ptb(17) to ptb(20) take p10 to p13.
      Utilities.AddCodeToPoint(pts, ptb(17 + i).Index, p(9 + i))
    Next

    Dim lnks As LinkCollection = corridorState.Links
    Dim pt(1) As Point
    Dim lnk(22) As Link

    ' lnk(0) runs from the top outer corner ptb(11) to ptb(0), and lnk(1) to lnk(8) follow the
    ' bottom through ptb(7) to the origin.
    pt(0) = ptb(11)
    pt(1) = ptb(0)
    lnk(0) = lnks.Add(pt, "")
    For i As Byte = 1 To 8
      pt(0) = ptb(i - 1)
      pt(1) = ptb(i)
      lnk(i) = lnks.Add(pt, "")
    Next
    For i As Byte = 0 To 8
      ' All nine of these links get l6.
      Utilities.AddCodeToLink(lnks, lnk(i).Index, l(5))
    Next

    'Bordstein
    For i As Byte = 1 To 3
      ' lnk(9) to lnk(11) run ptb(8)→ptb(9)→ptb(10)→ptb(11) with codes l7 to l9, closing the
      ' trough ring.
      pt(0) = ptb(i + 7)
      pt(1) = ptb(i + 8)
      lnk(i + 8) = lnks.Add(pt, "")
      Utilities.AddCodeToLink(lnks, lnk(i + 8).Index, l(i + 5))
    Next

    pt(0) = ptb(16)
    pt(1) = ptb(12)
    ' Front face from the curb bottom up to the chamfer foot.
    lnk(12) = lnks.Add(pt, "")

    pt(0) = ptb(12)
    pt(1) = ptb(13)
    lnk(13) = lnks.Add(pt, "")

    pt(0) = ptb(13)
    pt(1) = ptb(14)
    lnk(14) = lnks.Add(pt, "")

    For i As Byte = 0 To 2
      ' lnk(12), lnk(13) and lnk(14) take l3, l2 and l1 respectively.
      Utilities.AddCodeToLink(lnks, lnk(12 + i).Index, l(2 - i))
    Next

    pt(0) = ptb(14)
    pt(1) = ptb(15)
    lnk(15) = lnks.Add(pt, "")


    pt(0) = ptb(15)
    pt(1) = ptb(16)
    lnk(16) = lnks.Add(pt, "")

    For i As Byte = 0 To 1
      ' The back face lnk(15) takes l5 and the bottom lnk(16) takes l4.
      Utilities.AddCodeToLink(lnks, lnk(15 + i).Index, l(4 - i))
    Next

    pt(0) = ptb(16)
    pt(1) = ptb(10)
    ' Runs from the curb's lower front corner down the outer trough face to ptb(10), and gets no
    ' link code.
    lnk(17) = lnks.Add(pt, "")

    'Unterbeton
    pt(0) = ptb(9)
    pt(1) = ptb(17)
    ' lnk(18) runs down x = 0 to ptb(17), and lnk(19) to lnk(21) follow the underside, the back
    ' and the step; lnk(18) to lnk(21) take l10 to l13.
    lnk(18) = lnks.Add(pt, "")

    For i As Byte = 1 To 3
      pt(0) = ptb(i + 16)
      pt(1) = ptb(i + 17)
      lnk(i + 18) = lnks.Add(pt, "")
    Next
    For i As Byte = 0 To 3
      Utilities.AddCodeToLink(lnks, lnk(i + 18).Index, l(9 + i))
    Next

    pt(0) = ptb(20)
    pt(1) = ptb(15)
    ' Closes the underlying ring at the curb's lower back corner; it gets no link code.
    lnk(22) = lnks.Add(pt, "")


    Dim shps As ShapeCollection = corridorState.Shapes

    ' lnk(0) to lnk(11) form the closed ring 11→0…8→9→10→11.
    Dim links(11) As Link
    For i As Byte = 0 To 11
      links(i) = lnk(i)
    Next
    shps.Add(links, sCodes.Value("s3"))

    ' ReDim without Preserve clears the array, and every slot is reassigned; the curb ring is
    ' 16→12→13→14→15→16.
    ReDim links(4)
    For i As Byte = 0 To 4
      links(i) = lnk(i + 12)
    Next
    shps.Add(links, sCodes.Value("s1"))

    ' Ring 15→16→10→9→17→…→20→15, where lnk(10) is traversed against its direction. It shares
    ' lnk(16) with the curb and lnk(10) with the trough.
    ReDim links(7)
    links(0) = lnk(16)
    links(1) = lnk(17)
    links(2) = lnk(10)
    For i As Byte = 3 To 7
      links(i) = lnk(i + 15)
    Next
    shps.Add(links, sCodes.Value("s2"))

    'return default secondary parameterset
    paramsL.Add("Side", seiteDefault) '0...rechts 1...links

    ' These repeat the names and defaults of GetInputParametersImplement, so a change to the
    ' parameter list must be made in both places.
    paramsD.Add("bordhoehe", bordhoeheDefault)
    paramsD.Add("hoeheDerFase", hoeheDerFaseDefault)
    paramsD.Add("auftrittshoehe", auftrittshoeheDefault)
    paramsD.Add("bordbreite", bordbreiteDefault)
    paramsD.Add("breiteFase", breiteFaseDefault)
    paramsD.Add("muldenhoehe", muldenhoeheDefault)
    paramsD.Add("muldentiefe", muldentiefeDefault)
    paramsD.Add("muldenbreite", muldenbreiteDefault)
    paramsD.Add("seitenbreite", seitenbreiteDefault)
    paramsD.Add("dickeUnterbeton", dickeUnterbetonDefault)
    paramsD.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
    paramsD.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
    paramsD.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
    paramsD.Add("vorgabequerneigung", vorgabequerneigungDefault)

    paramsL.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

    sCodes = corridorState.ParamsString
    For i As Byte = 0 To 12
      Select Case i
        Case 1
          sCodes.Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")
        Case 5
          sCodes.Add("l" & (i + 1).ToString, "OK_Fertigteilmulde,Planung")
        Case Else
          sCodes.Add("l" & (i + 1).ToString, "NONE")
      End Select
      sCodes.Add("p" & (i + 1).ToString, "NONE")
    Next i

    sCodes.Add("s1", "Bordstein")
    sCodes.Add("s2", "Unterbeton")
    sCodes.Add("s3", "Fertigteilmulde")
  End Sub

End Class
