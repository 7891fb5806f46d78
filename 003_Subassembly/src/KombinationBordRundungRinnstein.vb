' Builds the cross-section of a Civil 3D subassembly: a block with a rounded top front edge, a row
' of equal blocks along a cross slope in front of it, and a bedding polygon that wraps under both
' and runs out behind. GetInputParametersImplement registers the editable inputs: numeric values,
' the point and link codes p1..p13 and l1..l13, and the shape names s1..s3. DrawImplement reads
' each input back with a fallback and clamps the values so the geometry stays closed. It then adds
' points into fixed slots of points1, joins them by slot into links stored in links2, and groups
' link slots into shapes. All output goes into the collections of the corridorState passed in, and
' points must exist before links and links before shapes, because each step indexes the array
' built by the one before.
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

''' <summary>
''' Works through the two SATemplate overrides: the first declares inputs and defaults, the second
''' reads them and writes points, links and shapes into the corridorState.
''' </summary>
Public Class KombinationBordRundungRinnstein
    Inherits SATemplate

    ''' <summary>
    ''' Only a Side value of 1 mirrors the drawing (richtung = -1); every other value draws toward
    ''' positive offsets.
    ''' </summary>
    Const seiteDefault As Integer = 0
    Const bordhoeheDefault As Double = 0.3
    Const radiusDefault As Double = 0.03
    Const auftrittshoeheDefault As Double = 0.03
    Const bordbreiteDefault As Double = 0.15
    ''' <summary>
    ''' Sizes the point, link and shape arrays in DrawImplement; a 0 read from the inputs is
    ''' replaced by this value.
    ''' </summary>
    Const anzahlRinnsteineDefault As Integer = 3
    Const rinnsteinhoeheDefault As Double = 0.1
    Const rinnsteinbreiteDefault As Double = 0.1
    ''' <summary>
    ''' A value of 0 means a level gutter: neither end face is shifted, and the block thickness
    ''' becomes a plain vertical drop of rinnsteinhoehe.
    ''' </summary>
    Const querneigungRinnsteinDefault As Integer = 0
    Const rsUeberhoehungsneigungVerwendenDefault As Integer = 0
    Const dickeUnterbetonDefault As Double = 0.2
    Const breiteRueckenstuetzeDefault As Double = 0.1
    Const versatzRueckenstuetzeDefault As Double = 0.11
    Const abtreppungRueckenstuetzeDefault As Double = 0.03
    ''' <summary>
    ''' Slope of the bedding's bottom edge behind the curb; it passes through Utilities.GetSlope
    ''' before use and is applied to the absolute offset.
    ''' </summary>
    Const vorgabequerneigungDefault As Double = -0.025
    Const ueberhoehungsneigungVerwendenDefault As Integer = 0

    'This routine creates the Input parameters needed for the Edit tab. Only editable items need to be placed
    'in this area. Examples would be items the user needs to select like Codes, Pavement Components, as well as
    'Dimensions that can be edited
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)

        ' The base class gets its turn before the subassembly-specific inputs are added.
        MyBase.GetInputParametersImplement(corridorState)

        Dim paramsLong As ParamLongCollection = corridorState.ParamsLong
        Dim paramsDouble As ParamDoubleCollection = corridorState.ParamsDouble

        ' DrawImplement reads these same names; if a read fails there, the matching constant above
        ' is used instead.
        paramsLong.Add("Side", seiteDefault)
        paramsDouble.Add("bordhoehe", bordhoeheDefault)
        paramsDouble.Add("radius", radiusDefault)
        paramsDouble.Add("auftrittshoehe", auftrittshoeheDefault)
        paramsDouble.Add("bordbreite", bordbreiteDefault)
        paramsLong.Add("anzahlRinnsteine", anzahlRinnsteineDefault)
        paramsDouble.Add("rinnsteinHoehe", rinnsteinhoeheDefault)
        paramsDouble.Add("rinnsteinBreite", rinnsteinbreiteDefault)
        paramsDouble.Add("querneigungRinnstein", querneigungRinnsteinDefault)
        paramsLong.Add("rsUeberhoehungsneigungVerwenden", rsUeberhoehungsneigungVerwendenDefault)
        paramsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
        paramsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        paramsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        paramsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        paramsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
        paramsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        Dim paramStrings As ParamStringCollection = corridorState.ParamsString

        'Code Links and Points can be named anything you feel is appropriate.
        For i As Byte = 0 To 12
            ' i is zero based, so each key ends in i + 1: i = 1 gives "l2", used for the five
            ' rounding arc links, and i = 5 gives "l6", used for the gutter top links; all p keys
            ' start as "NONE".
            Select Case i
                Case 1 'Bordsteinoberkante außen
                    paramStrings.Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")
                Case 5 'Rinnste
                    paramStrings.Add("l" & (i + 1).ToString, "OK_Rinnstein,Planung")
                Case Else
                    paramStrings.Add("l" & (i + 1).ToString, "NONE")
            End Select
            paramStrings.Add("p" & (i + 1).ToString, "NONE")
        Next
        ' DrawImplement reads these three names with no fallback when it adds the curb, bedding
        ' and gutter block shapes.
        paramStrings.Add("s1", "Bordstein")
        paramStrings.Add("s2", "Unterbeton")
        paramStrings.Add("s3", "Rinnstein")


    End Sub

    'This routine is the main routine that draws the Subassembly. All geometry, links, and shapes are created here
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)

        Dim paramsLong As ParamLongCollection = corridorState.ParamsLong
        Dim paramsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim paramStrings As ParamStringCollection = corridorState.ParamsString

        Dim seite As Long

        ' Each input is read in its own Try, so one failed read replaces only that value with its
        ' default.
        Try
            seite = paramsLong.Value("Side")
        Catch
            seite = seiteDefault
        End Try

        ' richtung multiplies every horizontal step, so side 1 mirrors about offset 0; elevations
        ' use richtung * x or Math.Abs(x), so they stay the same on both sides.
        Dim richtung As SByte = 1
        If seite = 1 Then
            richtung = -1
        Else
            richtung = 1
        End If

        Dim bordhoehe As Double
        Dim radius As Double
        Dim auftrittshoehe As Double
        Dim bordbreite As Double
        Dim anzahlRinnsteine As Long
        Dim rinnsteinhoehe As Double
        Dim rinnsteinbreite As Double
        Dim querneigungRinnstein As Double
        Dim rsUeberhoehungsneigungVerwenden As Object
        Dim dickeUnterbeton As Double
        Dim breiteRueckenstuetze As Double
        Dim versatzRueckenstuetze As Double
        Dim abtreppungRueckenstuetze As Double
        Dim vorgabequerneigung As Double
        Dim ueberhoehungsneigungVerwenden As Long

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
            anzahlRinnsteine = paramsLong.Value("anzahlRinnsteine")
        Catch
            anzahlRinnsteine = anzahlRinnsteineDefault
        End Try

        Try
            rinnsteinhoehe = paramsDouble.Value("rinnsteinHoehe")
        Catch
            rinnsteinhoehe = rinnsteinhoeheDefault
        End Try

        Try
            rinnsteinbreite = paramsDouble.Value("rinnsteinBreite")
        Catch
            rinnsteinbreite = rinnsteinbreiteDefault
        End Try

        Try
            querneigungRinnstein = paramsDouble.Value("querneigungRinnstein")
        Catch
            querneigungRinnstein = querneigungRinnsteinDefault
        End Try

        Try
            rsUeberhoehungsneigungVerwenden = paramsLong.Value("rsUeberhoehungsneigungVerwenden")
        Catch
            rsUeberhoehungsneigungVerwenden = rsUeberhoehungsneigungVerwendenDefault
        End Try

        ' The entered gutter slope, the side and the rsUeberhoehungsneigungVerwenden flag go to
        ' Utilities.GetSlope, and its result replaces the slope before any point is placed.
        querneigungRinnstein = Utilities.GetSlope(seite, CLng(rsUeberhoehungsneigungVerwenden), corridorState, querneigungRinnstein)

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
            vorgabequerneigung = paramsDouble.Value("vorgabequerneigung")
        Catch
            vorgabequerneigung = vorgabequerneigungDefault
        End Try

        Try
            ueberhoehungsneigungVerwenden = paramsLong.Value("ueberhoehungsneigungVerwenden")
        Catch
            ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
        End Try

        ' The same substitution is made for the bedding slope, this time driven by
        ' ueberhoehungsneigungVerwenden.
        vorgabequerneigung = Utilities.GetSlope(seite, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)


        ' Index k holds the code for key k + 1. The fallbacks repeat the registered defaults, so a
        ' missing l2 or l6 still gets its planning code.
        Dim paramStringsValues(12) As String
        Dim codePointsValues(12) As String
        For i As Byte = 0 To 12
            Try
                paramStringsValues(i) = paramStrings.Value("l" & (i + 1).ToString)
            Catch
                Select Case i
                    Case 1 'Bordsteinoberkante außen
                        paramStringsValues(i) = "OK_Bordstein,Planung"
                    Case 5 'Rinnste
                        paramStringsValues(i) = "OK_Rinnstein,Planung"
                    Case Else
                        paramStringsValues(i) = "NONE"
                End Select
            End Try
            Try
                codePointsValues(i) = paramStrings.Value("p" & (i + 1).ToString)
            Catch
                codePointsValues(i) = "NONE"
            End Try
        Next

        ' Each dimension is normalised the same way: 0 becomes the default, a negative value
        ' becomes its absolute value, and clamps then keep the dimensions consistent with one
        ' another.
        If (bordhoehe = 0.0) Then bordhoehe = bordhoeheDefault
        If (bordhoehe < 0.0) Then bordhoehe = -bordhoehe
        If (bordbreite = 0.0) Then bordbreite = bordbreiteDefault
        If (bordbreite < 0.0) Then bordbreite = -bordbreite
        If (radius = 0.0) Then radius = radiusDefault
        If (radius < 0.0) Then radius = -radius
        ' The arc centre lies one radius inside both the front face and the top, so the radius
        ' must stay below both dimensions. For example, radius 0.2 with bordbreite 0.15 becomes
        ' 0.149.
        If (radius >= bordbreite) Then radius = bordbreite - 0.001
        If (radius >= bordhoehe) Then radius = bordhoehe - 0.001
        If (auftrittshoehe = 0.0) Then auftrittshoehe = auftrittshoeheDefault
        If (auftrittshoehe < 0.0) Then auftrittshoehe = -auftrittshoehe
        ' The curb bottom lies at foot elevation + auftrittshoehe - bordhoehe, so this cap keeps
        ' it at or below the gutter top line at the front face.
        If (auftrittshoehe > bordhoehe) Then auftrittshoehe = bordhoehe
        ' A negative count is flipped first, so only a true 0 falls back to the default of 3.
        If (anzahlRinnsteine < 0) Then anzahlRinnsteine = -anzahlRinnsteine
        If (anzahlRinnsteine = 0) Then anzahlRinnsteine = anzahlRinnsteineDefault
        If (dickeUnterbeton = 0.0) Then dickeUnterbeton = dickeUnterbetonDefault
        If (dickeUnterbeton < 0.0) Then dickeUnterbeton = -dickeUnterbeton
        If (rinnsteinhoehe = 0.0) Then rinnsteinhoehe = rinnsteinhoeheDefault
        If (rinnsteinhoehe < 0.0) Then rinnsteinhoehe = -rinnsteinhoehe
        ' Caps the gutter depth at the distance from the curb foot down to the bedding bottom.
        ' With the defaults, 0.3 + 0.2 - 0.03 = 0.47.
        If (rinnsteinhoehe > bordhoehe + dickeUnterbeton - auftrittshoehe) Then rinnsteinhoehe = bordhoehe + dickeUnterbeton - auftrittshoehe
        If (rinnsteinbreite = 0.0) Then rinnsteinbreite = rinnsteinbreiteDefault
        If (rinnsteinbreite < 0.0) Then rinnsteinbreite = -rinnsteinbreite

        If (breiteRueckenstuetze = 0.0) Then breiteRueckenstuetze = breiteRueckenstuetzeDefault
        If (breiteRueckenstuetze < 0.0) Then breiteRueckenstuetze = -breiteRueckenstuetze

        If (versatzRueckenstuetze = 0.0) Then versatzRueckenstuetze = versatzRueckenstuetzeDefault
        If (versatzRueckenstuetze < 0.0) Then versatzRueckenstuetze = -versatzRueckenstuetze
        ' Keeps the point where the back support meets the curb back (top - versatz) above the
        ' curb bottom.
        If (versatzRueckenstuetze >= bordhoehe) Then versatzRueckenstuetze = bordhoehe - 0.001

        If (abtreppungRueckenstuetze = 0.0) Then abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        If (abtreppungRueckenstuetze < 0.0) Then abtreppungRueckenstuetze = -abtreppungRueckenstuetze
        ' Keeps point 2n+15 (top - versatz - abtreppung) above the curb bottom. For example, 0.3 -
        ' 0.11 = 0.19 caps abtreppung at 0.189.
        If (abtreppungRueckenstuetze >= bordhoehe - versatzRueckenstuetze) Then abtreppungRueckenstuetze = bordhoehe - versatzRueckenstuetze - 0.001


        Dim points As PointCollection = corridorState.Points
        Dim x1 As Double = 0
        Dim y1 As Double = 0
        Dim y2 As Double

        ' Slot layout, with n = anzahlRinnsteine: even slots 0..2n hold gutter top corners, odd
        ' slots 1..2n+1 bottom corners, 2n+2 the origin, 2n+3 the curb front foot, 2n+4..2n+9 the
        ' arc, 2n+10..2n+12 the other curb corners, and 2n+13..2n+16 the bedding corners. With n =
        ' 3 that is 23 slots.
        Dim points1(2 * anzahlRinnsteine + 16) As Point

        ' An uncoded point at offset 0, elevation 0; only the bedding outline passes through it.
        points1(2 * anzahlRinnsteine + 2) = points.Add(x1, y1, "")

        ' On a falling slope, the inner top corner moves outward by h·|q|/√(1+q²) so the inner end
        ' face stays perpendicular to the sloped blocks. On a rising slope, the bottom corner
        ' moves instead.
        If querneigungRinnstein < 0 Then
            x1 = richtung * Math.Abs(querneigungRinnstein) * rinnsteinhoehe / Math.Sqrt(1.0 + querneigungRinnstein ^ 2)
            y1 = querneigungRinnstein * richtung * x1
        End If

        points1(0) = points.Add(x1, y1, "")
        Utilities.AddCodeToPoint(points, points1(0).Index, codePointsValues(6))
        ' Shrinks the horizontal step so each block measures rinnsteinbreite along the slope. For
        ' example, q = 0.04 turns 0.1 into 0.1 / 1.0008 ≈ 0.09992.
        rinnsteinbreite = rinnsteinbreite / Math.Sqrt(1.0 + querneigungRinnstein ^ 2)
        For i = 1 To anzahlRinnsteine
            x1 = x1 + richtung * rinnsteinbreite
            ' richtung * x1 is never negative here, so the elevation equals q·|x| on either side.
            y1 = querneigungRinnstein * richtung * x1
            points1(2 * i) = points.Add(x1, y1, "")
        Next
        Utilities.AddCodeToPoint(points, points1(2 * anzahlRinnsteine).Index, codePointsValues(5))

        If querneigungRinnstein > 0 Then
            x1 = richtung * Math.Abs(querneigungRinnstein) * rinnsteinhoehe / Math.Sqrt(1.0 + querneigungRinnstein ^ 2)
            y1 = querneigungRinnstein * richtung * x1
        Else
            x1 = 0
        End If
        ' Dropping h·√(1+q²) vertically, together with the horizontal shift, makes the
        ' perpendicular thickness exactly rinnsteinhoehe.
        y2 = -rinnsteinhoehe * Math.Sqrt(1.0 + querneigungRinnstein ^ 2)
        y1 = querneigungRinnstein * richtung * x1 + y2
        points1(1) = points.Add(x1, y1, "")
        Utilities.AddCodeToPoint(points, points1(1).Index, codePointsValues(7))
        For i = 1 To anzahlRinnsteine
            x1 = x1 + richtung * rinnsteinbreite
            y1 = querneigungRinnstein * richtung * x1 + y2
            points1(2 * i + 1) = points.Add(x1, y1, "")
        Next
        Utilities.AddCodeToPoint(points, points1(2 * anzahlRinnsteine + 1).Index, codePointsValues(8))


        ' Takes the outer corner that lies further out: the bottom one when the slope rises, the
        ' top one otherwise. Its offset is projected back onto the top line to give the curb's
        ' front foot.
        If querneigungRinnstein > 0 Then
            x1 = points1(2 * anzahlRinnsteine + 1).Offset
        Else
            x1 = points1(2 * anzahlRinnsteine).Offset
        End If
        y1 = querneigungRinnstein * Math.Abs(x1)

        points1(2 * anzahlRinnsteine + 3) = points.Add(x1, y1, "")

        ' Centre of the rounding: one radius in from the front face and one radius below the curb
        ' top, which sits auftrittshoehe above the foot.
        Dim x3 As Double = x1 + richtung * radius
        Dim y3 As Double = points1(2 * anzahlRinnsteine + 3).Elevation + auftrittshoehe - radius

        y1 = y3
        points1(2 * anzahlRinnsteine + 4) = points.Add(x1, y1, "")
        Utilities.AddCodeToPoint(points, points1(2 * anzahlRinnsteine + 4).Index, codePointsValues(1))

        ' Angles 162°, 144°, 126° and 108° fill slots 2n+5..2n+8, so with 2n+4 at 180° and 2n+9 at
        ' 90° the quarter arc is five 18° chords. For example, radius 0.03 at i = 9 gives x3 -
        ' 0.0285·richtung and y3 + 0.0093.
        For i As SByte = 9 To 6 Step -1
            x1 = x3 + richtung * Math.Cos(i * Math.PI / 10.0) * radius
            y1 = y3 + Math.Sin(i * Math.PI / 10.0) * radius
            points1(2 * anzahlRinnsteine + 14 - i) = points.Add(x1, y1, "")
        Next

        x1 = x3
        y1 = points1(2 * anzahlRinnsteine + 3).Elevation + auftrittshoehe
        points1(2 * anzahlRinnsteine + 9) = points.Add(x1, y1, "")
        Utilities.AddCodeToPoint(points, points1(2 * anzahlRinnsteine + 9).Index, codePointsValues(0))

        ' Back top corner, bordbreite out from the front face, at curb-top elevation.
        x1 = points1(2 * anzahlRinnsteine + 3).Offset + richtung * bordbreite
        points1(2 * anzahlRinnsteine + 10) = points.Add(x1, y1, "")

        y1 = y1 - bordhoehe
        points1(2 * anzahlRinnsteine + 11) = points.Add(x1, y1, "")

        x1 = points1(2 * anzahlRinnsteine + 3).Offset
        points1(2 * anzahlRinnsteine + 12) = points.Add(x1, y1, "")
        ' Slots 2n+10, 2n+11 and 2n+12 receive p5, p4 and p3 respectively.
        For i As Byte = 0 To 2
            Utilities.AddCodeToPoint(points, points1(2 * anzahlRinnsteine + 10 + i).Index, codePointsValues(4 - i))
        Next

        ' The bedding bottom starts at offset 0, dickeUnterbeton below the curb bottom.
        x1 = 0
        y1 = y1 - dickeUnterbeton
        points1(2 * anzahlRinnsteine + 13) = points.Add(x1, y1, "")

        x1 = points1(2 * anzahlRinnsteine + 10).Offset + richtung * breiteRueckenstuetze
        ' The bedding slope applies over the full distance from offset 0 out to
        ' breiteRueckenstuetze beyond the curb back.
        y1 = y1 + vorgabequerneigung * Math.Abs(x1)
        points1(2 * anzahlRinnsteine + 14) = points.Add(x1, y1, "")

        ' The back support steps up to versatzRueckenstuetze + abtreppungRueckenstuetze below the
        ' curb top, then (2n+16) meets the curb back face versatzRueckenstuetze below the top.
        y1 = points1(2 * anzahlRinnsteine + 10).Elevation - versatzRueckenstuetze - abtreppungRueckenstuetze
        points1(2 * anzahlRinnsteine + 15) = points.Add(x1, y1, "")

        x1 = points1(2 * anzahlRinnsteine + 10).Offset
        y1 = points1(2 * anzahlRinnsteine + 3).Elevation + auftrittshoehe - versatzRueckenstuetze
        points1(2 * anzahlRinnsteine + 16) = points.Add(x1, y1, "")

        For i As Byte = 0 To 3
            Utilities.AddCodeToPoint(points, points1(2 * anzahlRinnsteine + 13 + i).Index, codePointsValues(9 + i))
        Next

        'Next we create the links
        Dim links As LinkCollection = corridorState.Links
        Dim linkPoints(0 To 1) As Point
        ' Link slots: 0..n-1 gutter tops, n..2n-1 gutter bottoms, 2n the inner end face,
        ' 2n+1..3n-1 joints, 3n the outer end face, 3n+1..3n+9 the curb outline and 3n+10..3n+20
        ' the bedding outline. With n = 3 that is 30 slots.
        Dim links2(0 To 3 * anzahlRinnsteine + 20) As Link

        For i = 1 To anzahlRinnsteine
            linkPoints(0) = points1(2 * i)
            linkPoints(1) = points1(2 * i - 2)
            links2(i - 1) = links.Add(linkPoints, "")
            ' Top links run from the outer corner to the inner one and all carry l6.
            Utilities.AddCodeToLink(links, links2(i - 1).Index, paramStringsValues(5))
        Next

        For i = 1 To anzahlRinnsteine
            linkPoints(0) = points1(2 * i - 1)
            linkPoints(1) = points1(2 * i + 1)
            links2(i + anzahlRinnsteine - 1) = links.Add(linkPoints, "")
            Utilities.AddCodeToLink(links, links2(i + anzahlRinnsteine - 1).Index, paramStringsValues(7))
        Next

        linkPoints(0) = points1(0)
        linkPoints(1) = points1(1)
        links2(2 * anzahlRinnsteine) = links.Add(linkPoints, "")
        Utilities.AddCodeToLink(links, links2(2 * anzahlRinnsteine).Index, paramStringsValues(6))

        ' Joints between neighbouring blocks stay uncoded; with n = 1 this loop adds none.
        For i = 1 To anzahlRinnsteine - 1
            linkPoints(0) = points1(2 * i)
            linkPoints(1) = points1(2 * i + 1)
            links2(2 * anzahlRinnsteine + i) = links.Add(linkPoints, "")
        Next

        linkPoints(0) = points1(2 * anzahlRinnsteine)
        linkPoints(1) = points1(2 * anzahlRinnsteine + 1)
        links2(3 * anzahlRinnsteine) = links.Add(linkPoints, "")
        Utilities.AddCodeToLink(links, links2(3 * anzahlRinnsteine).Index, paramStringsValues(8))

        ' Nine links from here to 3n+9 form the closed curb outline: front face up to the arc
        ' start, five arc chords, top, back and bottom.
        linkPoints(0) = points1(2 * anzahlRinnsteine + 12)
        linkPoints(1) = points1(2 * anzahlRinnsteine + 4)
        links2(3 * anzahlRinnsteine + 1) = links.Add(linkPoints, "")
        Utilities.AddCodeToLink(links, links2(3 * anzahlRinnsteine + 1).Index, paramStringsValues(2))

        For i As Byte = 1 To 5
            linkPoints(0) = points1(2 * anzahlRinnsteine + i + 3)
            linkPoints(1) = points1(2 * anzahlRinnsteine + i + 4)
            links2(3 * anzahlRinnsteine + i + 1) = links.Add(linkPoints, "")
            Utilities.AddCodeToLink(links, links2(3 * anzahlRinnsteine + i + 1).Index, paramStringsValues(1))
        Next

        linkPoints(0) = points1(2 * anzahlRinnsteine + 9)
        linkPoints(1) = points1(2 * anzahlRinnsteine + 10)
        links2(3 * anzahlRinnsteine + 7) = links.Add(linkPoints, "")
        Utilities.AddCodeToLink(links, links2(3 * anzahlRinnsteine + 7).Index, paramStringsValues(0))

        linkPoints(0) = points1(2 * anzahlRinnsteine + 10)
        linkPoints(1) = points1(2 * anzahlRinnsteine + 11)
        links2(3 * anzahlRinnsteine + 8) = links.Add(linkPoints, "")

        linkPoints(0) = points1(2 * anzahlRinnsteine + 11)
        linkPoints(1) = points1(2 * anzahlRinnsteine + 12)
        links2(3 * anzahlRinnsteine + 9) = links.Add(linkPoints, "")

        For i As Byte = 0 To 1
            Utilities.AddCodeToLink(links, links2(3 * anzahlRinnsteine + 8 + i).Index, paramStringsValues(4 - i))
        Next

        ' The bedding outline continues from the curb's bottom front corner. Its own links retrace
        ' the gutter's outer face, full bottom and inner face, so the bedding shape closes without
        ' borrowing the block links.
        linkPoints(0) = points1(2 * anzahlRinnsteine + 12)
        linkPoints(1) = points1(2 * anzahlRinnsteine + 3)
        links2(3 * anzahlRinnsteine + 10) = links.Add(linkPoints, "")

        linkPoints(0) = points1(2 * anzahlRinnsteine + 3)
        linkPoints(1) = points1(2 * anzahlRinnsteine)
        links2(3 * anzahlRinnsteine + 11) = links.Add(linkPoints, "")

        linkPoints(0) = points1(2 * anzahlRinnsteine)
        linkPoints(1) = points1(2 * anzahlRinnsteine + 1)
        links2(3 * anzahlRinnsteine + 12) = links.Add(linkPoints, "")

        linkPoints(0) = points1(2 * anzahlRinnsteine + 1)
        linkPoints(1) = points1(1)
        links2(3 * anzahlRinnsteine + 13) = links.Add(linkPoints, "")

        linkPoints(0) = points1(1)
        linkPoints(1) = points1(0)
        links2(3 * anzahlRinnsteine + 14) = links.Add(linkPoints, "")

        linkPoints(0) = points1(0)
        linkPoints(1) = points1(2 * anzahlRinnsteine + 2)
        links2(3 * anzahlRinnsteine + 15) = links.Add(linkPoints, "")


        ' Runs down from the origin to the bedding bottom at offset 0.
        linkPoints(0) = points1(2 * anzahlRinnsteine + 2)
        linkPoints(1) = points1(2 * anzahlRinnsteine + 13)
        links2(3 * anzahlRinnsteine + 16) = links.Add(linkPoints, "")

        For i As Byte = 1 To 3
            linkPoints(0) = points1(2 * anzahlRinnsteine + i + 12)
            linkPoints(1) = points1(2 * anzahlRinnsteine + i + 13)
            links2(3 * anzahlRinnsteine + i + 16) = links.Add(linkPoints, "")
        Next

        ' Links 3n+16..3n+19 take l10..l13; the closing link 3n+20, back up to the curb's bottom
        ' back corner, stays uncoded.
        For i As Byte = 0 To 3
            Utilities.AddCodeToLink(links, links2(3 * anzahlRinnsteine + i + 16).Index, paramStringsValues(9 + i))
        Next

        linkPoints(0) = points1(2 * anzahlRinnsteine + 16)
        linkPoints(1) = points1(2 * anzahlRinnsteine + 11)
        links2(3 * anzahlRinnsteine + 20) = links.Add(linkPoints, "")

        'Finally, we create the shapes
        Dim shapes As ShapeCollection = corridorState.Shapes
        Dim shapeLinks(0 To 3) As Link

        ' Each block is bounded by its top, left face, bottom and right face. The first block uses
        ' the inner end face 2n and the last the outer face 3n; for example, n = 3 and i = 2 give
        ' links 1, 6, 4 and 7.
        For i = 1 To anzahlRinnsteine
            shapeLinks(0) = links2(i - 1)
            shapeLinks(1) = links2(i + 2 * anzahlRinnsteine - 1)
            shapeLinks(2) = links2(i + anzahlRinnsteine - 1)
            shapeLinks(3) = links2(i + 2 * anzahlRinnsteine)
            shapes.Add(shapeLinks, paramStrings.Value("s3"))
        Next

        ' ReDim without Preserve gives a fresh nine-slot array for the curb outline.
        ReDim shapeLinks(0 To 8)
        For i As Byte = 0 To 8
            shapeLinks(i) = links2(3 * anzahlRinnsteine + i + 1)
        Next
        shapes.Add(shapeLinks, paramStrings.Value("s1"))

        ' Twelve links, 3n+9..3n+20, make the bedding shape; link 3n+9, the curb bottom, also
        ' belongs to the curb shape.
        ReDim shapeLinks(0 To 11)
        For i As Byte = 0 To 11
            shapeLinks(i) = links2(3 * anzahlRinnsteine + i + 9)
        Next
        shapes.Add(shapeLinks, paramStrings.Value("s2"))

        ' After drawing, every input name is added again with the same default as in
        ' GetInputParametersImplement.
        paramsLong.Add("Side", seiteDefault)
        paramsDouble.Add("bordhoehe", bordhoeheDefault)
        paramsDouble.Add("radius", radiusDefault)
        paramsDouble.Add("auftrittshoehe", auftrittshoeheDefault)
        paramsDouble.Add("bordbreite", bordbreiteDefault)
        paramsLong.Add("anzahlRinnsteine", anzahlRinnsteineDefault)
        paramsDouble.Add("rinnsteinHoehe", rinnsteinhoeheDefault)
        paramsDouble.Add("rinnsteinBreite", rinnsteinbreiteDefault)
        paramsDouble.Add("querneigungRinnstein", querneigungRinnsteinDefault)
        paramsLong.Add("rsUeberhoehungsneigungVerwenden", rsUeberhoehungsneigungVerwendenDefault)
        paramsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
        paramsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        paramsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        paramsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        paramsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
        paramsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        ' The string collection is fetched again before the code and shape names are re-added with
        ' their defaults.
        paramStrings = corridorState.ParamsString

        For i As Byte = 0 To 12
            Select Case i
                Case 1 'Bordsteinoberkante außen
                    paramStrings.Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")
                Case 5 'Rinnste
                    paramStrings.Add("l" & (i + 1).ToString, "OK_Rinnstein,Planung")
                Case Else
                    paramStrings.Add("l" & (i + 1).ToString, "NONE")
            End Select
            paramStrings.Add("p" & (i + 1).ToString, "NONE")
        Next
        paramStrings.Add("s1", "Bordstein")
        paramStrings.Add("s2", "Unterbeton")
        paramStrings.Add("s3", "Rinnstein")
    End Sub

End Class
