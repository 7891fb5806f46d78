' Draws a corridor cross-section made of a row of paving stones forming a shallow dip, a
' rectangular block whose top rises above the stones, and a concrete bed with a stepped back
' support beneath both, as a Civil 3D subassembly based on SATemplate. GetInputParametersImplement
' registers integer, double and string parameters with defaults. DrawImplement reads the same keys
' back, falling back to a default whenever a read throws, and repairs out-of-range values. It then
' adds points, links built from those point references, and shapes built from the link references,
' in that order. Every point and link index is computed from the clamped stone count n.
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Public Class KombinationBordRechteckigMuldeFormsteine
    Inherits Subassembly.SATemplate

    ''' <summary>
    ''' Side 1 mirrors the section toward negative offsets; any other value draws toward positive
    ''' offsets.
    ''' </summary>
    Const seiteDefault As Integer = 0
    Const bordhoeheDefault As Double = 0.3
    Const auftrittshoeheDefault As Double = 0.12
    Const bordbreiteDefault As Double = 0.15
    ''' <summary>
    ''' DrawImplement raises values below 3 to 3, so the row always has two outer stones and at
    ''' least one inner stone.
    ''' </summary>
    Const anzahlPflastersteineDefault As Integer = 3
    Const steinhoeheMittigDefault As Double = 0.1
    ''' <summary>
    ''' DrawImplement keeps this at least steinhoeheMittig, so the inner stone tops never rise above
    ''' the outer edges at y = 0.
    ''' </summary>
    Const steinhoeheAussenDefault As Double = 0.12
    Const steinbreiteAussenDefault As Double = 0.1
    Const steinbreiteInnenDefault As Double = 0.1
    Const dickeUnterbetonDefault As Double = 0.2
    Const breiteRueckenstuetzeDefault As Double = 0.1
    Const versatzRueckenstuetzeDefault As Double = 0.11
    Const abtreppungRueckenstuetzeDefault As Double = 0.03
    ''' <summary>
    ''' A ratio, so -0.025 is a 2.5 % fall; it is applied to the bed underside over the full
    ''' horizontal distance from the origin.
    ''' </summary>
    Const vorgabequerneigungDefault As Double = -0.025
    ''' <summary>
    ''' A flag passed with Side to Utilities.GetSlope, whose result replaces vorgabequerneigung.
    ''' </summary>
    Const ueberhoehungsneigungVerwendenDefault As Integer = 0

    ''' <summary>
    ''' The keys registered here must match the keys DrawImplement reads and adds again at its end;
    ''' a read of a missing key throws and falls back to the default.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetInputParametersImplement(corridorState)

        With corridorState.ParamsLong
            .Add("Side", seiteDefault)
        End With

        With corridorState.ParamsDouble
            .Add("bordhoehe", bordhoeheDefault)
            .Add("auftrittshoehe", auftrittshoeheDefault)
            .Add("bordbreite", bordbreiteDefault)
        End With
        With corridorState.ParamsLong
            .Add("anzahlPflastersteine", anzahlPflastersteineDefault)
        End With
        With corridorState.ParamsDouble
            .Add("steinhoeheMittig", steinhoeheMittigDefault)
            .Add("steinhoeheAussen", steinhoeheAussenDefault)
            .Add("steinbreiteAussen", steinbreiteAussenDefault)
            .Add("steinbreiteInnen", steinbreiteInnenDefault)
            .Add("dickeUnterbeton", dickeUnterbetonDefault)
            .Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
            .Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
            .Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
            .Add("vorgabequerneigung", vorgabequerneigungDefault)
        End With
        With corridorState.ParamsLong
            .Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
        End With

        ' Registers link codes l1, l3 to l13 and point codes p1, p3 to p13, keyed by i + 1. Index
        ' 1 is skipped, so no l2 or p2 exists. Only l1 and l6 get codes other than NONE.
        With corridorState.ParamsString
            Dim i As Byte
            For i = 0 To 12
                If i <> 1 Then
                    Select Case i
                        Case 0
                            .Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")
                        Case 5
                            .Add("l" & (i + 1).ToString, "OK_Pflastermulde,Planung")
                        Case Else
                            .Add("l" & (i + 1).ToString, "NONE")
                    End Select
                    .Add("p" & (i + 1).ToString, "NONE")
                End If
            Next
            .Add("s1", "Bordstein")
            .Add("s2", "Unterbeton")
            .Add("s3", "Pflastermulde")
        End With
    End Sub

    ''' <summary>
    ''' The order is fixed: read parameters, sanitize them, add points, link them, then close shapes
    ''' from the links. Links and shapes refer to earlier objects by array index.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        Dim pL As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim p As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim pS As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString

        Dim Side As Long
        Try
            Side = pL.Value("Side")
        Catch
            Side = seiteDefault
        End Try
        ' Every horizontal step is multiplied by iSide, so one geometry serves both sides.
        Dim iSide As SByte = 1
        If Side = 1 Then
            iSide = -1
        Else
            iSide = 1
        End If

        Dim bordhoehe, auftrittshoehe, bordbreite, steinhoeheMittig, steinhoeheAussen, steinbreiteAussen, steinbreiteInnen, dickeUnterbeton, breiteRueckenstuetze, versatzRueckenstuetze, abtreppungRueckenstuetze, vorgabequerneigung As Double
        Dim anzahlPflastersteine As Long
        Dim ueberhoehungsneigungVerwenden As Long
        ' Each read is wrapped separately, so one missing or mistyped key only resets that value
        ' to its default.
        Try
            bordhoehe = p.Value("bordhoehe")
        Catch
            bordhoehe = bordhoeheDefault
        End Try
        Try
            auftrittshoehe = p.Value("auftrittshoehe")
        Catch
            auftrittshoehe = auftrittshoeheDefault
        End Try
        Try
            bordbreite = p.Value("bordbreite")
        Catch
            bordbreite = bordbreiteDefault
        End Try
        Try
            anzahlPflastersteine = pL.Value("anzahlPflastersteine")
        Catch
            anzahlPflastersteine = anzahlPflastersteineDefault
        End Try
        Try
            steinhoeheMittig = p.Value("steinhoeheMittig")
        Catch
            steinhoeheMittig = steinhoeheMittigDefault
        End Try
        Try
            steinhoeheAussen = p.Value("steinhoeheAussen")
        Catch
            steinhoeheAussen = steinhoeheAussenDefault
        End Try
        Try
            steinbreiteAussen = p.Value("steinbreiteAussen")
        Catch
            steinbreiteAussen = steinbreiteAussenDefault
        End Try
        Try
            steinbreiteInnen = p.Value("steinbreiteInnen")
        Catch
            steinbreiteInnen = steinbreiteInnenDefault
        End Try
        Try
            dickeUnterbeton = p.Value("dickeUnterbeton")
        Catch
            dickeUnterbeton = dickeUnterbetonDefault
        End Try
        Try
            breiteRueckenstuetze = p.Value("breiteRueckenstuetze")
        Catch
            breiteRueckenstuetze = breiteRueckenstuetzeDefault
        End Try
        Try
            versatzRueckenstuetze = p.Value("versatzRueckenstuetze")
        Catch
            versatzRueckenstuetze = versatzRueckenstuetzeDefault
        End Try
        Try
            abtreppungRueckenstuetze = p.Value("abtreppungRueckenstuetze")
        Catch
            abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        End Try
        Try
            vorgabequerneigung = p.Value("vorgabequerneigung")
        Catch
            vorgabequerneigung = vorgabequerneigungDefault
        End Try
        Try
            ueberhoehungsneigungVerwenden = pL.Value("ueberhoehungsneigungVerwenden")
        Catch
            ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
        End Try
        vorgabequerneigung = Utilities.GetSlope(Side, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)

        ' Index = key number minus 1, for example sLinkCodes(5) holds l6. Element 1 is never
        ' filled and is never read below.
        Dim sLinkCodes(12) As String
        Dim sPointCodes(12) As String
        Dim i As Byte
        For i = 0 To 12
            If i <> 1 Then
                Try
                    sLinkCodes(i) = pS.Value("l" & (i + 1).ToString)
                Catch
                    Select Case i
                        Case 0
                            sLinkCodes(i) = "OK_Bordstein,Planung"
                        Case 5
                            sLinkCodes(i) = "OK_Pflastermulde,Planung"
                        Case Else
                            sLinkCodes(i) = "NONE"
                    End Select
                End Try
                Try
                    sPointCodes(i) = pS.Value("p" & (i + 1).ToString)
                Catch
                    sPointCodes(i) = "NONE"
                End Try
            End If
        Next
        ' Zero means "use the default" and a negative sign is dropped. After this, every size is
        ' positive.
        If bordhoehe = 0.0 Then bordhoehe = bordhoeheDefault
        If bordhoehe < 0.0 Then bordhoehe = -bordhoehe
        If auftrittshoehe = 0.0 Then auftrittshoehe = auftrittshoeheDefault
        If auftrittshoehe < 0.0 Then auftrittshoehe = -auftrittshoehe
        ' The top height stays 1 mm below the block height, so the block bottom (auftrittshoehe -
        ' bordhoehe) stays below y = 0. For example, 0.35 with bordhoehe 0.3 becomes 0.299, which
        ' puts the bottom at -0.001.
        If auftrittshoehe >= bordhoehe Then auftrittshoehe = bordhoehe - 0.001
        If bordbreite = 0.0 Then bordbreite = bordbreiteDefault
        If bordbreite < 0.0 Then bordbreite = -bordbreite
        ' Because of the minimum of 3, the inner-stone loop below always runs at least once.
        If anzahlPflastersteine < 0 Then anzahlPflastersteine = -anzahlPflastersteine
        If anzahlPflastersteine < 3 Then anzahlPflastersteine = 3
        If steinhoeheMittig = 0.0 Then steinhoeheMittig = steinhoeheMittigDefault
        If steinhoeheMittig < 0.0 Then steinhoeheMittig = -steinhoeheMittig
        If steinhoeheAussen = 0.0 Then steinhoeheAussen = steinhoeheAussenDefault
        If steinhoeheAussen < 0.0 Then steinhoeheAussen = -steinhoeheAussen
        If steinhoeheAussen < steinhoeheMittig Then steinhoeheAussen = steinhoeheMittig
        If steinbreiteAussen = 0.0 Then steinbreiteAussen = steinbreiteAussenDefault
        If steinbreiteAussen < 0.0 Then steinbreiteAussen = -steinbreiteAussen
        If steinbreiteInnen = 0.0 Then steinbreiteInnen = steinbreiteInnenDefault
        If steinbreiteInnen < 0.0 Then steinbreiteInnen = -steinbreiteInnen
        If dickeUnterbeton = 0.0 Then dickeUnterbeton = dickeUnterbetonDefault
        If dickeUnterbeton < 0.0 Then dickeUnterbeton = -dickeUnterbeton
        If breiteRueckenstuetze = 0.0 Then breiteRueckenstuetze = breiteRueckenstuetzeDefault
        If breiteRueckenstuetze < 0.0 Then breiteRueckenstuetze = -breiteRueckenstuetze
        If versatzRueckenstuetze = 0.0 Then versatzRueckenstuetze = versatzRueckenstuetzeDefault
        If versatzRueckenstuetze < 0.0 Then versatzRueckenstuetze = -versatzRueckenstuetze
        ' These clamps keep both back-support points above the block bottom. versatz must stay
        ' under bordhoehe, and abtreppung under bordhoehe - versatz. With the defaults, 0.03 < 0.3
        ' - 0.11 = 0.19, so both values are kept.
        If versatzRueckenstuetze >= bordhoehe Then versatzRueckenstuetze = bordhoehe - 0.001
        If abtreppungRueckenstuetze = 0.0 Then abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        If abtreppungRueckenstuetze < 0.0 Then abtreppungRueckenstuetze = -abtreppungRueckenstuetze
        If abtreppungRueckenstuetze >= bordhoehe - versatzRueckenstuetze Then abtreppungRueckenstuetze = bordhoehe - versatzRueckenstuetze - 0.001

        Dim oPoints As PointCollection = corridorState.Points
        Dim dX As Double = 0.0
        Dim dY As Double = 0.0
        ' Every stone bottom sits on this one level, so the outer stones, which are the tallest,
        ' reach exactly y = 0.
        Dim dYUnten As Double = -steinhoeheAussen
        ' Holds 2n + 10 points. Even indices 0 to 2n are stone tops and odd indices 1 to 2n + 1
        ' are stone bottoms at the same offsets. Indices 2n + 2 to 2n + 5 are the block corners,
        ' and 2n + 6 to 2n + 9 are the bed and back-support corners.
        Dim oPoint(2 * anzahlPflastersteine + 9) As Point
        oPoint(0) = oPoints.Add(dX, dY, "")
        oPoint(1) = oPoints.Add(dX, dYUnten, "")
        For i = 0 To 1
            ' Point 0 gets p7 and point 1 gets p8. The inner stone points 2 to 2n - 1 get no point
            ' code.
            Utilities.AddCodeToPoint(oPoints, oPoint(i).Index, sPointCodes(6 + i))
        Next
        dX = iSide * steinbreiteAussen
        ' The inner joints are lowered by the height difference. With the defaults, -0.12 + 0.1 =
        ' -0.02, which forms the dip.
        dY = -steinhoeheAussen + steinhoeheMittig
        oPoint(2) = oPoints.Add(dX, dY, "")
        oPoint(3) = oPoints.Add(dX, dYUnten, "")
        Dim k As Long
        ' Iteration k places the pair 2k + 2 and 2k + 3, so the last inner joint lands at indices
        ' 2n - 2 and 2n - 1, just before the far edge.
        For k = 1 To anzahlPflastersteine - 2
            dX += iSide * steinbreiteInnen
            oPoint(2 * k + 2) = oPoints.Add(dX, dY, "")
            oPoint(2 * k + 3) = oPoints.Add(dX, dYUnten, "")
        Next
        ' The second outer stone makes the total width 2 × steinbreiteAussen + (n - 2) ×
        ' steinbreiteInnen. With the defaults and n = 3, that is 0.3.
        dX += iSide * steinbreiteAussen
        dY = 0.0
        oPoint(2 * anzahlPflastersteine) = oPoints.Add(dX, dY, "")
        Utilities.AddCodeToPoint(oPoints, oPoint(2 * anzahlPflastersteine).Index, sPointCodes(5))
        oPoint(2 * anzahlPflastersteine + 1) = oPoints.Add(dX, dYUnten, "")
        Utilities.AddCodeToPoint(oPoints, oPoint(2 * anzahlPflastersteine + 1).Index, sPointCodes(8))
        ' Point 2n + 2 lies directly above the far stone edge, so the block front face rises from
        ' the stone bottom through the stone top to this height.
        dY = auftrittshoehe
        oPoint(2 * anzahlPflastersteine + 2) = oPoints.Add(dX, dY, "")
        Utilities.AddCodeToPoint(oPoints, oPoint(2 * anzahlPflastersteine + 2).Index, sPointCodes(0))
        ' The block width is measured from the far stone edge, not from dX, because dX still holds
        ' that edge offset only by coincidence of order.
        dX = oPoint(2 * anzahlPflastersteine).Offset + iSide * bordbreite
        oPoint(2 * anzahlPflastersteine + 3) = oPoints.Add(dX, dY, "")
        ' The block bottom is at auftrittshoehe - bordhoehe. With the defaults that is 0.12 - 0.3
        ' = -0.18, below the stone bottom at -0.12.
        dY -= bordhoehe
        oPoint(2 * anzahlPflastersteine + 4) = oPoints.Add(dX, dY, "")
        dX = oPoint(2 * anzahlPflastersteine + 2).Offset
        oPoint(2 * anzahlPflastersteine + 5) = oPoints.Add(dX, dY, "")
        For i = 0 To 2
            ' Points 2n + 3, 2n + 4 and 2n + 5 receive p5, p4 and p3 respectively.
            Utilities.AddCodeToPoint(oPoints, oPoint(2 * anzahlPflastersteine + 3 + i).Index, sPointCodes(4 - i))
        Next
        dX = 0.0
        ' The bed starts at offset 0 below the block bottom. With the defaults it sits at -0.18 -
        ' 0.2 = -0.38.
        dY -= dickeUnterbeton
        oPoint(2 * anzahlPflastersteine + 6) = oPoints.Add(dX, dY, "")
        ' With the defaults and n = 3: x = 0.3 + 0.15 + 0.1 = 0.55 and y = -0.38 - 0.025 × 0.55 =
        ' -0.39375. Math.Abs keeps the fall direction the same on both sides.
        dX = oPoint(2 * anzahlPflastersteine + 4).Offset + iSide * breiteRueckenstuetze
        dY += vorgabequerneigung * Math.Abs(dX)
        oPoint(2 * anzahlPflastersteine + 7) = oPoints.Add(dX, dY, "")
        ' These two points form the step of the back support against the block's back face. With
        ' the defaults, the outer corner is at -0.02 and the point on the block face is at 0.01.
        dY = auftrittshoehe - versatzRueckenstuetze - abtreppungRueckenstuetze
        oPoint(2 * anzahlPflastersteine + 8) = oPoints.Add(dX, dY, "")
        dX = oPoint(2 * anzahlPflastersteine + 4).Offset
        dY = auftrittshoehe - versatzRueckenstuetze
        oPoint(2 * anzahlPflastersteine + 9) = oPoints.Add(dX, dY, "")
        For i = 0 To 3
            ' Points 2n + 6 to 2n + 9 receive p10 to p13.
            Utilities.AddCodeToPoint(oPoints, oPoint(2 * anzahlPflastersteine + 6 + i).Index, sPointCodes(9 + i))
        Next

        Dim oLinks As LinkCollection = corridorState.Links
        Dim oLinkPoints(1) As Point
        ' Holds 3n + 12 links. Indices 0 to n - 1 are stone tops, n to 2n - 1 are stone bottoms,
        ' and 2n to 3n are vertical joints from the origin outward. Indices 3n + 1 to 3n + 4
        ' outline the block, and 3n + 4 to 3n + 11 outline the bed.
        Dim oLink(3 * anzahlPflastersteine + 11) As Link
        ' Each top link runs from the outer point back toward the origin and gets code l6.
        For k = 1 To anzahlPflastersteine
            oLinkPoints(0) = oPoint(2 * k)
            oLinkPoints(1) = oPoint(2 * k - 2)
            oLink(k - 1) = oLinks.Add(oLinkPoints, "")
            Utilities.AddCodeToLink(oLinks, oLink(k - 1).Index, sLinkCodes(5))
        Next
        For k = 1 To anzahlPflastersteine
            oLinkPoints(0) = oPoint(2 * k - 1)
            oLinkPoints(1) = oPoint(2 * k + 1)
            oLink(k + anzahlPflastersteine - 1) = oLinks.Add(oLinkPoints, "")
            Utilities.AddCodeToLink(oLinks, oLink(k + anzahlPflastersteine - 1).Index, sLinkCodes(7))
        Next
        ' Only the vertical at the origin (l7) and the one at the far edge (l9) are coded; the
        ' inner joints added next get no code.
        oLinkPoints(0) = oPoint(0)
        oLinkPoints(1) = oPoint(1)
        oLink(2 * anzahlPflastersteine) = oLinks.Add(oLinkPoints, "")
        Utilities.AddCodeToLink(oLinks, oLink(2 * anzahlPflastersteine).Index, sLinkCodes(6))
        For k = 1 To anzahlPflastersteine - 1
            oLinkPoints(0) = oPoint(2 * k)
            oLinkPoints(1) = oPoint(2 * k + 1)
            oLink(2 * anzahlPflastersteine + k) = oLinks.Add(oLinkPoints, "")
        Next
        oLinkPoints(0) = oPoint(2 * anzahlPflastersteine)
        oLinkPoints(1) = oPoint(2 * anzahlPflastersteine + 1)
        oLink(3 * anzahlPflastersteine) = oLinks.Add(oLinkPoints, "")
        Utilities.AddCodeToLink(oLinks, oLink(3 * anzahlPflastersteine).Index, sLinkCodes(8))
        ' These four links run front face, top, back face and bottom, forming a closed loop around
        ' the block with codes l3, l1, l5 and l4.
        oLinkPoints(0) = oPoint(2 * anzahlPflastersteine + 5)
        oLinkPoints(1) = oPoint(2 * anzahlPflastersteine + 2)
        oLink(3 * anzahlPflastersteine + 1) = oLinks.Add(oLinkPoints, "")
        Utilities.AddCodeToLink(oLinks, oLink(3 * anzahlPflastersteine + 1).Index, sLinkCodes(2))
        oLinkPoints(0) = oPoint(2 * anzahlPflastersteine + 2)
        oLinkPoints(1) = oPoint(2 * anzahlPflastersteine + 3)
        oLink(3 * anzahlPflastersteine + 2) = oLinks.Add(oLinkPoints, "")
        Utilities.AddCodeToLink(oLinks, oLink(3 * anzahlPflastersteine + 2).Index, sLinkCodes(0))
        oLinkPoints(0) = oPoint(2 * anzahlPflastersteine + 3)
        oLinkPoints(1) = oPoint(2 * anzahlPflastersteine + 4)
        oLink(3 * anzahlPflastersteine + 3) = oLinks.Add(oLinkPoints, "")
        oLinkPoints(0) = oPoint(2 * anzahlPflastersteine + 4)
        oLinkPoints(1) = oPoint(2 * anzahlPflastersteine + 5)
        oLink(3 * anzahlPflastersteine + 4) = oLinks.Add(oLinkPoints, "")
        For i = 0 To 1
            Utilities.AddCodeToLink(oLinks, oLink(3 * anzahlPflastersteine + 3 + i).Index, sLinkCodes(4 - i))
        Next
        ' These links continue from the block bottom down the front to the far stone bottom. A
        ' single link then spans the whole stone underside back to point 1, separate from the
        ' per-stone bottom links, so the bed outline has a fixed link count for any n.
        oLinkPoints(0) = oPoint(2 * anzahlPflastersteine + 5)
        oLinkPoints(1) = oPoint(2 * anzahlPflastersteine + 1)
        oLink(3 * anzahlPflastersteine + 5) = oLinks.Add(oLinkPoints, "")
        oLinkPoints(0) = oPoint(2 * anzahlPflastersteine + 1)
        oLinkPoints(1) = oPoint(1)
        oLink(3 * anzahlPflastersteine + 6) = oLinks.Add(oLinkPoints, "")
        oLinkPoints(0) = oPoint(1)
        oLinkPoints(1) = oPoint(2 * anzahlPflastersteine + 6)
        oLink(3 * anzahlPflastersteine + 7) = oLinks.Add(oLinkPoints, "")
        ' For i = 1 to 3, the links run bed underside, back-support outer face and step. Together
        ' with the vertical from point 1, they get codes l10 to l13.
        For i = 1 To 3
            oLinkPoints(0) = oPoint(i + 2 * anzahlPflastersteine + 5)
            oLinkPoints(1) = oPoint(i + 2 * anzahlPflastersteine + 6)
            oLink(i + 3 * anzahlPflastersteine + 7) = oLinks.Add(oLinkPoints, "")
        Next
        For i = 0 To 3
            Utilities.AddCodeToLink(oLinks, oLink(3 * anzahlPflastersteine + 7 + i).Index, sLinkCodes(9 + i))
        Next
        ' Closes the bed loop from the step top back to the block bottom corner.
        oLinkPoints(0) = oPoint(2 * anzahlPflastersteine + 9)
        oLinkPoints(1) = oPoint(2 * anzahlPflastersteine + 4)
        oLink(3 * anzahlPflastersteine + 11) = oLinks.Add(oLinkPoints, "")

        Dim oShapes As ShapeCollection = corridorState.Shapes
        Dim oShapeLinks(3) As Link
        ' Each stone shape takes its top, the near vertical (index 2n + k - 1), its bottom and the
        ' far vertical (index 2n + k), forming a closed loop. The style comes from s3, read
        ' without a fallback.
        For k = 1 To anzahlPflastersteine
            oShapeLinks(0) = oLink(k - 1)
            oShapeLinks(1) = oLink(k + 2 * anzahlPflastersteine - 1)
            oShapeLinks(2) = oLink(k + anzahlPflastersteine - 1)
            oShapeLinks(3) = oLink(k + 2 * anzahlPflastersteine)
            oShapes.Add(oShapeLinks, pS.Value("s3"))
        Next
        oShapeLinks = New Link(3) {}
        For i = 0 To 3
            oShapeLinks(i) = oLink(3 * anzahlPflastersteine + i + 1)
        Next
        oShapes.Add(oShapeLinks, pS.Value("s1"))
        ' The bed shape begins with link 3n + 4, the block bottom, so the block and the bed share
        ' that edge.
        oShapeLinks = New Link(7) {}
        For i = 0 To 7
            oShapeLinks(i) = oLink(3 * anzahlPflastersteine + i + 4)
        Next
        oShapes.Add(oShapeLinks, pS.Value("s2"))

        ' After drawing, Add is called with the default values under the same keys and codes as in
        ' GetInputParametersImplement, on the same collections that were read above.
        pL.Add("Side", seiteDefault)
        p.Add("bordhoehe", bordhoeheDefault)
        p.Add("auftrittshoehe", auftrittshoeheDefault)
        p.Add("bordbreite", bordbreiteDefault)
        pL.Add("anzahlPflastersteine", anzahlPflastersteineDefault)
        p.Add("steinhoeheMittig", steinhoeheMittigDefault)
        p.Add("steinhoeheAussen", steinhoeheAussenDefault)
        p.Add("steinbreiteAussen", steinbreiteAussenDefault)
        p.Add("steinbreiteInnen", steinbreiteInnenDefault)
        p.Add("dickeUnterbeton", dickeUnterbetonDefault)
        p.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        p.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        p.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        p.Add("vorgabequerneigung", vorgabequerneigungDefault)
        pL.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
        pS = corridorState.ParamsString
        For i = 0 To 12
            If i <> 1 Then
                Select Case i
                    Case 0
                        pS.Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")
                    Case 5
                        pS.Add("l" & (i + 1).ToString, "OK_Pflastermulde,Planung")
                    Case Else
                        pS.Add("l" & (i + 1).ToString, "NONE")
                End Select
                pS.Add("p" & (i + 1).ToString, "NONE")
            End If
        Next
        pS.Add("s1", "Bordstein")
        pS.Add("s2", "Unterbeton")
        pS.Add("s3", "Pflastermulde")
    End Sub
End Class
