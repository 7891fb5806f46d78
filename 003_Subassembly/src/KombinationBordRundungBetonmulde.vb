''' <summary>
''' Builds a corridor cross-section made of a curb with a rounded top front edge, a concrete gutter
''' in front of it, and a base concrete body under both with a stepped back support.
''' GetInputParametersImplement registers every parameter with its default. DrawImplement reads
''' those parameters back, using the defaults when a read fails, and clamps them so the geometry
''' stays consistent. It then adds 25 points with offsets mirrored by the Side flag, joins them with
''' 27 links, and assembles three closed shapes: gutter, curb and base. At its end it registers the
''' same parameter list again, so both lists must be kept in step.
''' </summary>
Public Class KombinationBordRundungBetonmulde
    Inherits SATemplate

    ' Declaration of default values.
    Const seiteDefault As Integer = 0
    Const bordhoeheDefault As Double = 0.3
    Const radiusDefault As Double = 0.03
    Const auftrittshoeheDefault As Double = 0.03
    Const bordbreiteDefault As Double = 0.15
    Const muldenhoeheDefault As Double = 0.15
    Const muldentiefeDefault As Double = 0.03
    Const muldenbreiteDefault As Double = 0.4
    Const seitenbreiteDefault As Double = 0.03
    Const dickeUnterbetonDefault As Double = 0.2
    Const breiteRueckenstuetzeDefault As Double = 0.1
    Const versatzRueckenstuetzeDefault As Double = 0.11
    Const abtreppungRueckenstuetzeDefault As Double = 0.03
    Const vorgabequerneigungDefault As Double = -0.025
    Const ueberhoehungsneigungVerwendenDefault As Integer = 0

    ''' <summary>
    ''' Calls the base implementation first, then adds each parameter with its default value.
    ''' DrawImplement reads these parameters under the same keys, so a renamed key here must also be
    ''' renamed there and in the re-registration at the end of DrawImplement.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        ' Get the collections of the parameters.
        MyBase.GetInputParametersImplement(corridorState)
        Dim paramsLong As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim paramsDouble As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim paramsString As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString

        ' Add the parameters to the collections and set the default values.
        paramsLong.Add("Side", seiteDefault)
        paramsDouble.Add("bordhoehe", bordhoeheDefault)
        paramsDouble.Add("radius", radiusDefault)
        paramsDouble.Add("auftrittshoehe", auftrittshoeheDefault)
        paramsDouble.Add("bordbreite", bordbreiteDefault)
        paramsDouble.Add("muldenhoehe", muldenhoeheDefault)
        paramsDouble.Add("muldentiefe", muldentiefeDefault)
        paramsDouble.Add("muldenbreite", muldenbreiteDefault)
        paramsDouble.Add("seitenbreite", seitenbreiteDefault)
        paramsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
        paramsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        paramsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        paramsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        paramsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
        paramsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        ' Link codes.
        For i As Byte = 0 To 12 Step 1    ' i = 0, 1, ..., 12
            Select Case i - 1
                Case 0
                    paramsString.Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")
                Case 4
                    paramsString.Add("l" & (i + 1).ToString, "OK_Fertigteilmulde,Planung")
                Case Else
                    paramsString.Add("l" & (i + 1).ToString, "NONE")
            End Select

            paramsString.Add("p" & (i + 1).ToString, "NONE")
        Next

        ' Shape codes.
        paramsString.Add("s1", "Bordstein")
        paramsString.Add("s2", "Unterbeton")
        paramsString.Add("s3", "Fertigteilmulde")
    End Sub

    Protected Overrides Sub DrawImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        ' Get the collections of the parameters.
        Dim paramsLong As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim paramsDouble As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim paramsString As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString

        ' Declare variables and get the values of the parameters.
        Dim side As Long
        ' Each parameter is read inside its own Try, so a missing or unreadable value falls back
        ' to that parameter's default instead of aborting the draw.
        Try
            side = paramsLong.Value("Side")
        Catch
            side = seiteDefault
        End Try
        Dim sideFactor As Integer = 1
        Dim bordhoehe, auftrittshoehe,
            bordbreite, muldenhoehe, muldentiefe, muldenbreite,
            seitenbreite, dickeUnterbeton, breiteRueckenstuetze,
            versatzRueckenstuetze, abtreppungRueckenstuetze,
            querneigung As Double
        Dim radius As Double
        ' Side 1 sets the factor to -1, which mirrors every offset to the other side of the
        ' baseline. Any other value keeps the factor at 1.
        If side = 1 Then
            sideFactor = -1
        Else
            sideFactor = 1
        End If
        Try
            bordhoehe = paramsDouble.Value("bordhoehe")
        Catch
            bordhoehe = bordhoeheDefault
        End Try
        Try
            radius = paramsDouble.Value("radius")
        Catch
            radius = radiusDefault
        End Try
        Try
            auftrittshoehe = paramsDouble.Value("auftrittshoehe")
        Catch
            auftrittshoehe = auftrittshoeheDefault
        End Try
        Try
            bordbreite = paramsDouble.Value("bordbreite")
        Catch
            bordbreite = bordbreiteDefault
        End Try
        Try
            muldenhoehe = paramsDouble.Value("muldenhoehe")
        Catch
            muldenhoehe = muldenhoeheDefault
        End Try
        Try
            muldentiefe = paramsDouble.Value("muldentiefe")
        Catch
            muldentiefe = muldentiefeDefault
        End Try
        Try
            muldenbreite = paramsDouble.Value("muldenbreite")
        Catch
            muldenbreite = muldenbreiteDefault
        End Try
        Try
            seitenbreite = paramsDouble.Value("seitenbreite")
        Catch
            seitenbreite = seitenbreiteDefault
        End Try
        Try
            dickeUnterbeton = paramsDouble.Value("dickeUnterbeton")
        Catch
            dickeUnterbeton = dickeUnterbetonDefault
        End Try
        Try
            breiteRueckenstuetze = paramsDouble.Value("breiteRueckenstuetze")
        Catch
            breiteRueckenstuetze = breiteRueckenstuetzeDefault
        End Try
        Try
            versatzRueckenstuetze = paramsDouble.Value("versatzRueckenstuetze")
        Catch
            versatzRueckenstuetze = versatzRueckenstuetzeDefault
        End Try
        Try
            abtreppungRueckenstuetze = paramsDouble.Value("abtreppungRueckenstuetze")
        Catch
            abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        End Try
        Try
            querneigung = paramsDouble.Value("vorgabequerneigung")
        Catch
            querneigung = vorgabequerneigungDefault
        End Try
        Dim ueberhoehungsneigungVerwenden As Long
        Try
            ueberhoehungsneigungVerwenden = paramsLong.Value("ueberhoehungsneigungVerwenden")
        Catch
            ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
        End Try
        ' The returned slope replaces the crossfall that was read. It is used only to place the
        ' lower back corner of the base concrete, point 22.
        querneigung = Utilities.GetSlope(side, ueberhoehungsneigungVerwenden, corridorState, querneigung)

        ' Index i holds the code for key "l(i+1)" or "p(i+1)", so linkCodes(5) is l6 and
        ' pointCodes(0) is p1.
        Dim linkCodes(12) As String
        Dim pointCodes(12) As String
        For i As Byte = 0 To 12 Step 1
            Try
                linkCodes(i) = paramsString.Value("l" & (i + 1).ToString)
            Catch
                ' These fallbacks repeat the defaults from GetInputParametersImplement. Index 1
                ' gets the curb top code and index 5 gets the gutter top code.
                Select Case i - 1
                    Case 0
                        linkCodes(i) = "OK_Bordstein,Planung"
                    Case 4
                        linkCodes(5) = "OK_Fertigteilmulde,Planung"
                    Case Else
                        linkCodes(i) = "NONE"
                End Select
            End Try
            Try
                pointCodes(i) = paramsString.Value("p" & (i + 1).ToString)
            Catch
                pointCodes(i) = "NONE"
            End Try
        Next

        ' Make sure the parameters are within the desired ranges.

        If bordhoehe = 0 Then
            bordhoehe = bordhoeheDefault
        End If
        If bordhoehe < 0 Then bordhoehe = -bordhoehe

        If bordbreite = 0 Then
            bordbreite = bordbreiteDefault
        End If
        If bordbreite < 0 Then
            bordbreite = -bordbreite
        End If
        If radius = 0 Then
            radius = radiusDefault
        End If
        If radius < 0 Then
            radius = -radius
        End If
        ' The radius must stay smaller than both the curb width and the curb height, or the
        ' rounded corner would run past the curb's outline. For example, with a width of 0.15 and
        ' a radius of 0.2, the radius becomes 0.149.
        If radius >= bordbreite Then
            radius = bordbreite - 0.001
        End If
        If radius >= bordhoehe Then
            radius = bordhoehe - 0.001
        End If

        If auftrittshoehe = 0 Then
            auftrittshoehe = auftrittshoeheDefault
        End If
        If auftrittshoehe < 0 Then
            auftrittshoehe = -auftrittshoehe
        End If
        ' This keeps the curb bottom, at auftrittshoehe - bordhoehe, at or below the gutter top at
        ' elevation 0.
        If auftrittshoehe > bordhoehe Then
            auftrittshoehe = bordhoehe
        End If

        If dickeUnterbeton = 0 Then
            dickeUnterbeton = dickeUnterbetonDefault
        End If
        If dickeUnterbeton < 0 Then
            dickeUnterbeton = -dickeUnterbeton
        End If
        If muldenhoehe = 0 Then
            muldenhoehe = muldenhoeheDefault
        End If
        If muldenhoehe < 0 Then
            muldenhoehe = -muldenhoehe
        End If
        ' This keeps the gutter bottom above the base concrete underside at auftrittshoehe -
        ' bordhoehe - dickeUnterbeton. With the defaults the limit is 0.3 + 0.2 - 0.03 = 0.47.
        If muldenhoehe >= bordhoehe + dickeUnterbeton - auftrittshoehe Then
            muldenhoehe = bordhoehe + dickeUnterbeton - auftrittshoehe - 0.001
        End If
        If muldentiefe < 0 Then
            muldentiefe = -muldentiefe
        End If
        ' The depth must stay strictly below the gutter height, so the curved top never reaches
        ' the gutter's flat underside.
        If muldentiefe >= muldenhoehe Then
            muldentiefe = muldenhoehe - 0.001
        End If

        If muldenbreite = 0 Then
            muldenbreite = muldenbreiteDefault
        End If
        If muldenbreite < 0 Then
            muldenbreite = -muldenbreite
        End If
        ' The width is kept at least as large as the height.
        If muldenbreite < muldenhoehe Then
            muldenbreite = muldenhoehe
        End If
        If seitenbreite = 0 Then
            seitenbreite = seitenbreiteDefault
        End If
        If seitenbreite < 0 Then
            seitenbreite = -seitenbreite
        End If
        ' The side width is kept below half the gutter width, so the curved span B - 2·s stays
        ' positive. The circle and parabola formulas divide by this span and take an arccosine of
        ' it. With a width of 0.4 the limit is 0.199.
        If seitenbreite >= muldenbreite * 0.5 Then
            seitenbreite = muldenbreite * 0.5 - 0.001
        End If
        If breiteRueckenstuetze = 0 Then
            breiteRueckenstuetze = breiteRueckenstuetzeDefault
        End If
        If breiteRueckenstuetze < 0 Then
            breiteRueckenstuetze = -breiteRueckenstuetze
        End If
        If versatzRueckenstuetze = 0 Then
            versatzRueckenstuetze = versatzRueckenstuetzeDefault
        End If
        If versatzRueckenstuetze < 0 Then
            versatzRueckenstuetze = -versatzRueckenstuetze
        End If
        ' This keeps the back-support step below the curb top and above the curb bottom. The next
        ' clamp keeps point 23, at auftrittshoehe - versatz - abtreppung, above the curb bottom at
        ' auftrittshoehe - bordhoehe.
        If versatzRueckenstuetze >= bordhoehe Then
            versatzRueckenstuetze = bordhoehe - 0.001
        End If
        If abtreppungRueckenstuetze = 0 Then
            abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        End If
        If abtreppungRueckenstuetze < 0 Then
            abtreppungRueckenstuetze = -abtreppungRueckenstuetze
        End If
        If abtreppungRueckenstuetze >= (bordhoehe - versatzRueckenstuetze) Then
            abtreppungRueckenstuetze = (bordhoehe - versatzRueckenstuetze) - 0.001
        End If

        ' Get baseline and corridor information.
        Dim corridorPoints As Autodesk.Civil.DatabaseServices.PointCollection = corridorState.Points
        Dim corridorLinks As Autodesk.Civil.DatabaseServices.LinkCollection = corridorState.Links
        Dim corridorShapes As Autodesk.Civil.DatabaseServices.ShapeCollection = corridorState.Shapes
        Dim posX As Double = 0.0
        Dim posY As Double = 0.0
        Dim dx As Double
        ' Points 0–7 trace the gutter top from the outer lip to the inner lip, and 8–11 close the
        ' gutter body. Point 12 is the curb top front, 13–16 lie on the rounded edge, and 17–20
        ' are the curb corners. Points 21–24 outline the base concrete and the back support.
        Dim points(24) As Autodesk.Civil.DatabaseServices.Point
        posX = sideFactor * (muldenbreite - seitenbreite)
        posY = 0
        ' Point 0 is the outer gutter lip at elevation 0, the side width in from the curb face.
        points(0) = corridorPoints.Add(posX, posY)

        ' Betonmulde
        If muldentiefe = 0 Then
            ' A zero depth gives a flat top split into 7 equal steps. Points 1–6 are interior, and
            ' point 7 is added afterwards at the inner lip, where the seventh step ends. With the
            ' default widths each step is (0.4 - 0.06) / 7 ≈ 0.0486.
            dx = (muldenbreite - 2 * seitenbreite) / 7
            For i As Byte = 1 To 6 Step 1
                posX = posX - sideFactor * dx
                points(i) = corridorPoints.Add(posX, posY)
            Next
        Else
            ' The circular arc is used while the depth is at most the half chord c = B/2 - s.
            ' Otherwise the parabola is used.
            If muldentiefe <= (muldenbreite / 2 - seitenbreite) Then
                ' Kreis
                Dim centerX As Double = muldenbreite * 0.5
                ' The circle's center lies at (B/2, sigma) and its radius is R = sigma + depth.
                ' Both follow from passing through the two lips at elevation 0 and the low point
                ' at -depth: R² = c² + sigma² gives sigma = c²/(2·depth) - depth/2. With the
                ' defaults, c = 0.17, sigma ≈ 0.4667 and R ≈ 0.4967.
                Dim sigma As Double = (muldenbreite * 0.5 - seitenbreite) ^ 2 / (2 * muldentiefe) - muldentiefe * 0.5
                Dim radiusConsideringSigma As Double = sigma + muldentiefe
                ' phi starts at the angle of the outer lip below the center. The arc sweeps from
                ' phi to π - phi in 7 equal steps, and the loop adds only the 6 interior points.
                ' With the defaults, phi ≈ 1.221 rad and each step is about 0.0999 rad.
                Dim phi As Double = System.Math.Acos((muldenbreite * 0.5 - seitenbreite) / radiusConsideringSigma)
                dx = (((Math.PI / 2 - phi) * 2)) / 7
                For i As Byte = 1 To 6 Step 1
                    phi = phi + dx
                    posX = sideFactor * (centerX + System.Math.Cos(phi) * radiusConsideringSigma)
                    posY = (sigma - System.Math.Sin(phi) * radiusConsideringSigma)
                    points(i) = corridorPoints.Add(posX, posY)
                Next

                ' Parabel
            Else

                dx = (muldenbreite - 2 * seitenbreite) / 7
                For i As Byte = 1 To 6 Step 1
                    posX = posX - sideFactor * dx
                    ' The parabola y = 4·t·(x² - B·|x| + (B - s)·s) / (B - 2s)² is zero at both
                    ' lips and reaches -t at mid-width. Multiplying x by sideFactor turns it into
                    ' |x|, so the same curve works on both sides.
                    posY = (4 * muldentiefe * posX ^ 2 - sideFactor * 4 * muldenbreite * muldentiefe * posX + 4 * (muldenbreite - seitenbreite) * seitenbreite * muldentiefe) / (muldenbreite - 2 * seitenbreite) ^ 2
                    points(i) = corridorPoints.Add(posX, posY)
                Next
            End If
        End If
        posX = sideFactor * seitenbreite
        posY = 0
        points(7) = corridorPoints.Add(posX, posY)
        posX = 0
        points(8) = corridorPoints.Add(posX, posY)
        posY = -muldenhoehe
        points(9) = corridorPoints.Add(posX, posY)
        posX = sideFactor * muldenbreite
        points(10) = corridorPoints.Add(posX, posY)

        ' Points 8, 9 and 10 get codes p7, p8 and p9, the inner gutter top corner and the two
        ' bottom corners.
        For i As Byte = 8 To 10 Step 1
            Utilities.AddCodeToPoint(corridorPoints, points(i).Index, pointCodes(i - 2))
        Next

        posY = 0
        points(11) = corridorPoints.Add(posX, posY)
        Utilities.AddCodeToPoint(corridorPoints, points(11).Index, pointCodes(5))
        ' Point 12 is where the rounded edge meets the curb top, at angle 90° on a circle centered
        ' at (B + radius, auftrittshoehe - radius).
        posX = sideFactor * (muldenbreite + radius)
        posY = auftrittshoehe
        points(12) = corridorPoints.Add(posX, posY)
        Utilities.AddCodeToPoint(corridorPoints, points(12).Index, pointCodes(0))
        ' Radius des Bordes
        For i As Byte = 6 To 9 Step 1
            posX = sideFactor * (muldenbreite + radius + System.Math.Cos(i * Math.PI / 10) * radius)
            posY = auftrittshoehe - radius + System.Math.Sin(i * Math.PI / 10) * radius
            points(i + 7) = corridorPoints.Add(posX, posY)
        Next
        posX = sideFactor * muldenbreite
        posY = auftrittshoehe - radius
        points(17) = corridorPoints.Add(posX, posY)
        posY = auftrittshoehe - bordhoehe
        points(18) = corridorPoints.Add(posX, posY)
        posX = sideFactor * (muldenbreite + bordbreite)
        points(19) = corridorPoints.Add(posX, posY)
        posY = auftrittshoehe
        points(20) = corridorPoints.Add(posX, posY)

        ' Points 17 to 20 get codes p2 to p5. Points 0–7 and 13–16 receive no point code.
        For i As Byte = 1 To 4 Step 1
            Utilities.AddCodeToPoint(corridorPoints, points(16 + i).Index, pointCodes(i))
        Next

        posX = 0
        ' Point 21 sits on the baseline, one base thickness below the curb bottom at
        ' auftrittshoehe - bordhoehe.
        posY = points(18).Elevation - dickeUnterbeton
        points(21) = corridorPoints.Add(posX, posY)
        posX = sideFactor * (muldenbreite + bordbreite + breiteRueckenstuetze)
        ' The slope is applied over the unsigned horizontal distance to the back of the support,
        ' so its sign alone decides whether point 22 ends lower or higher, on either side. The
        ' default -0.025 over 0.4 + 0.15 + 0.1 lowers it by 0.01625.
        posY = posY + querneigung * (muldenbreite + bordbreite + breiteRueckenstuetze)
        points(22) = corridorPoints.Add(posX, posY)
        posY = auftrittshoehe - versatzRueckenstuetze - abtreppungRueckenstuetze
        points(23) = corridorPoints.Add(posX, posY)
        ' Point 24 reuses the curb back offset, which already carries the side sign.
        posX = points(19).Offset
        posY = auftrittshoehe - versatzRueckenstuetze
        points(24) = corridorPoints.Add(posX, posY)

        ' Points 21 to 24 get codes p10 to p13.
        For i As Byte = 0 To 3 Step 1
            Utilities.AddCodeToPoint(corridorPoints, points(21 + i).Index, pointCodes(9 + i))
        Next

        Dim pointsToDrawLink(1) As Autodesk.Civil.DatabaseServices.Point
        Dim links(26) As Autodesk.Civil.DatabaseServices.Link
        Dim muldeShapeLinks(11) As Autodesk.Civil.DatabaseServices.Link
        Dim bordsteinShapeLinks(8) As Autodesk.Civil.DatabaseServices.Link
        Dim unterbetonShapeLinks(7) As Autodesk.Civil.DatabaseServices.Link

        ' Zeichne Link von Punkt 11 nach 0.
        pointsToDrawLink(0) = points(11)
        pointsToDrawLink(1) = points(0)
        ' Link 0 closes the gutter top from the curb face back to the outer lip. Links 1–8 then
        ' continue from point 0 to point 8, and all nine links 0–8 share code l6.
        links(0) = corridorLinks.Add(pointsToDrawLink)
        ' Zeichne Links der Betonmulde.
        For i As Byte = 1 To 8 Step 1
            pointsToDrawLink(0) = points(i - 1)
            pointsToDrawLink(1) = points(i)
            links(i) = corridorLinks.Add(pointsToDrawLink)
        Next

        ' Codes zuweisen.
        For i As Byte = 0 To 8 Step 1
            Utilities.AddCodeToLink(corridorLinks, links(i).Index, linkCodes(5))
        Next

        ' Zeichne rechten Bordstein.
        For i As Byte = 1 To 3 Step 1
            pointsToDrawLink(0) = points(i + 7)
            pointsToDrawLink(1) = points(i + 8)
            links(i + 8) = corridorLinks.Add(pointsToDrawLink)
            Utilities.AddCodeToLink(corridorLinks, links(i + 8).Index, linkCodes(5 + i))
        Next
        pointsToDrawLink(0) = points(20)
        pointsToDrawLink(1) = points(12)
        ' Link 12 is the flat curb top from the back corner to the start of the rounding, coded
        ' l1. Links 13–17 follow the rounded edge with code l2, and links 18–20 run down the face,
        ' along the bottom and up the back with codes l3–l5.
        links(12) = corridorLinks.Add(pointsToDrawLink)
        Utilities.AddCodeToLink(corridorLinks, links(12).Index, linkCodes(0))
        For i As Byte = 13 To 17 Step 1
            pointsToDrawLink(0) = points(i - 1)
            pointsToDrawLink(1) = points(i)
            links(i) = corridorLinks.Add(pointsToDrawLink)
            Utilities.AddCodeToLink(corridorLinks, links(i).Index, linkCodes(1))
        Next
        For i As Byte = 18 To 20 Step 1
            pointsToDrawLink(0) = points(i - 1)
            pointsToDrawLink(1) = points(i)
            links(i) = corridorLinks.Add(pointsToDrawLink)
            Utilities.AddCodeToLink(corridorLinks, links(i).Index, linkCodes(i - 16))
        Next
        ' Oberbeton zeichnen.
        pointsToDrawLink(0) = points(19)
        pointsToDrawLink(1) = points(24)
        links(21) = corridorLinks.Add(pointsToDrawLink)
        For i As SByte = 3 To 1 Step -1
            pointsToDrawLink(0) = points(i + 21)
            pointsToDrawLink(1) = points(i + 20)
            links(25 - i) = corridorLinks.Add(pointsToDrawLink)
        Next
        pointsToDrawLink(0) = points(21)
        pointsToDrawLink(1) = points(9)
        links(25) = corridorLinks.Add(pointsToDrawLink)
        For i As SByte = 3 To 0 Step -1
            Utilities.AddCodeToLink(corridorLinks, links(25 - i).Index, linkCodes(9 + i))
        Next

        ' Link 26 joins the gutter bottom outer corner to the curb bottom front corner. It gets no
        ' code and is used only to close the base shape.
        pointsToDrawLink(0) = points(10)
        pointsToDrawLink(1) = points(18)
        links(26) = corridorLinks.Add(pointsToDrawLink)
        ' Shapes zeichnen.
        ' Rinne
        For i As Byte = 0 To 11 Step 1
            muldeShapeLinks(i) = links(i)
        Next
        corridorShapes.Add(muldeShapeLinks, paramsString.Value("s3"))
        ' Bordstein.
        For i As Byte = 0 To 8 Step 1
            bordsteinShapeLinks(i) = links(i + 12)
        Next
        corridorShapes.Add(bordsteinShapeLinks, paramsString.Value("s1"))
        ' Oberbeton.
        unterbetonShapeLinks(0) = links(19)
        For i As Byte = 1 To 5 Step 1
            unterbetonShapeLinks(i) = links(i + 20)
        Next
        unterbetonShapeLinks(6) = links(10)
        unterbetonShapeLinks(7) = links(26)
        corridorShapes.Add(unterbetonShapeLinks, paramsString.Value("s2"))

        '' End of user code.

        ' Create the corridor state parameters for the next run ...
        paramsLong.Add("Side", seiteDefault)
        paramsDouble.Add("bordhoehe", bordhoeheDefault)
        paramsDouble.Add("radius", radiusDefault)
        paramsDouble.Add("auftrittshoehe", auftrittshoeheDefault)
        paramsDouble.Add("bordbreite", bordbreiteDefault)
        paramsDouble.Add("muldenhoehe", muldenhoeheDefault)
        paramsDouble.Add("muldentiefe", muldentiefeDefault)
        paramsDouble.Add("muldenbreite", muldenbreiteDefault)
        paramsDouble.Add("seitenbreite", seitenbreiteDefault)
        paramsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
        paramsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        paramsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        paramsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        paramsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
        paramsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        ' Link codes.
        paramsString = corridorState.ParamsString
        For i As Byte = 0 To 12 Step 1    ' i = 0, 1, ..., 12
            Select Case i - 1
                Case 0
                    paramsString.Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")
                Case 4
                    paramsString.Add("l" & (i + 1).ToString, "OK_Fertigteilmulde,Planung")
                Case Else
                    paramsString.Add("l" & (i + 1).ToString, "NONE")
            End Select

            paramsString.Add("p" & (i + 1).ToString, "NONE")
        Next

        ' Shape codes.
        paramsString.Add("s1", "Bordstein")
        paramsString.Add("s2", "Unterbeton")
        paramsString.Add("s3", "Fertigteilmulde")
    End Sub

End Class
