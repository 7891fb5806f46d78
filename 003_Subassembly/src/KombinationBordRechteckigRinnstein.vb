' Builds one cross-section of a corridor subassembly: a kerb with a row of gutter stones in front
' of it, all set in base concrete that rises behind the kerb as a stepped back support.
' GetInputParametersImplement registers the numeric parameters with their defaults, plus the
' point-code, link-code and shape-name strings. DrawImplement reads these back and normalises
' them. It then adds points, then links between those points, then closed shapes made from those
' links. The order matters because links refer to points, and shapes to links, only through fixed
' array slots derived from the gutter-stone count n. Side 1 mirrors every offset.
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

''' <summary>
''' Both overrides use the same parameter keys and defaults, and DrawImplement repeats the
''' registration at its end, so renaming a key means changing it in three places.
''' </summary>
Public Class KombinationBordRechteckigRinnstein
    Inherits SATemplate

    ''' <summary>
    ''' Only a Side of exactly 1 mirrors the section to negative offsets; 0 and every other value
    ''' draw towards positive offsets.
    ''' </summary>
    Const seiteDefault As Integer = 0
    Const bordhoeheDefault As Double = 0.3
    Const auftrittshoeheDefault As Double = 0.12
    Const bordbreiteDefault As Double = 0.15
    ''' <summary>
    ''' The gutter-stone count fixes the size of the point array (2n+12) and the link array (3n+16);
    ''' with 3 stones that is 18 points and 25 links.
    ''' </summary>
    Const anzahlRinnsteineDefault As Integer = 3
    
    Const rinnsteinhoeheDefault As Double = 0.1
    Const rinnsteinbreiteDefault As Double = 0.1
    ''' <summary>
    ''' Declared as Integer but registered and read as a Double slope; positive values make the
    ''' gutter surface rise away from offset 0.
    ''' </summary>
    Const querneigungRinnsteinDefault As Integer = 0
    Const rsUeberhoehungsneigungVerwendenDefault As Integer = 0

    Const dickeUnterbetonDefault As Double = 0.2
    Const breiteRueckenstuetzeDefault As Double = 0.1
    Const versatzRueckenstuetzeDefault As Double = 0.11
    Const abtreppungRueckenstuetzeDefault As Double = 0.03
    ''' <summary>
    ''' Slope applied to the underside of the base concrete between offset 0 and the outer edge of
    ''' the back support; -0.025 over an offset of 0.55 lowers that corner by 0.01375.
    ''' </summary>
    Const vorgabequerneigungDefault As Double = -0.025
    Const ueberhoehungsneigungVerwendenDefault As Integer = 0

    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetInputParametersImplement(corridorState)

        Dim ParamsLong As ParamLongCollection = corridorState.ParamsLong
        Dim ParamsDouble As ParamDoubleCollection = corridorState.ParamsDouble

        ParamsLong.Add("Side", seiteDefault)
        ParamsDouble.Add("bordhoehe", bordhoeheDefault)
        ParamsDouble.Add("auftrittshoehe", auftrittshoeheDefault)
        ParamsDouble.Add("bordbreite", bordbreiteDefault)
        ParamsLong.Add("anzahlRinnsteine", anzahlRinnsteineDefault)

        ParamsDouble.Add("rinnsteinHoehe", rinnsteinhoeheDefault)
        ParamsDouble.Add("rinnsteinBreite", rinnsteinbreiteDefault)
        ParamsDouble.Add("querneigungRinnstein", querneigungRinnsteinDefault)
        ParamsLong.Add("rsUeberhoehungsneigungVerwenden", rsUeberhoehungsneigungVerwendenDefault)

        ParamsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
        ParamsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        ParamsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        ParamsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        ParamsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
        ParamsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        '---------------------------
        'Setting default name templates
        '---------------------------
        Dim ParamsString = corridorState.ParamsString
        ' Slot 1 is skipped, so the keys are l1, l3..l13 and p1, p3..p13; DrawImplement reads key
        ' number k into array index k-1.
        For i As Byte = 0 To 12
            If i <> 1 Then
                Select Case i
                    Case 0
                        ParamsString.Add("l" & (i + 1).ToString(), "OK_Bordstein,Planung")
                    Case 5
                        ParamsString.Add("l" & (i + 1).ToString(), "OK_Rinnstein,Planung")
                    Case Else
                        ParamsString.Add("l" & (i + 1).ToString(), "NONE")
                End Select
                ParamsString.Add("p" & (i + 1).ToString(), "NONE")
            End If
        Next
        ' Shape names: s1 is used for the kerb, s2 for the base concrete and s3 for each gutter
        ' stone.
        ParamsString.Add("s1", "Bordstein")
        ParamsString.Add("s2", "Unterbeton")
        ParamsString.Add("s3", "Rinnstein")
    End Sub

    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)

        Dim ParamsLong = corridorState.ParamsLong
        Dim ParamsDouble = corridorState.ParamsDouble
        Dim ParamsString = corridorState.ParamsString

        Dim Side As Long
        ' Each parameter read below falls back to its constant when reading throws.
        Try
            Side = ParamsLong.Value("Side")
        Catch
            Side = seiteDefault
        End Try
        Dim iSide As Integer = 1
        ' iSide multiplies every horizontal step, so all offsets carry the sign of iSide;
        ' q*iSide*offset therefore equals q*|offset| on either side.
        If Side = 1 Then iSide = -1 Else iSide = 1

        Dim bordhoehe As Double
        Try
            bordhoehe = ParamsDouble.Value("bordhoehe")
        Catch
            bordhoehe = bordhoeheDefault
        End Try
        Dim auftrittshoehe As Double
        Try
            auftrittshoehe = ParamsDouble.Value("auftrittshoehe")
        Catch
            auftrittshoehe = auftrittshoeheDefault
        End Try
        Dim bordbreite As Double
        Try
            bordbreite = ParamsDouble.Value("bordbreite")
        Catch
            bordbreite = bordbreiteDefault
        End Try
        Dim anzahlRinnsteine As Long
        Try
            anzahlRinnsteine = ParamsLong.Value("anzahlRinnsteine")
        Catch
            anzahlRinnsteine = anzahlRinnsteineDefault
        End Try

        Dim rinnsteinhoehe As Double
        Try
            rinnsteinhoehe = ParamsDouble.Value("rinnsteinHoehe")
        Catch
            rinnsteinhoehe = rinnsteinhoeheDefault
        End Try
        Dim rinnsteinbreite As Double
        Try
            rinnsteinbreite = ParamsDouble.Value("rinnsteinBreite")
        Catch
            rinnsteinbreite = rinnsteinbreiteDefault
        End Try
        Dim querneigungRinnstein As Double
        Try
            querneigungRinnstein = ParamsDouble.Value("querneigungRinnstein")
        Catch
            querneigungRinnstein = querneigungRinnsteinDefault
        End Try
        ' Declared without a type, so it holds an Object until CLng converts it for
        ' Utilities.GetSlope.
        Dim rsUeberhoehungsneigungVerwenden
        Try
            rsUeberhoehungsneigungVerwenden = ParamsLong.Value("rsUeberhoehungsneigungVerwenden")
        Catch
            rsUeberhoehungsneigungVerwenden = rsUeberhoehungsneigungVerwendenDefault
        End Try

        ' The value returned by Utilities.GetSlope replaces the entered gutter slope; every gutter
        ' point below uses this returned value.
        querneigungRinnstein = Utilities.GetSlope(Side, CLng(rsUeberhoehungsneigungVerwenden), corridorState, querneigungRinnstein)

        Dim dickeUnterbeton As Double
        Try
            dickeUnterbeton = ParamsDouble.Value("dickeUnterbeton")
        Catch
            dickeUnterbeton = dickeUnterbetonDefault
        End Try

        Dim breiteRueckenstuetze As Double
        Try
            breiteRueckenstuetze = ParamsDouble.Value("breiteRueckenstuetze")
        Catch
            breiteRueckenstuetze = breiteRueckenstuetzeDefault
        End Try
        Dim versatzRueckenstuetze As Double
        Try
            versatzRueckenstuetze = ParamsDouble.Value("versatzRueckenstuetze")
        Catch
            versatzRueckenstuetze = versatzRueckenstuetzeDefault
        End Try
        Dim abtreppungRueckenstuetze As Double
        Try
            abtreppungRueckenstuetze = ParamsDouble.Value("abtreppungRueckenstuetze")
        Catch
            abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        End Try
        Dim vorgabequerneigung As Double
        Try
            vorgabequerneigung = ParamsDouble.Value("vorgabequerneigung")
        Catch
            vorgabequerneigung = vorgabequerneigungDefault
        End Try
        Dim ueberhoehungsneigungVerwenden As Long
        Try
            ueberhoehungsneigungVerwenden = ParamsLong.Value("ueberhoehungsneigungVerwenden")
        Catch
            ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
        End Try

        vorgabequerneigung = Utilities.GetSlope(Side, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)

        Dim linkCodes(12) As String
        Dim pointCodes(12) As String
        ' Index 1 is never filled and stays Nothing; the fallbacks repeat the defaults that
        ' GetInputParametersImplement registers.
        For nr As Byte = 0 To 12
            If nr <> 1 Then
                Try
                    linkCodes(nr) = ParamsString.Value("l" & (nr + 1).ToString())
                Catch
                    Select Case nr
                        Case 0
                            linkCodes(nr) = "OK_Bordstein,Planung"
                        Case 5
                            linkCodes(nr) = "OK_Rinnstein,Planung"
                        Case Else
                            linkCodes(nr) = "NONE"
                    End Select
                End Try
                Try
                    pointCodes(nr) = ParamsString.Value("p" & (nr + 1).ToString())
                Catch
                    pointCodes(nr) = "NONE"
                End Try
                
            End If
        Next


        ' Normalisation: a zero becomes the default and a negative becomes its absolute value, so
        ' every dimension ends up positive.
        If bordhoehe = 0 Then bordhoehe = bordhoeheDefault
        If bordhoehe < 0 Then bordhoehe = -bordhoehe
        If auftrittshoehe = 0 Then auftrittshoehe = auftrittshoeheDefault
        If auftrittshoehe < 0 Then auftrittshoehe = -auftrittshoehe
        ' Keeping the step height at least 0.001 below the kerb height puts the kerb bottom (slot
        ' 2n+6) strictly below the gutter-level kerb point (slot 2n+3).
        If auftrittshoehe >= bordhoehe Then auftrittshoehe = bordhoehe - 0.001
        If bordbreite = 0 Then bordbreite = bordbreiteDefault
        If bordbreite < 0 Then bordbreite = -bordbreite

        ' Negating before the zero test gives the same result as the reverse order, because only
        ' exactly 0 is replaced.
        If anzahlRinnsteine < 0 Then anzahlRinnsteine = -anzahlRinnsteine
        If anzahlRinnsteine = 0 Then anzahlRinnsteine = anzahlRinnsteineDefault

        If dickeUnterbeton = 0 Then dickeUnterbeton = dickeUnterbetonDefault
        If dickeUnterbeton < 0 Then dickeUnterbeton = -dickeUnterbeton
        If rinnsteinhoehe = 0 Then rinnsteinhoehe = rinnsteinhoeheDefault
        If rinnsteinhoehe < 0 Then rinnsteinhoehe = -rinnsteinhoehe
        ' The gutter-stone thickness is capped by the kerb height plus the base thickness minus
        ' the step height, using the values already normalised above; with defaults that is
        ' 0.3+0.2-0.12 = 0.38.
        If rinnsteinhoehe > bordhoehe + dickeUnterbeton - auftrittshoehe Then rinnsteinhoehe = bordhoehe + dickeUnterbeton - auftrittshoehe
        If rinnsteinbreite = 0 Then rinnsteinbreite = rinnsteinbreiteDefault
        If rinnsteinbreite < 0 Then rinnsteinbreite = -rinnsteinbreite

        If breiteRueckenstuetze = 0 Then breiteRueckenstuetze = breiteRueckenstuetzeDefault
        If breiteRueckenstuetze < 0 Then breiteRueckenstuetze = -breiteRueckenstuetze
        If versatzRueckenstuetze = 0 Then versatzRueckenstuetze = versatzRueckenstuetzeDefault
        If versatzRueckenstuetze < 0 Then versatzRueckenstuetze = -versatzRueckenstuetze
        ' Keeps the upper corner of the back support (slot 2n+11) above the kerb bottom.
        If versatzRueckenstuetze >= bordhoehe Then versatzRueckenstuetze = bordhoehe - 0.001
        If abtreppungRueckenstuetze = 0 Then abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        If abtreppungRueckenstuetze < 0 Then abtreppungRueckenstuetze = -abtreppungRueckenstuetze
        ' Keeps the lower step corner (slot 2n+10) above the kerb-bottom elevation. With defaults
        ' it lies 0.11+0.03 = 0.14 below the kerb top.
        If abtreppungRueckenstuetze >= bordhoehe - versatzRueckenstuetze Then abtreppungRueckenstuetze = bordhoehe - versatzRueckenstuetze - 0.001

        Dim pointCollection As Autodesk.Civil.DatabaseServices.PointCollection = corridorState.Points

        Dim lastOffset As Double = 0
        Dim lastElevation As Double = 0

        ' Slot layout: even slots 0..2n are the gutter top, odd slots 1..2n+1 the gutter bottom,
        ' 2n+2 the origin, 2n+3..2n+7 the kerb, and 2n+8..2n+11 the base concrete and back
        ' support.
        Dim points As Point() = New Autodesk.Civil.DatabaseServices.Point(2 * anzahlRinnsteine + 11) {}

        ' The origin point gets no code and anchors the inner face of the base concrete.
        points(2 + 2 * anzahlRinnsteine) = pointCollection.Add(lastOffset, lastElevation, "")

        ' The end faces of the stones are kept perpendicular to the sloped top, so one end corner
        ' is pushed outwards. For a slope of -0.75 and thickness 0.1, sqrt(1+0.5625) = 1.25, so
        ' the top start moves 0.75*0.1/1.25 = 0.06 outwards, while the bottom start stays at
        ' offset 0.
        If querneigungRinnstein < 0 Then
            lastOffset = iSide * Math.Abs(querneigungRinnstein) * rinnsteinhoehe / Math.Sqrt(1 + querneigungRinnstein ^ 2)
            lastElevation = querneigungRinnstein * iSide * lastOffset
        End If
        points(0) = pointCollection.Add(lastOffset, lastElevation, "")
        Utilities.AddCodeToPoint(pointCollection, points(0).Index, pointCodes(6))

        ' Turns the slanted stone width into a horizontal step, so each top link is exactly
        ' rinnsteinbreite long; 0.1 at a slope of 0.75 gives 0.08.
        rinnsteinbreite = rinnsteinbreite / (Math.Sqrt(1 + querneigungRinnstein ^ 2))
        ' Top corners of the stones go into even slots 2j, all on the line elevation = q*|offset|.
        For j As Long = 1 To anzahlRinnsteine
            lastOffset = lastOffset + iSide * rinnsteinbreite
            lastElevation = querneigungRinnstein * iSide * lastOffset
            points(2 * j) = pointCollection.Add(lastOffset, lastElevation, "")
        Next
        Utilities.AddCodeToPoint(pointCollection, points(2 * anzahlRinnsteine).Index, pointCodes(5))

        ' For a positive slope, the bottom start is the corner pushed outwards instead. For 0.75
        ' and thickness 0.1 it sits at offset 0.06, and the top start stays at offset 0.
        If querneigungRinnstein > 0 Then
            lastOffset = iSide * Math.Abs(querneigungRinnstein) * rinnsteinhoehe / Math.Sqrt(1 + querneigungRinnstein ^ 2)
            lastElevation = querneigungRinnstein * iSide * lastOffset
        Else
            lastOffset = 0
        End If

        ' A vertical drop of h*sqrt(1+q²) between the top line and the bottom line gives a
        ' perpendicular thickness of h; for 0.75 and 0.1 the drop is 0.125.
        Dim verticalDistanceBetweenRinnstein As Double = -rinnsteinhoehe * Math.Sqrt(1 + querneigungRinnstein ^ 2)

        lastElevation = querneigungRinnstein * iSide * lastOffset + verticalDistanceBetweenRinnstein
        points(1) = pointCollection.Add(lastOffset, lastElevation, "")
        Utilities.AddCodeToPoint(pointCollection, points(1).Index, pointCodes(7))

        ' Bottom corners go into odd slots 2j+1. For 3 stones at a slope of 0.75 they lie at
        ' offsets 0.06, 0.14, 0.22 and 0.30, with elevations from -0.08 upwards.
        For j As Long = 1 To anzahlRinnsteine
            lastOffset = lastOffset + iSide * rinnsteinbreite
            lastElevation = querneigungRinnstein * iSide * lastOffset + verticalDistanceBetweenRinnstein
            points(2 * j + 1) = pointCollection.Add(lastOffset, lastElevation, "")
        Next
        Utilities.AddCodeToPoint(pointCollection, points(2 * anzahlRinnsteine + 1).Index, pointCodes(8))

        ' The kerb starts at the outermost gutter corner: the bottom one for a positive slope,
        ' otherwise the top one.
        If querneigungRinnstein > 0 Then
            lastOffset = points(2 * anzahlRinnsteine + 1).Offset
        Else
            lastOffset = points(2 * anzahlRinnsteine).Offset
        End If
        ' On the gutter top line. For a zero or negative slope this point coincides with slot 2n.
        lastElevation = querneigungRinnstein * Math.Abs(lastOffset)
        points(2 * anzahlRinnsteine + 3) = pointCollection.Add(lastOffset, lastElevation, "")
        ' Kerb top-inner corner, raised by the step height above the gutter surface.
        lastElevation = points(2 * anzahlRinnsteine + 3).Elevation + auftrittshoehe
        points(2 * anzahlRinnsteine + 4) = pointCollection.Add(lastOffset, lastElevation, "")
        Utilities.AddCodeToPoint(pointCollection, points(2 * anzahlRinnsteine + 4).Index, pointCodes(0))

        'Punkt Bord oben-außen
        lastOffset = points(2 * anzahlRinnsteine + 3).Offset + iSide * bordbreite
        ' The next three points run clockwise around the kerb: outward by bordbreite, down by the
        ' full kerb height, then back to the inner face.
        points(2 * anzahlRinnsteine + 5) = pointCollection.Add(lastOffset, lastElevation, "")
        lastElevation = lastElevation - bordhoehe
        points(2 * anzahlRinnsteine + 6) = pointCollection.Add(lastOffset, lastElevation, "")
        'Punkt Bord unten-außen
        lastOffset = points(2 * anzahlRinnsteine + 3).Offset
        points(2 * anzahlRinnsteine + 7) = pointCollection.Add(lastOffset, lastElevation, "")
        For j As Byte = 0 To 2
            ' Slots 2n+5, 2n+6 and 2n+7 receive codes p5, p4 and p3, in that reverse order.
            Utilities.AddCodeToPoint(pointCollection, points(2 * anzahlRinnsteine + 5 + j).Index, pointCodes(4 - j))
        Next

        'Punkt Rinnstein unten außen
        lastOffset = 0
        ' Inner bottom corner of the base concrete at offset 0, the base thickness below the kerb
        ' bottom. With a slope of 0 and defaults this is -0.18-0.2 = -0.38.
        lastElevation = lastElevation - dickeUnterbeton
        points(2 * anzahlRinnsteine + 8) = pointCollection.Add(lastOffset, lastElevation, "")
        'Punkt Rückenstütze unten außen
        lastOffset = points(2 * anzahlRinnsteine + 5).Offset + iSide * breiteRueckenstuetze
        ' Outer bottom corner, one back-support width beyond the kerb's outer face (0.45+0.1 =
        ' 0.55 with defaults), adjusted by the base slope over its absolute offset.
        lastElevation = lastElevation + vorgabequerneigung * Math.Abs(lastOffset)
        points(2 * anzahlRinnsteine + 9) = pointCollection.Add(lastOffset, lastElevation, "")
        'Punkt Rückenstütze oben außen
        lastElevation = points(2 * anzahlRinnsteine + 5).Elevation - versatzRueckenstuetze - abtreppungRueckenstuetze
        points(2 * anzahlRinnsteine + 10) = pointCollection.Add(lastOffset, lastElevation, "")

        lastOffset = points(2 * anzahlRinnsteine + 5).Offset
        lastElevation = points(2 * anzahlRinnsteine + 3).Elevation + auftrittshoehe - versatzRueckenstuetze
        points(2 * anzahlRinnsteine + 11) = pointCollection.Add(lastOffset, lastElevation, "")

        For j As Byte = 0 To 3
            ' Slots 2n+8 to 2n+11 receive codes p10 to p13.
            Utilities.AddCodeToPoint(pointCollection, points(2 * anzahlRinnsteine + 8 + j).Index, pointCodes(9 + j))
        Next

        Dim LinkCollection As Autodesk.Civil.DatabaseServices.LinkCollection = corridorState.Links

        'draw horizontal link
        Dim harr(1) As Point
        ' Link layout: 0..n-1 are the top faces, n..2n-1 the bottom faces, 2n..3n the end faces
        ' and joints, 3n+1..3n+4 the kerb outline, and 3n+4..3n+15 the base-concrete outline,
        ' which shares the kerb bottom at 3n+4.
        Dim links(3 * anzahlRinnsteine + 15) As Link
        ' Top faces run from the outer to the inner corner; every one gets code l6.
        For j As Long = 1 To anzahlRinnsteine
            harr(0) = points(2 * j)
            harr(1) = points(2 * j - 2)
            links(j - 1) = LinkCollection.Add(harr, "")
            Utilities.AddCodeToLink(LinkCollection, links(j - 1).Index, linkCodes(5))
        Next
        ' Bottom faces run from the inner to the outer corner; every one gets code l8.
        For j As Long = 1 To anzahlRinnsteine
            harr(0) = points(2 * j - 1)
            harr(1) = points(2 * j + 1)
            links(j + anzahlRinnsteine - 1) = LinkCollection.Add(harr, "")
            Utilities.AddCodeToLink(LinkCollection, links(j + anzahlRinnsteine - 1).Index, linkCodes(7))
        Next

        'draw link rinnstein boden
        harr(0) = points(0)
        harr(1) = points(1)
        ' The inner end face of the first stone; for k=1 the gutter-stone shape loop takes it as
        ' the stone's left side.
        links(2 * anzahlRinnsteine) = LinkCollection.Add(harr, "")
        Utilities.AddCodeToLink(LinkCollection, links(2 * anzahlRinnsteine).Index, linkCodes(6))

        ' Joints between neighbouring stones get no code and are shared by the two stones that
        ' meet there.
        For j As Long = 1 To anzahlRinnsteine - 1
            harr(0) = points(2 * j)
            harr(1) = points(2 * j + 1)
            links(2 * anzahlRinnsteine + j) = LinkCollection.Add(harr, "")
        Next
        harr(0) = points(2 * anzahlRinnsteine)
        harr(1) = points(2 * anzahlRinnsteine + 1)
        ' The outer end face of the last stone; it closes the last stone's shape.
        links(3 * anzahlRinnsteine) = LinkCollection.Add(harr, "")
        Utilities.AddCodeToLink(LinkCollection, links(3 * anzahlRinnsteine).Index, linkCodes(8))
        harr(0) = points(2 * anzahlRinnsteine + 7)
        harr(1) = points(2 * anzahlRinnsteine + 4)
        ' The full kerb inner face, from bottom to top, is the kerb shape's first side;
        ' links(3n+5) covers only its lower part, for the base outline.
        links(3 * anzahlRinnsteine + 1) = LinkCollection.Add(harr, "")
        Utilities.AddCodeToLink(LinkCollection, links(3 * anzahlRinnsteine + 1).Index, linkCodes(2))
        harr(0) = points(2 * anzahlRinnsteine + 4)
        harr(1) = points(2 * anzahlRinnsteine + 5)
        links(3 * anzahlRinnsteine + 2) = LinkCollection.Add(harr, "")
        Utilities.AddCodeToLink(LinkCollection, links(3 * anzahlRinnsteine + 2).Index, linkCodes(0))
        harr(0) = points(2 * anzahlRinnsteine + 5)
        harr(1) = points(2 * anzahlRinnsteine + 6)
        links(3 * anzahlRinnsteine + 3) = LinkCollection.Add(harr, "")
        harr(0) = points(2 * anzahlRinnsteine + 6)
        harr(1) = points(2 * anzahlRinnsteine + 7)
        links(3 * anzahlRinnsteine + 4) = LinkCollection.Add(harr, "")
        For j As Byte = 0 To 1
            Utilities.AddCodeToLink(LinkCollection, links(3 * anzahlRinnsteine + 3 + j).Index, linkCodes(4 - j))
        Next
        ' From here, links trace the base-concrete boundary, beginning at the kerb bottom: up the
        ' kerb face to slot 2n+3, along and under the gutter back to slot 0, to the origin, and
        ' down.
        harr(0) = points(2 * anzahlRinnsteine + 7)
        harr(1) = points(2 * anzahlRinnsteine + 3)
        links(3 * anzahlRinnsteine + 5) = LinkCollection.Add(harr, "")
        harr(0) = points(2 * anzahlRinnsteine + 3)
        harr(1) = points(2 * anzahlRinnsteine)
        links(3 * anzahlRinnsteine + 6) = LinkCollection.Add(harr, "")
        harr(0) = points(2 * anzahlRinnsteine)
        harr(1) = points(2 * anzahlRinnsteine + 1)
        ' Same end points as links(3n), but a separate link so that the base outline is a closed
        ' chain of its own.
        links(3 * anzahlRinnsteine + 7) = LinkCollection.Add(harr, "")
        harr(0) = points(2 * anzahlRinnsteine + 1)
        harr(1) = points(1)
        links(3 * anzahlRinnsteine + 8) = LinkCollection.Add(harr, "")
        harr(0) = points(1)
        harr(1) = points(0)
        links(3 * anzahlRinnsteine + 9) = LinkCollection.Add(harr, "")
        harr(0) = points(0)
        harr(1) = points(2 * anzahlRinnsteine + 2)
        ' When the gutter slope is zero or positive, slot 0 is the origin itself, so this link has
        ' no length.
        links(3 * anzahlRinnsteine + 10) = LinkCollection.Add(harr, "")
        harr(0) = points(2 * anzahlRinnsteine + 2)
        harr(1) = points(2 * anzahlRinnsteine + 8)
        links(3 * anzahlRinnsteine + 11) = LinkCollection.Add(harr, "")
        ' Adds the base-concrete underside and the two back-support faces: from 2n+8 to 2n+9, from
        ' 2n+9 to 2n+10, and from 2n+10 to 2n+11.
        For j As Byte = 1 To 3
            harr(0) = points(2 * anzahlRinnsteine + j + 7)
            harr(1) = points(2 * anzahlRinnsteine + j + 8)
            links(3 * anzahlRinnsteine + j + 11) = LinkCollection.Add(harr, "")
        Next
        For j As Byte = 0 To 3
            Utilities.AddCodeToLink(LinkCollection, links(3 * anzahlRinnsteine + 11 + j).Index, linkCodes(9 + j))
        Next
        harr(0) = points(2 * anzahlRinnsteine + 11)
        harr(1) = points(2 * anzahlRinnsteine + 6)
        ' Closes the base outline from the back-support corner down the kerb's outer face to the
        ' kerb bottom corner.
        links(3 * anzahlRinnsteine + 15) = LinkCollection.Add(harr, "")

        '----------------------------
        'draw regions
        '----------------------------

        'Rinnstein
        Dim shapes As Autodesk.Civil.DatabaseServices.ShapeCollection = corridorState.Shapes
        Dim regionLinks(3) As Link
        ' Each stone k is closed by its top face, its left side (the inner end face for k=1,
        ' otherwise joint k-1), its bottom face, and its right side (joint k, or the outer end
        ' face for k=n).
        For k As Long = 1 To anzahlRinnsteine
            regionLinks(0) = links(k - 1)
            regionLinks(1) = links(k + 2 * anzahlRinnsteine - 1)
            regionLinks(2) = links(k + anzahlRinnsteine - 1)
            regionLinks(3) = links(k + 2 * anzahlRinnsteine)
            shapes.Add(regionLinks, ParamsString.Value("s3"))
        Next

        'Bordstein
        regionLinks = New Link(3) {}
        ' Kerb shape: inner face, top, outer face and bottom, in the order they were added.
        For k As Byte = 0 To 3
            regionLinks(k) = links(3 * anzahlRinnsteine + k + 1)
        Next
        shapes.Add(regionLinks, ParamsString.Value("s1"))

        'Unterbeton
        regionLinks = New Link(11) {}
        ' Base-concrete shape: the twelve links from 3n+4 through 3n+15, forming the closed chain
        ' from the kerb bottom round to the kerb's outer face.
        For k As Byte = 0 To 11
            regionLinks(k) = links(3 * anzahlRinnsteine + k + 4)
        Next
        shapes.Add(regionLinks, ParamsString.Value("s2"))

        ' Repeats the parameter and name-template registration of GetInputParametersImplement with
        ' the same keys and defaults.
        ParamsLong.Add("Side", seiteDefault)
        ParamsDouble.Add("bordhoehe", bordhoeheDefault)
        ParamsDouble.Add("auftrittshoehe", auftrittshoeheDefault)
        ParamsDouble.Add("bordbreite", bordbreiteDefault)
        ParamsLong.Add("anzahlRinnsteine", anzahlRinnsteineDefault)

        ParamsDouble.Add("rinnsteinHoehe", rinnsteinhoeheDefault)
        ParamsDouble.Add("rinnsteinBreite", rinnsteinbreiteDefault)
        ParamsDouble.Add("querneigungRinnstein", querneigungRinnsteinDefault)
        ParamsLong.Add("rsUeberhoehungsneigungVerwenden", rsUeberhoehungsneigungVerwendenDefault)

        ParamsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
        ParamsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        ParamsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        ParamsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        ParamsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
        ParamsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        'Setting default name templates
        ParamsString = corridorState.ParamsString
        For nr As Byte = 0 To 12
            If nr <> 1 Then
                Select Case nr
                    Case 0
                        ParamsString.Add("l" & (nr + 1).ToString(), "OK_Bordstein,Planung")
                    Case 5
                        ParamsString.Add("l" & (nr + 1).ToString(), "OK_Rinnstein,Planung")
                    Case Else
                        ParamsString.Add("l" & (nr + 1).ToString(), "NONE")
                End Select
                ParamsString.Add("p" & (nr + 1).ToString(), "NONE")
            End If
        Next
        ParamsString.Add("s1", "Bordstein")
        ParamsString.Add("s2", "Unterbeton")
        ParamsString.Add("s3", "Rinnstein")


    End Sub

End Class
