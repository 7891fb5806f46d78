' Builds a Civil 3D corridor cross-section of a rectangular curb, a gutter of equal rectangular
' paving stones laid flat, on a circular arc or on a parabola, and a concrete bed with a sloped
' back haunch under both. GetInputParametersImplement registers the editable dimensions and the
' code strings, and GetOutputParametersImplement and GetLogicalNamesImplement register the
' read-only total width. DrawImplement reads every parameter back, falling back to the constants
' below, corrects bad values, then adds points, links and shapes in that order, since links are
' built from points and shapes from links. Point codes come from the p entries, link codes from
' the l entries and shape codes from s1 to s3.
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.Settings
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' The class keeps no fields; every value comes from the constants below or from the CorridorState
''' passed to each override.
''' </summary>
Public Class KombinationBordRechteckigMuldeRechteckpflaster
    Inherits SATemplate

    '#####################################################################################################################
    '#####################################################################################################################
    Const seiteDefault As Integer = 0

    ''' <summary>
    ''' Curb defaults: total curb height, height of the curb top above elevation 0 (where the gutter
    ''' surface meets both rims) and curb width; DrawImplement keeps auftrittshoehe below bordhoehe.
    ''' </summary>
    Const bordhoeheDefault As Double = 0.3
    Const auftrittshoeheDefault As Double = 0.12
    Const bordbreiteDefault As Double = 0.15

    ''' <summary>
    ''' Gutter defaults: stone count, stone height measured perpendicular to each stone's top, depth
    ''' of the gutter's low point below its rims (0 gives a flat gutter) and stone width measured
    ''' along the surface.
    ''' </summary>
    Const anzahlPflastersteineDefault As Integer = 5
    Const pflastersteinhoeheDefault As Double = 0.1
    Const muldentiefeDefault As Double = 0.03
    Const pflastersteinbreiteDefault As Double = 0.1

    ''' <summary>
    ''' Initial value of the read-only output gesamtbreite, which DrawImplement replaces with the
    ''' measured width; dickeUnterbeton is the bed depth below the curb's underside.
    ''' </summary>
    Const gesamtbreiteDefault As Double = 0.5336958971900989
    Const dickeUnterbetonDefault As Double = 0.2

    ''' <summary>
    ''' Haunch defaults: its width beyond the curb's back face, how far its top at the curb stays
    ''' below the curb top, and how much lower its top is at its outer edge.
    ''' </summary>
    Const breiteRueckenstuetzeDefault As Double = 0.1
    Const versatzRueckenstuetzeDefault As Double = 0.11
    Const abtreppungRueckenstuetzeDefault As Double = 0.03

    ''' <summary>
    ''' Cross slope applied as slope times absolute offset, so a negative value lowers points
    ''' farther from the origin; the switch is passed with it to Utilities.GetSlope.
    ''' </summary>
    Const vorgabequerneigungDefault As Double = -0.025
    Const ueberhoehungsneigungVerwendenDefault As Integer = 0 'Bedeutung: 1->ja, 0->nein

    '#####################################################################################################################
    '#####################################################################################################################


    'Diese Funktion wird aufgerufen, wenn der Benutzer den Schnitteditor für das Segment aufruft. Die Werte der Parameter
    'können somit vom Benutzer bearbeitet werden. Es werden Standardwerte zur Verfügung gestellt. 
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)

        MyBase.GetInputParametersImplement(corridorState)                   ' Frequently Used Layer Codes, General Segment Parameters 
        ' The names registered here must match those read in DrawImplement, which falls back to
        ' the same constants when a read throws.
        Dim paramsLong As ParamLongCollection = corridorState.ParamsLong
        Dim paramsDouble As ParamDoubleCollection = corridorState.ParamsDouble

        '#####################################################################################################################
        '#####################################################################################################################
        paramsLong.Add("Side", seiteDefault)
        paramsDouble.Add("bordhoehe", bordhoeheDefault)
        paramsDouble.Add("auftrittshoehe", auftrittshoeheDefault)
        paramsDouble.Add("bordbreite", bordbreiteDefault)
        paramsLong.Add("anzahlPflastersteine", anzahlPflastersteineDefault)
        paramsDouble.Add("pflastersteinhoehe", pflastersteinhoeheDefault)
        paramsDouble.Add("muldentiefe", muldentiefeDefault)
        paramsDouble.Add("pflastersteinbreite", pflastersteinbreiteDefault)
        paramsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
        paramsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        paramsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        paramsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        paramsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
        paramsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        Dim paramsString As ParamStringCollection = corridorState.ParamsString
        ' Registers link codes l1 to l10 except l2: Case 1 has no statements, and VB Select Case
        ' never falls through, so i = 1 adds nothing while i = 5 adds l6. Only l1 and l6 get layer
        ' code pairs, all others NONE.
        For i As Byte = 0 To 9
            Select Case i
                Case 0
                    paramsString.Add("l" & (i + 1).ToString(), "OK_Bordstein,Planung")
                Case 1
                Case 5
                    paramsString.Add("l" & (i + 1).ToString(), "OK_Pflastermulde,Planung")
                Case Else
                    paramsString.Add("l" & (i + 1).ToString(), "NONE")
            End Select
        Next

        ' Point codes p1 and p3 to p11 default to NONE; p2 is skipped, matching DrawImplement,
        ' which never reads or uses index 1.
        For j As Byte = 0 To 10
            If (j <> 1) Then paramsString.Add("p" & (j + 1).ToString(), "NONE")
        Next

        ' Shape codes: s1 for the curb, s2 for the concrete bed, s3 for each stone; DrawImplement
        ' reads these without a fallback.
        paramsString.Add("s1", "Bordstein")
        paramsString.Add("s2", "Unterbeton")
        paramsString.Add("s3", "Pflastermulde")

        '#####################################################################################################################
        '#####################################################################################################################

    End Sub

    ' Diese Funktion wird aufgerufen, wenn das Segment gezeichnet werden soll. Der ausgegebene Wert ist lediglich mit "Readmode" versehen. 
    ' Das bedeutet, dass die Parameterwerte nicht vom Benutzer geändert werden können. 
    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)

        MyBase.GetOutputParametersImplement(corridorState)
        Dim parameter As Autodesk.Civil.Runtime.IParam
        Dim paramDoubleCollection As ParamDoubleCollection = corridorState.ParamsDouble

        '#####################################################################################################################
        '#####################################################################################################################
        parameter = paramDoubleCollection.Add("gesamtbreite", gesamtbreiteDefault)
        parameter.DisplayName = "2621"
        If parameter IsNot Nothing Then
            parameter.Access = Autodesk.Civil.Runtime.ParamAccessType.ReadOnly
        End If
        '#####################################################################################################################
        '#####################################################################################################################

    End Sub

    'Diese Funktion wird aufgerufen, wenn Regionen (zb Codes) Mit Logischen Namen versehen werden sollen.
    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)
        Dim param As ParamDouble
        Dim paramsDouble As ParamDoubleCollection = corridorState.ParamsDouble

        '#####################################################################################################################
        '#####################################################################################################################
        param = paramsDouble.Add("gesamtbreite", 2.0)
        param.DisplayName = "2621"
        '#####################################################################################################################
        '#####################################################################################################################

    End Sub

    'Diese Funktion wird aufgerufen, wenn das Segment gebaut werden soll, um etwas auf den Bildschirm zu zeichnen.
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)

        Dim params As ParamLongCollection = corridorState.ParamsLong
        Dim paramsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim paramsString As ParamStringCollection = corridorState.ParamsString

        '#####################################################################################################################
        '#####################################################################################################################
        'Ist die aktuelle Seite delta?
        Dim sideLong As Long
        ' Side 1 gives side = -1 and any other value side = 1; side multiplies every horizontal
        ' step below, so side 1 mirrors the section about offset 0.
        Try
            sideLong = params.Value("Side")
        Catch
            sideLong = seiteDefault
        End Try
        Dim side As SByte = 1
        If sideLong = 1 Then
            side = -1
        Else
            side = 1
        End If

        Dim bordhoehe As Double
        Try
            bordhoehe = paramsDouble.Value("bordhoehe")
        Catch
            bordhoehe = bordhoeheDefault
        End Try
        'Höhe des Auftritts am Bord
        Dim auftrittshoehe As Double
        Try
            auftrittshoehe = paramsDouble.Value("auftrittshoehe")
        Catch
            auftrittshoehe = auftrittshoeheDefault
        End Try
        Dim bordbreite As Double
        Try
            bordbreite = paramsDouble.Value("bordbreite")
        Catch
            bordbreite = bordbreiteDefault
        End Try

        ' The stone count is read as a Long and later sizes the point and link arrays, so it must
        ' be corrected before any point is added.
        Dim anzahlPflastersteine As Long
        Try
            anzahlPflastersteine = params.Value("anzahlPflastersteine")
        Catch
            anzahlPflastersteine = anzahlPflastersteineDefault
        End Try
        'Die Pflastersteine sind gekurvte ('m Grund) linien (Polylinen), die in der Anzahl, die man hier angibt, zusammengesetzt werden
        'Siehe Algorithmus...
        Dim pflastersteinhoehe As Double
        Try
            pflastersteinhoehe = paramsDouble.Value("pflastersteinhoehe")
        Catch
            pflastersteinhoehe = pflastersteinhoeheDefault
        End Try
        Dim muldentiefe As Double
        Try
            muldentiefe = paramsDouble.Value("muldentiefe")
        Catch
            muldentiefe = muldentiefeDefault
        End Try
        Dim pflastersteinbreite As Double
        Try
            pflastersteinbreite = paramsDouble.Value("pflastersteinbreite")
        Catch
            pflastersteinbreite = pflastersteinbreiteDefault
        End Try

        Dim dickeUnterbeton As Double
        Try
            dickeUnterbeton = paramsDouble.Value("dickeUnterbeton")
        Catch
            dickeUnterbeton = dickeUnterbetonDefault
        End Try

        Dim breiteRueckenstuetze As Double
        Try
            breiteRueckenstuetze = paramsDouble.Value("breiteRueckenstuetze")
        Catch
            breiteRueckenstuetze = breiteRueckenstuetzeDefault
        End Try
        Dim versatzRueckenstuetze As Double
        Try
            versatzRueckenstuetze = paramsDouble.Value("versatzRueckenstuetze")
        Catch
            versatzRueckenstuetze = versatzRueckenstuetzeDefault
        End Try
        Dim abtreppungRueckenstuetze As Double
        Try
            abtreppungRueckenstuetze = paramsDouble.Value("abtreppungRueckenstuetze")
        Catch
            abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        End Try

        Dim vorgabequerneigung As Double
        Try
            vorgabequerneigung = paramsDouble.Value("vorgabequerneigung")
        Catch
            vorgabequerneigung = vorgabequerneigungDefault
        End Try
        '0->Benutzer wählt als Querneigungsart "Vorgabequerneigung"
        '1->Benutzer wählt "Automatische Querneigung"
        Dim ueberhoehungsneigungVerwenden As Long
        Try
            ueberhoehungsneigungVerwenden = params.Value("ueberhoehungsneigungVerwenden")
        Catch
            ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
        End Try
        ' The entered slope is handed to Utilities.GetSlope with the side, the switch and the
        ' corridor state, and its return value replaces it; the only point it affects is the
        ' haunch's outer bottom corner.
        vorgabequerneigung = Utilities.GetSlope(sideLong, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)

        'Layer
        Dim l(9) As String
        ' l and p1 hold l1..l10 and p1..p11 by zero-based index; index 1 is never read, so l(1)
        ' and p1(1) stay Nothing, and nothing below uses them.
        Dim p1(10) As String
        For i As Byte = 0 To 9
            Try
                If i <> 1 Then
                    l(i) = paramsString.Value("l" & (i + 1).ToString())
                End If
            Catch
                ' Same fallback codes as GetInputParametersImplement, including the empty Case 1.
                Select Case i
                    Case 0
                        l(i) = "OK_Bordstein,Planung"
                    Case 1
                    Case 5
                        l(i) = "OK_Pflastermulde,Planung"
                    Case Else
                        l(i) = "NONE"
                End Select
            End Try
        Next
        For i As Byte = 0 To 10
            Try
                If i <> 1 Then
                    p1(i) = paramsString.Value("p" & (i + 1).ToString())
                End If
            Catch
                p1(i) = "NONE"
            End Try
        Next

        '-Eingaben prüfen-
        If (bordhoehe = 0.0) Then bordhoehe = bordhoeheDefault
        ' Each length follows the same rule: zero takes its default, a negative value its absolute
        ' value.
        If (bordhoehe < 0) Then bordhoehe = -bordhoehe
        If (auftrittshoehe = 0.0) Then auftrittshoehe = auftrittshoeheDefault
        If (auftrittshoehe < 0) Then auftrittshoehe = -auftrittshoehe
        ' The curb top must stay at least 0.001 below the curb height, so the curb bottom at
        ' auftrittshoehe - bordhoehe lies below elevation 0; e.g. 0.35 with bordhoehe 0.3 becomes
        ' 0.299.
        If (auftrittshoehe >= bordhoehe) Then auftrittshoehe = bordhoehe - 1 / 1000
        If (bordbreite = 0.0) Then bordbreite = bordbreiteDefault
        If (bordbreite < 0) Then bordbreite = -bordbreite

        ' The count is made positive first, then anything below 2 takes the default; e.g. -3
        ' becomes 3, while -1 becomes 1 and then 5.
        If (anzahlPflastersteine < 0) Then anzahlPflastersteine = -anzahlPflastersteine
        If (anzahlPflastersteine < 2) Then anzahlPflastersteine = anzahlPflastersteineDefault
        If (pflastersteinhoehe = 0.0) Then pflastersteinhoehe = pflastersteinhoeheDefault
        If (pflastersteinhoehe < 0) Then pflastersteinhoehe = -pflastersteinhoehe
        ' A zero depth is kept, because it selects the flat gutter below.
        If (muldentiefe < 0) Then muldentiefe = -muldentiefe
        If (pflastersteinbreite = 0.0) Then pflastersteinbreite = pflastersteinbreiteDefault
        If (pflastersteinbreite < 0) Then pflastersteinbreite = -pflastersteinbreite

        If (dickeUnterbeton = 0.0) Then dickeUnterbeton = dickeUnterbetonDefault
        If (dickeUnterbeton < 0) Then dickeUnterbeton = -dickeUnterbeton

        If (breiteRueckenstuetze = 0.0) Then breiteRueckenstuetze = breiteRueckenstuetzeDefault
        If (breiteRueckenstuetze < 0) Then breiteRueckenstuetze = -breiteRueckenstuetze
        If (versatzRueckenstuetze = 0.0) Then versatzRueckenstuetze = versatzRueckenstuetzeDefault
        If (versatzRueckenstuetze < 0) Then versatzRueckenstuetze = -versatzRueckenstuetze
        ' Both haunch values are clamped so its top stays above the curb bottom: versatz below
        ' bordhoehe, abtreppung below bordhoehe - versatz. Defaults give 0.12 - 0.11 - 0.03 =
        ' -0.02, above the curb bottom at -0.18.
        If (versatzRueckenstuetze >= bordhoehe) Then versatzRueckenstuetze = bordhoehe - 1 / 1000
        If (abtreppungRueckenstuetze = 0.0) Then abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        If (abtreppungRueckenstuetze < 0) Then abtreppungRueckenstuetze = -abtreppungRueckenstuetze
        If (abtreppungRueckenstuetze >= bordhoehe - versatzRueckenstuetze) Then
            abtreppungRueckenstuetze = bordhoehe - versatzRueckenstuetze - 1 / 1000
        End If

        'Punkte
        Dim points As PointCollection = corridorState.Points
        ' Stone tops start at the rim farthest from the origin and step toward offset 0; e.g. 5
        ' stones of width 0.1 start at 0.5, or at -0.5 for side 1.
        Dim offset As Double = side * anzahlPflastersteine * pflastersteinbreite
        Dim elevation As Double = 0.0
        ' p holds 3n + 11 points: 0..n stone top corners, n+1..3n stone bottom corners in pairs,
        ' 3n+1..3n+4 the curb, 3n+5..3n+10 the bed and haunch.
        Dim p(3 * anzahlPflastersteine + 10) As Point
        'Zum Inkrement der ersten Richtung: am Ende des Fußpunktes der Mulde(Der Übergang zwischen Stein und Mulde wird auch mitbetrachtet)
        'In der Edited Version wird der ersteFlaeche gefunden (oder allgemeiner gesagt, der Wert, mit dem garantiert wird, dass die Fläche von Steinen und Mulde, die zu zeichnen sind,
        'auch konstant bleibt, wenn man die Parameter (Anzahl der Steine, Höhe der Steine o.ä.) verändert
        Dim erste_Richtung As Double = anzahlPflastersteine * pflastersteinbreite / 2 ' Stelle an der der erste im Grund befindliche Pflasterstein seine Querneigung ändert

        ' Flat gutter: with 5 stones of 0.1 the tops lie at offsets 0.5, 0.4, ..., 0.0, all at
        ' elevation 0.
        If muldentiefe = 0.0 Then 'Unkurvierte Mulde
            For i As Long = 0 To anzahlPflastersteine
                p(i) = points.Add(offset, elevation, "")
                offset -= side * pflastersteinbreite
            Next
        Else 'Kurvierte Mulde: Pflasterbreite Editiert ggf und erste Richtung auch editiert
            ' Bisection on the span erste_Richtung over [0, n * width], starting at its midpoint;
            ' 20 halvings narrow it to n * width / 2^20.
            Dim obergrenze As Double = anzahlPflastersteine * pflastersteinbreite
            Dim untergrenze As Double = 0.0
            For ii As Byte = 1 To 20
                ' The test equals twice the difference between the radius at which one stone's
                ' chord is exactly pflastersteinbreite, b / (2 sin(θ/n)) with half-angle θ = 2
                ' atan(2 depth / span), and the radius of the circle through both rims and the low
                ' point, span² / (8 depth) + depth / 2. Positive means the span is too small, so
                ' the lower bound rises.
                If ((-(erste_Richtung ^ 2) / (4 * muldentiefe)) - muldentiefe + (pflastersteinbreite / Math.Sin(2 / anzahlPflastersteine * Math.Atan(2 * muldentiefe / erste_Richtung))) > 0.0) Then
                    untergrenze = erste_Richtung
                    erste_Richtung = (obergrenze + erste_Richtung) / 2
                Else
                    obergrenze = erste_Richtung
                    erste_Richtung = (untergrenze + erste_Richtung) / 2
                End If
            Next
            ' Height of the circle's centre above the rims, so R = h + depth; h is at least 0
            ' exactly when half the span is at least the depth, i.e. the arc is no more than a
            ' half circle.
            Dim h_erste_Richtung As Double = ((((erste_Richtung * 0.5) ^ 2) / (2 * muldentiefe)) - (muldentiefe / 2))
            If h_erste_Richtung >= 0.0 Then 'Erste Richtung schneidet/trifft die Y-Achse nicht
                Dim deltaX As Double = erste_Richtung * 0.5
                Dim R As Double = h_erste_Richtung + muldentiefe
                ' alpha starts at the far rim, where R cos(alpha) = span / 2 and R sin(alpha) = h,
                ' which puts p(0) at (span, 0). n equal steps sweep to pi - alpha, ending at
                ' offset 0 and elevation 0; the circle's bottom, at pi / 2, lies at -depth.
                Dim alpha As Double = Math.Acos(erste_Richtung * 0.5 / R)
                Dim delta_alpha As Double = 2 * ((Math.PI / 2) - alpha) / anzahlPflastersteine 'Inkrement des Winkels
                offset = side * erste_Richtung : p(0) = points.Add(offset, elevation, "")
                For i As Long = 1 To anzahlPflastersteine
                    alpha += delta_alpha
                    offset = side * (deltaX + Math.Cos(alpha) * R)
                    elevation = (h_erste_Richtung - (Math.Sin(alpha) * R))
                    p(i) = points.Add(offset, elevation, "")
                Next
            Else 'Erste Richtung schneidet/trifft die Y-Achse in zwei Punkten
                ' Deeper than half the span: stones are placed at equal horizontal steps on a
                ' parabola through both rims at 0 and -depth at the middle; offset still holds its
                ' start value, and each elevation is computed after the step for the next point.
                ' For 5 stones of 0.1 and depth 0.03 the formula gives 0, -0.0192, -0.0288,
                ' -0.0288, -0.0192, 0.
                For i As Long = 0 To anzahlPflastersteine
                    p(i) = points.Add(offset, elevation, "")
                    offset -= side * pflastersteinbreite
                    elevation = (4 * muldentiefe / (anzahlPflastersteine * pflastersteinbreite) ^ 2 * (offset - side * (anzahlPflastersteine * pflastersteinbreite) / 2) ^ 2 - muldentiefe)
                Next
            End If
        End If


        'Move Offset, Elevation of Pavement-Dots to Face-Dots!
        For ii As Long = 1 To anzahlPflastersteine
            ' Each stone's bottom corners lie pflastersteinhoehe from its top corners along the
            ' normal of its top link, on the lower side: the side factor makes dX negative on both
            ' sides, so a flat stone of width and height 0.1 drops 0.1 with no change in offset.
            ' Every stone gets its own pair, 2i+n-1 under p(i-1) and 2i+n under p(i), so
            ' neighbours share no bottom corner.
            Dim dX_block As Double = side * (p(ii).Offset - p(ii - 1).Offset)
            Dim dY_block As Double = side * (p(ii - 1).Elevation - p(ii).Elevation)
            offset = p(ii - 1).Offset + (pflastersteinhoehe / Math.Sqrt(dY_block ^ 2 + dX_block ^ 2) * dY_block)
            elevation = p(ii - 1).Elevation + (pflastersteinhoehe / Math.Sqrt(dY_block ^ 2 + dX_block ^ 2) * dX_block)
            p(2 * ii + anzahlPflastersteine - 1) = points.Add(offset, elevation, "")
            offset = p(ii).Offset + (pflastersteinhoehe / Math.Sqrt(dY_block ^ 2 + dX_block ^ 2) * dY_block)
            elevation = p(ii).Elevation + (pflastersteinhoehe / Math.Sqrt(dY_block ^ 2 + dX_block ^ 2) * dX_block)
            p(2 * ii + anzahlPflastersteine) = points.Add(offset, elevation, "")
        Next
        ' Shifts the stone points so the bottom corner under p(n), index 3n, lands at offset 0;
        ' p(3n) is the last one shifted, so each earlier point subtracts its original offset.
        For ii As Long = 0 To 3 * anzahlPflastersteine
            p(ii).Offset = p(ii).Offset - p(3 * anzahlPflastersteine).Offset
        Next
        ' The curb's front face stands at the offset of p(n+1), the outer bottom corner of the
        ' first stone; top at auftrittshoehe, bottom bordhoehe lower, back face bordbreite farther
        ' out. Defaults: top 0.12, bottom -0.18.
        offset = p(anzahlPflastersteine + 1).Offset
        elevation = auftrittshoehe
        p(3 * anzahlPflastersteine + 1) = points.Add(offset, elevation, "")
        Utilities.AddCodeToPoint(points, p(3 * anzahlPflastersteine + 1).Index, p1(0))
        offset = p(anzahlPflastersteine + 1).Offset + side * bordbreite
        p(3 * anzahlPflastersteine + 2) = points.Add(offset, elevation, "")
        elevation -= bordhoehe
        p(3 * anzahlPflastersteine + 3) = points.Add(offset, elevation, "")
        offset = p(anzahlPflastersteine + 1).Offset
        p(3 * anzahlPflastersteine + 4) = points.Add(offset, elevation, "")
        ' Codes p5, p4 and p3 go to the top back, bottom back and bottom front corners in that
        ' order; the top front corner already has p1.
        For ii As Byte = 0 To 2
            Utilities.AddCodeToPoint(points, p(3 * anzahlPflastersteine + 2 + ii).Index, p1(4 - ii))
        Next
        ' Bed outline: a point at elevation 0 above the curb front, one at offset 0, and one below
        ' it at dickeUnterbeton under the curb bottom, by default 0.12 - 0.3 - 0.2 = -0.38.
        elevation = 0.0
        p(3 * anzahlPflastersteine + 5) = points.Add(offset, elevation, "")
        offset = 0.0
        p(3 * anzahlPflastersteine + 6) = points.Add(offset, elevation, "")
        elevation = auftrittshoehe - bordhoehe - dickeUnterbeton
        p(3 * anzahlPflastersteine + 7) = points.Add(offset, elevation, "")
        ' The bed's outer bottom corner lies breiteRueckenstuetze beyond the curb back and moves
        ' by slope times its absolute offset; e.g. at offset 0.9 with -0.025 it sits 0.0225 lower.
        offset = p(3 * anzahlPflastersteine + 3).Offset + side * breiteRueckenstuetze
        elevation += vorgabequerneigung * Math.Abs(offset)
        p(3 * anzahlPflastersteine + 8) = points.Add(offset, elevation, "")
        ' Haunch top: auftrittshoehe - versatz - abtreppung at its outer edge and auftrittshoehe -
        ' versatz at the curb back, by default -0.02 and 0.01.
        elevation = auftrittshoehe - versatzRueckenstuetze - abtreppungRueckenstuetze
        p(3 * anzahlPflastersteine + 9) = points.Add(offset, elevation, "")
        offset = p(3 * anzahlPflastersteine + 3).Offset
        elevation = auftrittshoehe - versatzRueckenstuetze
        p(3 * anzahlPflastersteine + 10) = points.Add(offset, elevation, "")
        ' The six bed and haunch points receive p6 to p11 in the order they were added.
        For ii As Byte = 0 To 5
            Utilities.AddCodeToPoint(points, p(3 * anzahlPflastersteine + 5 + ii).Index, p1(5 + ii))
        Next

        'Parameter, die etwa auf dem POPUP gezeichnet werden, mit Wert belegen
        Dim param As Autodesk.Civil.Runtime.ParamDouble
        ' Distance from the origin to the curb face shared with the stones; bordbreite is not
        ' included.
        Dim gesamtbreite As Double = Math.Abs(p(3 * anzahlPflastersteine + 4).Offset)
        param = paramsDouble.Add("gesamtbreite", gesamtbreite)
        If param IsNot Nothing Then
            param.Access = Autodesk.Civil.Runtime.ParamAccessType.ReadOnly
            param.DisplayName = "2621"
        End If

        'Links
        Dim links As LinkCollection = corridorState.Links
        Dim linkDots(1) As Point
        ' k holds 4n + 12 links: 0..n-1 stone tops, n..2n-1 stone bottoms, 2n..4n-1 stone sides
        ' (left of stone i at 2i+2n-2, right at 2i+2n-1), 4n..4n+3 the curb, 4n+4..4n+11 the bed.
        Dim k(4 * anzahlPflastersteine + 11) As Link
        ' Each stone gets a closed loop of top, right side, bottom and left side; only the top is
        ' coded, with l6.
        For i As Long = 1 To anzahlPflastersteine
            linkDots(0) = p(i - 1)
            linkDots(1) = p(i)
            k(i - 1) = links.Add(linkDots, "")
            Utilities.AddCodeToLink(links, k(i - 1).Index, l(5))
            linkDots(0) = p(i)
            linkDots(1) = p(2 * i + anzahlPflastersteine)
            k(2 * i + 2 * anzahlPflastersteine - 1) = links.Add(linkDots, "")
            linkDots(0) = p(2 * i + anzahlPflastersteine)
            linkDots(1) = p(2 * i + anzahlPflastersteine - 1)
            k(i - 1 + anzahlPflastersteine) = links.Add(linkDots, "")
            linkDots(0) = p(2 * i + anzahlPflastersteine - 1)
            linkDots(1) = p(i - 1)
            k(2 * i + 2 * anzahlPflastersteine - 2) = links.Add(linkDots, "")
        Next
        ' Curb loop: front face coded l3, top l1, back face l5, bottom l4.
        linkDots(0) = p(3 * anzahlPflastersteine + 4)
        linkDots(1) = p(3 * anzahlPflastersteine + 1)
        k(4 * anzahlPflastersteine) = links.Add(linkDots, "")
        Utilities.AddCodeToLink(links, k(4 * anzahlPflastersteine).Index, l(2))
        linkDots(0) = p(3 * anzahlPflastersteine + 1)
        linkDots(1) = p(3 * anzahlPflastersteine + 2)
        k(4 * anzahlPflastersteine + 1) = links.Add(linkDots, "")
        Utilities.AddCodeToLink(links, k(4 * anzahlPflastersteine + 1).Index, l(0))
        linkDots(0) = p(3 * anzahlPflastersteine + 2)
        linkDots(1) = p(3 * anzahlPflastersteine + 3)
        k(4 * anzahlPflastersteine + 2) = links.Add(linkDots, "")
        linkDots(0) = p(3 * anzahlPflastersteine + 3)
        linkDots(1) = p(3 * anzahlPflastersteine + 4)
        k(4 * anzahlPflastersteine + 3) = links.Add(linkDots, "")
        For i As Byte = 0 To 1
            Utilities.AddCodeToLink(links, k(4 * anzahlPflastersteine + 2 + i).Index, l(4 - i))
        Next
        ' Bed links: from the curb's front bottom corner up to elevation 0, across to the far rim
        ' p(0), coded l6 like the stone tops, then from the near rim p(n) to the point at offset
        ' 0.
        linkDots(0) = p(3 * anzahlPflastersteine + 4)
        linkDots(1) = p(3 * anzahlPflastersteine + 5)
        k(4 * anzahlPflastersteine + 4) = links.Add(linkDots, "")
        linkDots(0) = p(3 * anzahlPflastersteine + 5)
        linkDots(1) = p(0)
        k(4 * anzahlPflastersteine + 5) = links.Add(linkDots, "")
        Utilities.AddCodeToLink(links, k(4 * anzahlPflastersteine + 5).Index, l(5))
        linkDots(0) = p(anzahlPflastersteine)
        linkDots(1) = p(3 * anzahlPflastersteine + 6)
        k(4 * anzahlPflastersteine + 6) = links.Add(linkDots, "")
        ' Continues down to the bed bottom, out to the sloped corner, up to the haunch edge and to
        ' the haunch top at the curb back.
        For i As Byte = 1 To 4
            linkDots(0) = p(3 * anzahlPflastersteine + 5 + i)
            linkDots(1) = p(3 * anzahlPflastersteine + 6 + i)
            k(4 * anzahlPflastersteine + 6 + i) = links.Add(linkDots, "")
        Next
        ' These five links get l6 to l10; the closing link below, back to the curb's back bottom
        ' corner, stays uncoded.
        For i As Byte = 0 To 4
            Utilities.AddCodeToLink(links, k(4 * anzahlPflastersteine + 6 + i).Index, l(5 + i))
        Next
        linkDots(0) = p(3 * anzahlPflastersteine + 10)
        linkDots(1) = p(3 * anzahlPflastersteine + 3)
        k(4 * anzahlPflastersteine + 11) = links.Add(linkDots, "")

        'Shapes
        Dim shapes As ShapeCollection = corridorState.Shapes
        ' shapeLinks is reused for each four-link shape.
        Dim shapeLinks(3) As Link
        'A - Die Mulde (m)
        For i As Long = 1 To anzahlPflastersteine
            shapeLinks(0) = k(i - 1)
            shapeLinks(1) = k(2 * i + 2 * anzahlPflastersteine - 1)
            shapeLinks(2) = k(i - 1 + anzahlPflastersteine)
            shapeLinks(3) = k(2 * i + 2 * anzahlPflastersteine - 2)
            shapes.Add(shapeLinks, paramsString.Value("s3"))
        Next
        'Der Beton
        ReDim shapeLinks(3)
        ' The curb shape is its four-link loop, coded with s1.
        shapeLinks(0) = k(4 * anzahlPflastersteine)
        shapeLinks(1) = k(4 * anzahlPflastersteine + 1)
        shapeLinks(2) = k(4 * anzahlPflastersteine + 2)
        shapeLinks(3) = k(4 * anzahlPflastersteine + 3)
        shapes.Add(shapeLinks, paramsString.Value("s1"))
        'C-Steine
        Dim unterbetonLinks((3 * anzahlPflastersteine) + 8) As Link
        'B -Der Unterbeton (Erster und Letzter der Links müssen einzeln behandelt werden!)
        unterbetonLinks(0) = k(4 * anzahlPflastersteine + 3)
        ' The bed shape starts with the curb bottom, the curb front up to elevation 0 and the link
        ' to p(0).
        unterbetonLinks(1) = k(4 * anzahlPflastersteine + 4)
        unterbetonLinks(2) = k(4 * anzahlPflastersteine + 5)
        ' Then for each stone its left side, bottom and right side, so the bed follows the stones'
        ' stepped underside and fills the wedges between them; the array holds 3 + 3n + 6 links.
        For i As Long = 1 To anzahlPflastersteine
            unterbetonLinks(3 * i) = k(2 * i + 2 * (anzahlPflastersteine - 1))
            unterbetonLinks(3 * i + 1) = k(i + anzahlPflastersteine - 1)
            unterbetonLinks(3 * i + 2) = k(2 * i + 2 * anzahlPflastersteine - 1)
        Next
        ' The last six slots take the bed outline from p(n) around to the curb's back bottom
        ' corner.
        For i As Long = 1 To 6
            unterbetonLinks(3 * anzahlPflastersteine + i + 2) = k(4 * anzahlPflastersteine + i + 5)
        Next
        shapes.Add(unterbetonLinks, paramsString.Value("s2"))

        ' After drawing, every input parameter and code string is added again with the same names
        ' and defaults as in GetInputParametersImplement.
        params.Add("Side", seiteDefault)
        paramsDouble.Add("bordhoehe", bordhoeheDefault)
        paramsDouble.Add("auftrittshoehe", auftrittshoeheDefault)
        paramsDouble.Add("bordbreite", bordbreiteDefault)
        params.Add("anzahlPflastersteine", anzahlPflastersteineDefault)
        paramsDouble.Add("pflastersteinhoehe", pflastersteinhoeheDefault)
        paramsDouble.Add("muldentiefe", muldentiefeDefault)
        paramsDouble.Add("pflastersteinbreite", pflastersteinbreiteDefault)
        paramsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
        paramsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        paramsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        paramsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        paramsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
        params.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        paramsString = corridorState.ParamsString
        For i As Byte = 0 To 9
            Select Case i
                Case 0
                    paramsString.Add("l" & (i + 1).ToString(), "OK_Bordstein,Planung")
                Case 1
                Case 5
                    paramsString.Add("l" & (i + 1).ToString(), "OK_Pflastermulde,Planung")
                Case Else
                    paramsString.Add("l" & (i + 1).ToString(), "NONE")
            End Select
        Next

        For j As Byte = 0 To 10
            If (j <> 1) Then paramsString.Add("p" & (j + 1).ToString(), "NONE")
        Next

        paramsString.Add("s1", "Bordstein")
        paramsString.Add("s2", "Unterbeton")
        paramsString.Add("s3", "Pflastermulde")

    End Sub

End Class
