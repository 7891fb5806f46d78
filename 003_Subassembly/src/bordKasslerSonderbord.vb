' Builds a curb cross-section subassembly for an Autodesk Civil corridor: a curb shape with a flat
' toe, two arcs joined by a straight tangent and a top face, plus a concrete bedding shape with a
' back support beneath and behind it. The parameter overrides declare the inputs (side,
' step-height class, bedding sizes, cross slope, code strings l1–l12 and p1–p12, shape names s1
' and s2) and seven output dimensions. DrawImplement reads those inputs, falling back to the class
' constants, and normalizes them. It then computes twenty profile points in meters relative to the
' insertion point and joins them into two closed link loops, each added as a shape. Finally it
' writes the output dimensions and registers the inputs again.
Imports System
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices

Imports Autodesk.Civil.DatabaseServices.Styles

Imports Autodesk.Civil.Runtime

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Colors

Public Class bordKasslerSonderbord : Inherits SATemplate
    'Parameter mit Defaultwerten
    Const seiteDefault As Integer = 0
    ''' <summary>
    ''' Both height defaults equal what DrawImplement derives for the default auftrittshoehe 1: 0.18
    ''' + 0.15 = 0.33 and 0.18 + 0.154 = 0.334.
    ''' </summary>
    Const bordhoeheVornDefault As Double = 0.33
    Const auftrittshoeheDefault As Integer = 1
    Const bordhoeheHintenDefault As Double = 0.334
    ''' <summary>
    ''' vBB1 to vBR2 are fixed profile sizes in meters and are never read from parameters. vBB1 is
    ''' the x of the curb's back face, vBB3 the x where the flat toe ends, and vBR1 and vBR2 the
    ''' radii of the upper and lower arcs. vBB1 - vBB2 gives 0.15, the x where the top face begins.
    ''' </summary>
    Const vBB1 As Double = 0.435
    Const vBB2 As Double = 0.285
    Const vBB3 As Double = 0.04
    Const vBR1 As Double = 0.015
    Const vBR2 As Double = 0.075
    Const dickeUnterbetonDefault As Double = 0.2
    Const breiteRueckenstuetzeDefault As Double = 0.1
    Const versatzRueckenstuetzeDefault As Double = 0.09
    Const abtreppungRueckenstuetzeDefault As Double = 0.03
    ''' <summary>
    ''' Cross slope for the bedding bottom as rise per run; -0.025 drops 2.5 cm per meter of width.
    ''' </summary>
    Const vorgabequerneigungDefault As Double = -0.025
    Const ueberhoehungsneigungVerwendenDefault As Integer = 0

    ''' <summary>
    ''' Declares the user-editable inputs after the base class declarations. Codes l1 to l12 are
    ''' link codes and p1 to p12 point codes; DrawImplement reads them as indices 0 to 11. Only l2
    ''' defaults to a real code, and DrawImplement assigns it to the five links of the upper arc.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)

        MyBase.GetInputParametersImplement(corridorState)
        ' local variables just to make the code easier to read.
        Dim longParams As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim doubleParams As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble

        'Parameter die, der Nutzer eingeben muss mit Defaultwerten
        longParams.Add("Side", seiteDefault)
        longParams.Add("auftrittshoehe", auftrittshoeheDefault)
        doubleParams.Add("dickeUnterbeton", dickeUnterbetonDefault)
        doubleParams.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        doubleParams.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        doubleParams.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        doubleParams.Add("vorgabequerneigung", vorgabequerneigungDefault)
        longParams.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        'Parameter mit Shape und Korridorcode
        Dim stringParams As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString
        Dim codeIndex As Byte

        ' Adding 1 to codeIndex gives the one-based names l1..l12 and p1..p12 while the loop runs
        ' 0 to 11.
        For codeIndex = 0 To 11
            If codeIndex = 1 Then
                stringParams.Add("l" & (codeIndex + 1).ToString, "OK_Bordstein,Planung")
            Else
                stringParams.Add("l" & (codeIndex + 1).ToString, "NONE")
            End If
            stringParams.Add("p" & (codeIndex + 1).ToString, "NONE")

        Next

        'Benennung der zu erstellenden Shapes
        stringParams.Add("s1", "Bordstein")
        stringParams.Add("s2", "Unterbeton")
    End Sub

    ''' <summary>
    ''' Declares seven output-only dimensions. The numeric DisplayName and Description strings are
    ''' repeated unchanged in GetLogicalNamesImplement and DrawImplement, so any change must be made
    ''' in all three places.
    ''' </summary>
    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)

        MyBase.GetOutputParametersImplement(corridorState)
        'Shorthand für Auswerte-Parameter-Collektion
        Dim doubleParams As Autodesk.Civil.Runtime.ParamDoubleCollection = _
          corridorState.ParamsDouble

        Dim param As IParam

        'Parameter für den Nutzer sichtbar
        param = doubleParams.Add("bordhoeheVorn", bordhoeheVornDefault)
        param.DisplayName = "1411"
        param.Description = "1412"
        If Not param Is Nothing Then
            param.Access = ParamAccessType.Output
        End If

        param = doubleParams.Add("bordhoeheHinten", bordhoeheHintenDefault)
        param.DisplayName = "1413"
        param.Description = "1414"
        If Not param Is Nothing Then
            param.Access = ParamAccessType.Output
        End If

        param = doubleParams.Add("bordbreiteGesamt", vBB1)
        param.DisplayName = "1415"
        param.Description = "1122"
        If Not param Is Nothing Then
            param.Access = ParamAccessType.Output
        End If

        param = doubleParams.Add("bordbreiteOben", vBB2)
        param.DisplayName = "1416"
        param.Description = "1417"
        If Not param Is Nothing Then
            param.Access = ParamAccessType.Output
        End If

        param = doubleParams.Add("anlaufbreite", vBB3)
        param.DisplayName = "1418"
        param.Description = "1419"
        If Not param Is Nothing Then
            param.Access = ParamAccessType.Output
        End If

        param = doubleParams.Add("radiusOben", vBR1)
        param.DisplayName = "1420"
        param.Description = "1421"
        If Not param Is Nothing Then
            param.Access = ParamAccessType.Output
        End If

        param = doubleParams.Add("radiusUnten", vBR2)
        param.DisplayName = "1422"
        param.Description = "1423"
        If Not param Is Nothing Then
            param.Access = ParamAccessType.Output
        End If

    End Sub

    ''' <summary>
    ''' Adds the same seven double parameters with the value 2.0 and the same display strings as the
    ''' output declarations; Access is not set here.
    ''' </summary>
    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)

        MyBase.GetLogicalNamesImplement(corridorState)
        ' Ausgabeparameter mit Anzeigenamen und Beschreibung
        Dim doubleParams As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble

        Dim param As Autodesk.Civil.Runtime.ParamDouble

        param = doubleParams.Add("bordhoeheVorn", 2.0)
        param.DisplayName = "1411"
        param.Description = "1412"

        param = doubleParams.Add("bordhoeheHinten", 2.0)
        param.DisplayName = "1413"
        param.Description = "1414"

        param = doubleParams.Add("bordbreiteGesamt", 2.0)
        param.DisplayName = "1415"
        param.Description = "1122"

        param = doubleParams.Add("bordbreiteOben", 2.0)
        param.DisplayName = "1416"
        param.Description = "1417"

        param = doubleParams.Add("anlaufbreite", 2.0)
        param.DisplayName = "1418"
        param.Description = "1419"

        param = doubleParams.Add("radiusOben", 2.0)
        param.DisplayName = "1420"
        param.Description = "1421"

        param = doubleParams.Add("radiusUnten", 2.0)
        param.DisplayName = "1422"
        param.Description = "1423"

    End Sub

    ''' <summary>
    ''' Normalizes the inputs, builds twenty points and two closed shapes, then publishes the
    ''' outputs. The profile is computed for the right side, with x growing away from the insertion
    ''' point at the front toe, and each x is multiplied by z as it is added, so side 1 mirrors it.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        'Bestimmung der Variablen mit Längeneinheiten (Meter)
        Dim bordhoeheVorn, bordhoeheHinten, FDNetto As Double
        'Bestimmung des Winkels / Bogenmaß
        Dim alpha As Double

        Dim auftrittshoehe As Long

        Dim links As Autodesk.Civil.DatabaseServices.LinkCollection
        Dim points As Autodesk.Civil.DatabaseServices.PointCollection
        Dim shapes As Autodesk.Civil.DatabaseServices.ShapeCollection

        'Shorthand für Parameter-Collektion
        'Geometrie
        Dim longParams As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim doubleParams As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        'Korridorcodes
        Dim stringParams As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString


        'Punkte, die das Bordsteinprofil liefern
        'Absolut ausgehend von P0
        Dim Pkt(19) As Autodesk.Civil.DatabaseServices.Point

        'Wenn die Parameter noch nicht festgelegt wurden, werden sie festgelegt. Diese Situation tritt bei neu eingefügten Subassemblies auf.
        'Bestimmte Parameter
        Dim side As Long
        Try
            side = longParams.Value("Side")
        Catch
            side = seiteDefault
        End Try

        'z=-1, wenn die Seite links ist
        Dim z As SByte = 1
        ' z is the mirror factor; only side 1 gives -1.
        If side = 1 Then
            z = -1
        Else
            z = 1
        End If

        Try
            auftrittshoehe = longParams.Value("auftrittshoehe")
        Catch
            auftrittshoehe = auftrittshoeheDefault
        End Try

        ' Values outside 0 to 3 match no case and leave FDNetto at 0, which gives heights of 0.15
        ' and 0.154.
        Select Case auftrittshoehe
            Case 0
                FDNetto = 0.16
            Case 1
                FDNetto = 0.18
            Case 2
                FDNetto = 0.21
            Case 3
                FDNetto = 0.24
        End Select

        ' The front height always exceeds FDNetto by 0.15, so the curb bottom, at FDNetto -
        ' bordhoeheVorn, is always y = -0.15. The back height adds 0.154, so the back top lies 4
        ' mm above the front top.
        bordhoeheVorn = FDNetto + 0.15
        bordhoeheHinten = FDNetto + 0.154

        Dim dickeUnterbeton As Double
        Dim breiteRueckenstuetze As Double
        Dim versatzRueckenstuetze As Double
        Dim abtreppungRueckenstuetze As Double
        Dim vorgabequerneigung As Double
        Dim ueberhoehungsneigungVerwenden As Long

        Try
            dickeUnterbeton = doubleParams.Value("dickeUnterbeton")
        Catch
            dickeUnterbeton = dickeUnterbetonDefault
        End Try

        Try
            breiteRueckenstuetze = doubleParams.Value("breiteRueckenstuetze")
        Catch
            breiteRueckenstuetze = breiteRueckenstuetzeDefault
        End Try
        Try
            versatzRueckenstuetze = doubleParams.Value("versatzRueckenstuetze")
        Catch
            versatzRueckenstuetze = versatzRueckenstuetzeDefault
        End Try

        Try
            abtreppungRueckenstuetze = doubleParams.Value("abtreppungRueckenstuetze")
        Catch
            abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        End Try

        Try
            vorgabequerneigung = doubleParams.Value("vorgabequerneigung")
        Catch
            vorgabequerneigung = vorgabequerneigungDefault
        End Try

        Try
            ueberhoehungsneigungVerwenden = longParams.Value("ueberhoehungsneigungVerwenden")
        Catch
            ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
        End Try

        ' The entered slope is replaced by what Utilities.GetSlope returns for this side and
        ' superelevation flag; only point 17 uses the result.
        vorgabequerneigung = Utilities.GetSlope(side, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)

        Dim codes(11) As String
        Dim pointCodes(11) As String
        Dim index As Byte

        ' Code strings that can't be read fall back to the same defaults as in
        ' GetInputParametersImplement.
        For index = 0 To 11
            Try
                codes(index) = stringParams.Value("l" & (index + 1).ToString)
            Catch
                If index = 1 Then
                    codes(index) = "OK_Bordstein,Planung"
                Else
                    codes(index) = "NONE"
                End If
            End Try
            Try
                pointCodes(index) = stringParams.Value("p" & (index + 1).ToString)
            Catch
                pointCodes(index) = "NONE"
            End Try
        Next

        'Default, wenn der Parameter zu 0 gesetzt wird
        If dickeUnterbeton = 0 Then
            dickeUnterbeton = dickeUnterbetonDefault
        End If
        'Rückschreiben in Gültigkeitsbereich
        If dickeUnterbeton < 0 Then
            dickeUnterbeton = -dickeUnterbeton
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
        ' Keeps the back-support offset below the front height so that point 19 stays above the
        ' curb bottom. With default heights, an offset of 0.4 becomes 0.329.
        If versatzRueckenstuetze >= bordhoeheVorn Then
            versatzRueckenstuetze = bordhoeheVorn - 0.001
        End If

        If abtreppungRueckenstuetze = 0 Then
            abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        End If
        If abtreppungRueckenstuetze < 0 Then
            abtreppungRueckenstuetze = -abtreppungRueckenstuetze
        End If
        ' Limits the step so that versatz plus abtreppung stays below bordhoeheVorn. Point 18 then
        ' ends above y = -0.146, more than 4 mm over curb-bottom point 14. Example: with default
        ' heights and an offset of 0.09, the step is capped at 0.239.
        If abtreppungRueckenstuetze >= bordhoeheVorn - versatzRueckenstuetze Then
            abtreppungRueckenstuetze = bordhoeheVorn - versatzRueckenstuetze - 0.001
        End If

        'Zeichnen der Shapes anhand von Punkten und Links
        'Punkte zur Beschreibung des Bordsteinprofils
        points = corridorState.Points

        Dim x As Double
        Dim y As Double
        Dim h As Double
        Dim d As Double

        'Punkt 0: Vorderkante am Anlauf
        x = 0
        y = 0
        Pkt(0) = points.Add(x, y, "")
        Utilities.AddCodeToPoint(points, Pkt(0).Index, pointCodes(4))

        'Punkt 1: Ende der Anlaufbreite
        x = z * vBB3
        Pkt(1) = points.Add(x, y, "")
        Utilities.AddCodeToPoint(points, Pkt(1).Index, pointCodes(3))
        'Mittelpunkt des oberen Kreisbogens VBR1
        Dim zx As Double
        Dim zy As Double
        'Mittelpunkt des unteren Kreisbogens VBR2
        Dim Ax As Double
        Dim Ay As Double
        Dim M2x As Double
        Dim M2y As Double
        Dim dx As Double
        Dim dy As Double

        '#################################
        ' Punkte, die auf dem Kreis liegen
        '#################################
        ' Hilfswerte
        zx = 0.15000000000000002
        zy = FDNetto - vBR1
        Ax = vBB3
        Ay = vBR2
        ' T is the touch point of the tangent from Z to a circle of radius vBR1 + vBR2 around A.
        ' Its foot M2 on line AZ lies (vBR1 + vBR2)² / d from A, and its distance from that line
        ' is the square root of the radius squared minus that distance squared. The square root
        ' needs d greater than 0.09.
        d = Math.Sqrt(Math.Pow(Ax - zx, 2) + Math.Pow(Ay - zy, 2))
        h = Math.Pow(vBR2 + vBR1, 2) / d
        M2x = Ax + h / d * (zx - Ax)
        M2y = Ay + h / d * (zy - Ay)
        h = Math.Sqrt(Math.Pow(vBR2 + vBR1, 2) - Math.Pow(h, 2))
        ' Adding the perpendicular (zy - Ay, Ax - zx) picks the touch point to the right of the
        ' direction A to Z. Default numbers (FDNetto 0.18): d ≈ 0.1421, M2 ≈ (0.0841, 0.1111), T ≈
        ' (0.1282, 0.0572).
        x = M2x + h / d * (zy - Ay)
        y = M2y + h / d * (Ax - zx)
        ' Stepping back vBR1 along A→T moves T onto the lower arc, giving point 6 ≈ (0.1135,
        ' 0.0602). The same offset subtracted from Z gives point 7 on the upper arc ≈ (0.1353,
        ' 0.1680), so the link between them is tangent to both arcs.
        dx = vBR1 * (x - Ax) / (vBR1 + vBR2)
        dy = vBR1 * (y - Ay) / (vBR1 + vBR2)
        x = x - dx
        y = y - dy

        'Endpunkt des Kreisbogens VBR2
        Pkt(6) = points.Add(z * x, y, "")
        Utilities.AddCodeToPoint(points, Pkt(6).Index, pointCodes(2))

        'Pkt 2..5: Punkte des Kreisbogens von Pkt 1 nach Pkt 6
        ' Winkelschritt
        alpha = Math.Asin((x - Ax) / vBR2) / 5
        Dim j As Byte
        ' j = 0 would give point 1 and j = 5 point 6, so j = 1 to 4 fills the four interior points
        ' 2 to 5.
        For j = 1 To 4
            x = z * (Ax + vBR2 * Math.Sin(j * alpha))
            y = Ay - vBR2 * Math.Cos(j * alpha)
            Pkt(j + 1) = points.Add(x, y, "")
        Next

        'Startpunkt des Kreisbogens VBR1
        x = z * (zx - dx)
        y = zy - dy
        Pkt(7) = points.Add(x, y, "")
        Utilities.AddCodeToPoint(points, Pkt(7).Index, pointCodes(1))

        'Pkt 8..11: Punkte des Kreisbogens von Pkt 7 nach 12
        ' Winkelschritt
        alpha = (Math.PI / 2 - Math.Asin((y - zy) / vBR1)) / 5
        Dim i As SByte
        ' Counting i down from 4 to 1 stores Pkt(8) to Pkt(11) in contour order from point 7
        ' toward the top; i = 5 would reproduce point 7 and i = 0 point 12.
        For i = 4 To 1 Step -1
            x = z * (zx - vBR1 * Math.Sin(i * alpha))
            y = zy + vBR1 * Math.Cos(i * alpha)
            Pkt(12 - i) = points.Add(x, y, "")
        Next
        'Punkt 12: Ende des Kreisbogens VBR1 an der Oberkante
        x = z * zx
        y = FDNetto
        Pkt(12) = points.Add(x, y, "")
        Utilities.AddCodeToPoint(points, Pkt(12).Index, pointCodes(0))

        'Punkt 13: äußerste Ecke oben
        x = z * vBB1
        ' This simplifies to FDNetto + 0.004, which is 0.184 by default.
        y = FDNetto - bordhoeheVorn + bordhoeheHinten
        Pkt(13) = points.Add(x, y, "")

        'Punkt 14: untere, äußere Ecke
        y = FDNetto - bordhoeheVorn
        Pkt(14) = points.Add(x, y, "")

        'Punkt 15: untere, innere Ecke
        x = 0
        Pkt(15) = points.Add(x, y, "")

        'Codierung der Punkte 13 bis 15
        For index = 13 To 15
            Utilities.AddCodeToPoint(points, Pkt(index).Index, pointCodes(20 - index))
        Next

        '###############
        ' Punkte für Unterbeton
        '###############

        'Punkt 16:Unterpunkt
        x = 0
        ' Default bedding bottom: -0.15 - 0.2 = -0.35.
        y = FDNetto - bordhoeheVorn - dickeUnterbeton
        Pkt(16) = points.Add(x, y, "")

        'Punkt 17: Punkt für Enden der Rückenstütze unten
        x = z * (vBB1 + breiteRueckenstuetze)
        y = y + vorgabequerneigung * (vBB1 + breiteRueckenstuetze)
        Pkt(17) = points.Add(x, y, "")

        'Punkt 18: OberPunkt
        y = Pkt(13).Elevation - versatzRueckenstuetze - abtreppungRueckenstuetze
        Pkt(18) = points.Add(x, y, "")

        'Punkt 19: Oberer äußerer Eckpunkt
        x = z * vBB1
        y = Pkt(13).Elevation - versatzRueckenstuetze
        Pkt(19) = points.Add(x, y, "")

        'Codierung der Unterbeton-Punkte
        For index = 16 To 19
            Utilities.AddCodeToPoint(points, Pkt(index).Index, pointCodes(index - 8))
        Next

        'Links, die in Shapes zusammengefaßt werden (Konturverlauf)
        'Ein separates Shape besteht aus mehreren Links
        Dim Link(15) As Autodesk.Civil.DatabaseServices.Link
        Dim LinkU(5) As Autodesk.Civil.DatabaseServices.Link
        links = corridorState.Links
        'Shape 1: Bordsteinquerschnitt
        Link(0) = links.Add(Pkt(15), Pkt(0), "")
        Link(1) = links.Add(Pkt(0), Pkt(1), "")
        ' Link 0, the front face from y -0.15 up to point 0, gets l6; link 1, the toe, gets l5.
        For index = 0 To 1
            Utilities.AddCodeToLink(links, Link(index).Index, codes(5 - index))
        Next
        ' Links 2 to 6 trace the lower arc and share l4. Link 7 is the straight tangent with l3,
        ' links 8 to 12 trace the upper arc with l2, and link 13 is the top face with l1.
        For index = 2 To 6
            Link(index) = links.Add(Pkt(index - 1), Pkt(index), "")
            Utilities.AddCodeToLink(links, Link(index).Index, codes(3))
        Next
        Link(7) = links.Add(Pkt(6), Pkt(7), "")
        Utilities.AddCodeToLink(links, Link(7).Index, codes(2))
        For index = 8 To 12
            Link(index) = links.Add(Pkt(index - 1), Pkt(index), "")
            Utilities.AddCodeToLink(links, Link(index).Index, codes(1))
        Next

        Link(13) = links.Add(Pkt(12), Pkt(13), "")
        Utilities.AddCodeToLink(links, Link(13).Index, codes(0))

        Link(14) = links.Add(Pkt(13), Pkt(14), "")
        Link(15) = links.Add(Pkt(14), Pkt(15), "")
        ' Link 14, the back face, gets l8, and link 15, the bottom, gets l7.
        For index = 0 To 1
            Utilities.AddCodeToLink(links, Link(index + 14).Index, codes(7 - index))
        Next

        'Shape 2: Unterbeton
        LinkU(0) = links.Add(Pkt(14), Pkt(15), "")
        For index = 1 To 4
            ' LinkU 1 to 4 get l9 to l12 through AddCodeToLink.
            LinkU(index) = links.Add(Pkt(index + 14), Pkt(index + 15), "")
            Utilities.AddCodeToLink(links, LinkU(index).Index, codes(index + 7))
        Next
        LinkU(5) = links.Add(Pkt(19), Pkt(14), "")

        shapes = corridorState.Shapes
        ' Each array is passed in the loop order of its shape.
        shapes.Add(Link, stringParams.Value("s1"))
        shapes.Add(LinkU, stringParams.Value("s2"))

        'Ausgabeparameter bestimmen
        Dim param As Autodesk.Civil.Runtime.ParamDouble

        ' bordhoeheVorn and bordhoeheHinten report the values derived from auftrittshoehe; the
        ' five width and radius outputs report the fixed constants.
        param = doubleParams.Add("bordhoeheVorn", bordhoeheVorn)
        If Not param Is Nothing Then
            param.Access = ParamAccessType.Output
            param.DisplayName = "1411"
            param.Description = "1412"
        End If

        param = doubleParams.Add("bordhoeheHinten", bordhoeheHinten)
        If Not param Is Nothing Then
            param.Access = ParamAccessType.Output
            param.DisplayName = "1413"
            param.Description = "1414"
        End If

        param = doubleParams.Add("bordbreiteGesamt", vBB1)
        If Not param Is Nothing Then
            param.Access = ParamAccessType.Output
            param.DisplayName = "1415"
            param.Description = "1122"
        End If

        param = doubleParams.Add("bordbreiteOben", vBB2)
        If Not param Is Nothing Then
            param.Access = ParamAccessType.Output
            param.DisplayName = "1416"
            param.Description = "1417"
        End If

        param = doubleParams.Add("anlaufbreite", vBB3)
        If Not param Is Nothing Then
            param.Access = ParamAccessType.Output
            param.DisplayName = "1418"
            param.Description = "1419"
        End If

        param = doubleParams.Add("radiusOben", vBR1)
        If Not param Is Nothing Then
            param.Access = ParamAccessType.Output
            param.DisplayName = "1420"
            param.Description = "1421"
        End If

        param = doubleParams.Add("radiusUnten", vBR2)
        If Not param Is Nothing Then
            param.Access = ParamAccessType.Output
            param.DisplayName = "1422"
            param.Description = "1423"
        End If

        ' Registers the inputs again with the same names and defaults as
        ' GetInputParametersImplement; the values read above are not passed here.
        longParams.Add("Side", seiteDefault)
        longParams.Add("auftrittshoehe", auftrittshoeheDefault)
        doubleParams.Add("dickeUnterbeton", dickeUnterbetonDefault)
        doubleParams.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        doubleParams.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        doubleParams.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        doubleParams.Add("vorgabequerneigung", vorgabequerneigungDefault)
        longParams.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        'Parameter mit Shape und Korridorcode

        For index = 0 To 11
            If index = 1 Then
                stringParams.Add("l" & (index + 1).ToString, "OK_Bordstein,Planung")
            Else
                stringParams.Add("l" & (index + 1).ToString, "NONE")
            End If
            stringParams.Add("p" & (index + 1).ToString, "NONE")

        Next

        'Benennung der zu erstellenden Shapes
        stringParams.Add("s1", "Bordstein")
        stringParams.Add("s2", "Unterbeton")
    End Sub

End Class
