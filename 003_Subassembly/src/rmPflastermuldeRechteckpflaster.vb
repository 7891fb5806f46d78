' Builds a corridor cross-section of a gutter made of a row of rectangular paving stones bedded in
' a concrete block. GetInputParametersImplement registers the dimensions, side, cross slope and
' the point, link and shape codes. DrawImplement reads those values, falling back to the
' constants, and lays the stones along a flat line, a circular arc or a parabola. It then adds
' each stone's lower corners and the block outline, links every stone into a closed loop and wraps
' all of them in one bedding shape. The computed total width is published as the output parameter
' gesamtbreite.
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports System.Math
Public Class rmPflastermuldeRechteckpflaster
    Inherits SATemplate

    ''' <summary>
    ''' Side 0 keeps offsets positive; 1 is the only value that mirrors the section (factor -1).
    ''' </summary>
    Const seiteDefault As Integer = 0
    ''' <summary>
    ''' Counts below 2 are replaced by this value in DrawImplement.
    ''' </summary>
    Const anzahlPflastersteineDefault As Integer = 5
    Const pflastersteinhoeheDefault As Double = 0.1 'oberkante pflastersteine zu oberkante bordstein
    Const muldentiefeDefault As Double = 0.03 'oberkante bordstein zu innere muldentiefe
    Const pflastersteinbreiteDefault As Double = 0.1
    ''' <summary>
    ''' Only the initial output value; DrawImplement overwrites gesamtbreite with the width it
    ''' measures.
    ''' </summary>
    Const gesamtbreiteDefault As Double = 0.5336958971900989
    Const dickeUnterbetonDefault As Double = 0.2
    Const vorgabequerneigungDefault As Double = -0.025
    ''' <summary>
    ''' Passed with Side to Utilities.GetSlope, which may replace vorgabequerneigung before it is
    ''' used.
    ''' </summary>
    Const ueberhoehungsneigungVerwendenDefault As Integer = 0

    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetInputParametersImplement(corridorState)


        With corridorState.ParamsLong
            ' Read back in DrawImplement as seite, which sets factor for every offset.
            .Add("Side", seiteDefault)
            .Add("anzahlPflastersteine", anzahlPflastersteineDefault)
        End With

        With corridorState.ParamsDouble
            .Add("pflastersteinhoehe", pflastersteinhoeheDefault)
            .Add("muldentiefe", muldentiefeDefault)
            .Add("pflastersteinbreite", pflastersteinbreiteDefault)
            .Add("dickeUnterbeton", dickeUnterbetonDefault)
            .Add("vorgabequerneigung", vorgabequerneigungDefault)
        End With

        With corridorState.ParamsLong
            .Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
        End With


        ' l1–l4 are link codes, p1–p6 point codes and s1/s2 shape codes. Only l1 has a real
        ' default; l1 tags the stone surfaces and the two links joining them to the outline.
        With corridorState.ParamsString
            'Bordstein
            For i As Byte = 0 To 3
                If i = 0 Then
                    .Add("l" & (i + 1).ToString, "OK_Pflastermulde,Planung")
                Else
                    .Add("l" & (i + 1).ToString, "NONE")
                End If
            Next
            For i As Byte = 0 To 5
                .Add("p" & (i + 1).ToString, "NONE")
            Next
            'Shapes
            .Add("s1", "Bordstein")
            .Add("s2", "Unterbeton")
        End With

    End Sub
    ''' <summary>
    ''' Declares gesamtbreite as an output so its computed value can be read by other subassemblies.
    ''' </summary>
    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetOutputParametersImplement(corridorState)

        Dim par As IParam
        With corridorState.ParamsDouble
            par = .Add("gesamtbreite", gesamtbreiteDefault)
            par.DisplayName = "2621"
            If Not par Is Nothing Then
                par.Access = ParamAccessType.Output
            End If
        End With
    End Sub
    ''' <summary>
    ''' Registers gesamtbreite again under display name 2621, with 2.0 as the value supplied here.
    ''' </summary>
    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)
        Dim param As ParamDouble
        With corridorState.ParamsDouble
            param = .Add("gesamtbreite", 2.0)
            param.DisplayName = "2621"
        End With

    End Sub

    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)

        With corridorState
            Dim seite As Long
            ' Each value is read in its own Try, so a missing or unreadable parameter falls back
            ' to its constant without affecting the others.
            Try
                seite = .ParamsLong.Value("Side")
            Catch
                seite = seiteDefault
            End Try
            Dim factor As Double = 1 'factor für offset
            ' Any Side other than 1, including negative values, draws on the positive side.
            If seite = 1 Then
                factor = -1
            Else
                factor = 1
            End If

            Dim anzahlPflastersteine As Long
            Try
                anzahlPflastersteine = .ParamsLong.Value("anzahlPflastersteine")
            Catch
                anzahlPflastersteine = anzahlPflastersteineDefault
            End Try
            Dim pflastersteinhoehe As Double
            Try
                pflastersteinhoehe = .ParamsDouble.Value("pflastersteinhoehe")
            Catch
                pflastersteinhoehe = pflastersteinhoeheDefault
            End Try
            Dim muldentiefe As Double
            Try
                muldentiefe = .ParamsDouble.Value("muldentiefe")
            Catch
                muldentiefe = muldentiefeDefault
            End Try

            Dim pflastersteinbreite As Double
            Try
                pflastersteinbreite = .ParamsDouble.Value("pflastersteinbreite")
            Catch
                pflastersteinbreite = pflastersteinbreiteDefault
            End Try
            Dim dickeUnterbeton As Double
            Try
                dickeUnterbeton = .ParamsDouble.Value("dickeUnterbeton")
            Catch
                dickeUnterbeton = dickeUnterbetonDefault
            End Try
            Dim vorgabequerneigung As Double
            Try
                vorgabequerneigung = .ParamsDouble.Value("vorgabequerneigung")
            Catch
                vorgabequerneigung = vorgabequerneigungDefault
            End Try
            Dim ueberhoehungsneigungVerwenden As Long
            Try
                ueberhoehungsneigungVerwenden = .ParamsLong.Value("ueberhoehungsneigungVerwenden")
            Catch
                ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
            End Try
            'Slope for superelevation
            vorgabequerneigung = Utilities.GetSlope(seite, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)

            ' bord(i) holds code l(i+1): bord(0) for the stone surfaces and closing links,
            ' bord(1)–bord(3) for the three outline links.
            Dim bord As String() = New String(3) {}
            For i As Byte = 0 To 3
                Try
                    bord(i) = .ParamsString.Value("l" & (i + 1).ToString)
                Catch
                    If i = 0 Then
                        bord(i) = "OK_Pflastermulde,Planung"
                    Else
                        bord(i) = "NONE"
                    End If
                End Try
            Next

            ' pf(i) holds code p(i+1); these go to the two end stone corners and the four outline
            ' points.
            Dim pf As String() = New String(5) {}
            For i As Byte = 0 To 5
                Try
                    pf(i) = .ParamsString.Value("p" & (i + 1).ToString)
                Catch
                    pf(i) = "NONE"
                End Try
            Next


            '-------------------Subassembly construction points-----------------
            ' CS:
            '
            '  |6 5 4| 3 
            '  | |______
            '  | 9 |
            ' _|__1______ y
            '   |2  8
            '    7  | 10
            '
            ' 1: Boden innen (point)
            ' 2: Boden aussen (point)
            ' 3: Aussenoberkante Bordstein (point)
            ' 4: Innenoberkante Bordstein (point)
            ' 5: Innenoberkante Pflastersteine (point)
            ' 6: Aussenoberkante Pflastersteine (point)
            ' 7: oberste Unterbetonlage innen (point)
            ' 8: oberste Unterbetonlage aussen (point)
            ' 9: Höhe des Alignments (point) 
            '10: Aussenunterkante Unterbeton (point) 
            If anzahlPflastersteine < 0 Then
                anzahlPflastersteine = -anzahlPflastersteine
            End If
            ' After the sign flip, 0 and 1 also fall back to 5, so there are always at least two
            ' stones.
            If anzahlPflastersteine < 2 Then
                anzahlPflastersteine = anzahlPflastersteineDefault
            End If
            ' For the lengths below, zero is replaced by the default and a negative value by its
            ' absolute value; a zero muldentiefe stays and draws a flat gutter.
            If pflastersteinhoehe = 0 Then
                pflastersteinhoehe = pflastersteinhoeheDefault
            End If
            If pflastersteinhoehe < 0 Then
                pflastersteinhoehe = -pflastersteinhoehe
            End If
            If muldentiefe < 0 Then
                muldentiefe = -muldentiefe
            End If

            If pflastersteinbreite = 0 Then
                pflastersteinbreite = pflastersteinbreiteDefault
            End If
            If pflastersteinbreite < 0 Then
                pflastersteinbreite = -pflastersteinbreite
            End If

            If dickeUnterbeton = 0 Then
                dickeUnterbeton = dickeUnterbetonDefault
            End If
            If dickeUnterbeton < 0 Then
                dickeUnterbeton = -dickeUnterbeton
            End If

            Dim pts As PointCollection = .Points
            ' The stone nodes run from the outer end at factor*n*b inward to offset 0.
            Dim abszisse As Double = factor * anzahlPflastersteine * pflastersteinbreite
            Dim ordinate As Double = 0
            ' Layout of mp: 0..n are the stone nodes from outer to inner, n+1..3n are the lower
            ' corners (two per stone), and 3n+1..3n+4 are the outline points.
            Dim mp(3 * anzahlPflastersteine + 4) As Point
            ' Starting guess for the span of the arc: half the full stone width, the midpoint of
            ' the bisection range.
            Dim innerePflasterMarke As Double = anzahlPflastersteine * pflastersteinbreite / 2
            Dim abstand As Double
            ' With no depth, the stones lie flat and touch. For example, n=5 and b=0.1 puts nodes
            ' at 0.5, 0.4 … 0 at elevation 0.
            If muldentiefe = 0 Then
                abstand = pflastersteinbreite
                For i As Long = 0 To anzahlPflastersteine
                    mp(i) = pts.Add(abszisse, ordinate, "")
                    abszisse -= factor * abstand
                Next
            Else

                Dim obereGrenze As Double
                Dim untereGrenze As Double

                obereGrenze = anzahlPflastersteine * pflastersteinbreite
                untereGrenze = 0
                ' Twenty halvings of [0, n*b] search for the span at which an arc of depth
                ' muldentiefe, cut into n equal arcs, has chords exactly pflastersteinbreite long.
                For iter As Byte = 1 To 20
                    ' The first term pair is minus the circle diameter from span and depth,
                    ' m²/(4t)+t. The last term is the diameter that gives chord b when the arc's
                    ' full central angle 4·atan(2t/m) is split n ways. A positive difference
                    ' widens the span. With the defaults the span settles near 0.495.
                    If (-innerePflasterMarke ^ 2 / (4 * muldentiefe)) - muldentiefe + (pflastersteinbreite / Sin((2 / anzahlPflastersteine * Atan((2 * muldentiefe / innerePflasterMarke))))) > 0 Then
                        untereGrenze = innerePflasterMarke
                        innerePflasterMarke = (obereGrenze + innerePflasterMarke) / 2
                    Else
                        obereGrenze = innerePflasterMarke
                        innerePflasterMarke = (untereGrenze + innerePflasterMarke) / 2
                    End If
                Next
                Dim mittelpunktOrdinate As Double
                ' Height of the circle centre above the span ends, R−t, where R = (m/2)²/(2t)+t/2
                ' is the radius through both ends and the low point −t.
                mittelpunktOrdinate = ((innerePflasterMarke * 0.5) ^ 2) / (2 * muldentiefe) - (muldentiefe / 2)
                ' The centre is at or above the ends only when the depth is at most half the span,
                ' meaning the arc is no more than a semicircle. Deeper gutters use the parabola
                ' below.
                If mittelpunktOrdinate >= 0 Then
                    Dim mittelpunktAbszisse As Double
                    Dim radius As Double
                    Dim winkel As Double
                    mittelpunktAbszisse = innerePflasterMarke * 0.5
                    radius = mittelpunktOrdinate + muldentiefe
                    ' Angle below horizontal from the centre to each span end; the arc runs from
                    ' winkel to π−winkel.
                    winkel = Acos((innerePflasterMarke * 0.5 / radius))
                    ' The arc's central angle π−2·winkel is shared equally by the stones, so every
                    ' chord has the same length.
                    abstand = 2 * (PI / 2 - winkel) / anzahlPflastersteine
                    abszisse = factor * innerePflasterMarke
                    mp(0) = pts.Add(abszisse, ordinate, "")
                    For i As Long = 1 To anzahlPflastersteine
                        winkel += abstand
                        ' Stepping the angle moves the node from the outer end at factor·m inward;
                        ' the last step lands at offset 0 and elevation 0.
                        abszisse = factor * (mittelpunktAbszisse + Cos(winkel) * radius)
                        ordinate = mittelpunktOrdinate - Sin(winkel) * radius
                        mp(i) = pts.Add(abszisse, ordinate, "")
                    Next


                Else
                    ' abszisse still holds factor*n*b from above, so the nodes step inward by b
                    ' from the outer end.
                    abstand = pflastersteinbreite
                    For i As Long = 0 To anzahlPflastersteine
                        mp(i) = pts.Add(abszisse, ordinate, "")
                        abszisse -= factor * abstand
                        ' Parabola with value 0 at both ends of the span n*b and −muldentiefe at
                        ' its middle; stones are spaced evenly in offset rather than along the
                        ' curve.
                        ordinate = 4 * muldentiefe / (anzahlPflastersteine * pflastersteinbreite) ^ 2 * (abszisse - factor * (anzahlPflastersteine * pflastersteinbreite) / 2) ^ 2 - muldentiefe
                    Next
                End If
            End If
            Dim deltaX As Double
            Dim deltaY As Double
            ' For each stone, both nodes are moved pflastersteinhoehe perpendicular to the chord,
            ' to its lower side. For example, a flat stone from (0.5,0) to (0.4,0) gets corners
            ' (0.5,−0.1) and (0.4,−0.1). Neighbouring stones do not share corners, so curved rows
            ' leave wedge gaps between them.
            For i As Long = 1 To anzahlPflastersteine
                deltaX = factor * (mp(i).Offset - mp(i - 1).Offset)
                deltaY = factor * (mp(i - 1).Elevation - mp(i).Elevation)

                abszisse = mp(i - 1).Offset + pflastersteinhoehe / Sqrt(deltaY ^ 2 + deltaX ^ 2) * deltaY
                ordinate = mp(i - 1).Elevation + pflastersteinhoehe / Sqrt(deltaY ^ 2 + deltaX ^ 2) * deltaX
                If i = 1 Then
                    ' For i=1 this is the same index as the general formula 2i+n−1; the branch
                    ' exists only to tag the outer stone's corner with p3.
                    mp(2 + anzahlPflastersteine - 1) = pts.Add(abszisse, ordinate, "")
                    Utilities.AddCodeToPoint(pts, mp(2 + anzahlPflastersteine - 1).Index, pf(2))
                Else
                    mp(2 * i + anzahlPflastersteine - 1) = pts.Add(abszisse, ordinate, "")
                End If
                abszisse = mp(i).Offset + pflastersteinhoehe / Sqrt(deltaY ^ 2 + deltaX ^ 2) * deltaY
                ordinate = mp(i).Elevation + pflastersteinhoehe / Sqrt(deltaY ^ 2 + deltaX ^ 2) * deltaX
                If i = anzahlPflastersteine Then
                    ' Again index 2i+n for i=n, i.e. 3n; tagged with p2 as the inner lower corner.
                    mp(2 * anzahlPflastersteine + anzahlPflastersteine) = pts.Add(abszisse, ordinate, "")
                    Utilities.AddCodeToPoint(pts, mp(3 * anzahlPflastersteine).Index, pf(1))
                Else
                    mp(2 * i + anzahlPflastersteine) = pts.Add(abszisse, ordinate, "")
                End If
            Next
            ' mp(3n) is the last one shifted, so every earlier point subtracts its original offset
            ' and it ends at 0. Elevations are left unchanged.
            For i As Long = 0 To 3 * anzahlPflastersteine
                mp(i).Offset -= mp(3 * anzahlPflastersteine).Offset
            Next
            abszisse = 0
            ordinate = 0
            ' Origin point, tagged p1, where the stone row meets the outline.
            mp(3 * anzahlPflastersteine + 1) = pts.Add(abszisse, ordinate, "")
            Utilities.AddCodeToPoint(pts, mp(3 * anzahlPflastersteine + 1).Index, pf(0))
            ' Block bottom lies below the origin by the gutter depth, stone height and concrete
            ' thickness. With muldentiefe 0 and defaults this is −0.3.
            ordinate = -(muldentiefe + pflastersteinhoehe + dickeUnterbeton)
            mp(3 * anzahlPflastersteine + 2) = pts.Add(abszisse, ordinate, "")
            ' The outer edge of the block is aligned with the outer stone's lower corner.
            abszisse = mp(anzahlPflastersteine + 1).Offset
            ' The slope is applied to the absolute offset, so its sign alone decides whether the
            ' outer bottom drops. For example, −0.025 over 0.5 lowers it by 0.0125.
            ordinate += vorgabequerneigung * Abs(abszisse)
            mp(3 * anzahlPflastersteine + 3) = pts.Add(abszisse, ordinate, "")
            ' p5 goes to the inner bottom point and p6 to the outer bottom point.
            For i As Integer = 2 To 3
                Utilities.AddCodeToPoint(pts, mp(3 * anzahlPflastersteine + i).Index, pf(i + 2))
            Next
            ordinate = 0
            ' The outer top point sits at elevation 0 above the outer bottom; it is tagged p4.
            mp(3 * anzahlPflastersteine + 4) = pts.Add(abszisse, ordinate, "")
            Utilities.AddCodeToPoint(pts, mp(3 * anzahlPflastersteine + 4).Index, pf(3))
            ' Gesamtbreite der Subassembly auch als Parameter ausgeben
            Dim gesamtbreite As Double
            ' Total width is the outer edge's distance from offset 0, e.g. 0.5 for five flat
            ' stones of 0.1.
            gesamtbreite = Abs(mp(3 * anzahlPflastersteine + 4).Offset)

            Dim pPar As ParamDouble

            ' Recomputed on every draw so the output follows the current inputs.
            pPar = .ParamsDouble.Add("gesamtbreite", gesamtbreite)
            If Not pPar Is Nothing Then
                pPar.Access = ParamAccessType.Output
                pPar.DisplayName = "2621"
            End If


            '-------------------Subassembly construction links-----------------
            ' CS: 
            '
            '   |<<<<<<<<|<<|
            '   |2>______|1 |
            '  _|__1__9___|__| y
            '   |o|3     |8 |
            '   |>|<4>>>5>>6|
            '
            ' 1: Unterkante Bordstein (link)
            ' 2: Boden innen (link)
            ' 3: Oberfläche Pflastersteine (link)
            ' 4: Unterbeton oben (link)
            ' 5: Unterbeton Fase oben (link)
            ' 6: Unterbeton Fase unten (link)
            ' 7: Unterbeton unten (link)
            ' 8: Unterbeton Fase unten (link)
            ' 9: Unterkante Pflastersteine (link)

            Dim lnks As LinkCollection = .Links
            Dim points(1) As Point
            ' Layout of iLink: 0..n−1 are stone surfaces, n..2n−1 stone undersides, 2n..4n−1 stone
            ' sides, and 4n..4n+4 the outline.
            Dim iLink(4 * anzahlPflastersteine + 4) As Link
            For i As Long = 1 To anzahlPflastersteine
                points(0) = mp(i - 1)
                points(1) = mp(i)
                ' Stone surface from the outer node to the inner node, tagged l1.
                iLink((i - 1)) = lnks.Add(points, "")
                Utilities.AddCodeToLink(lnks, iLink((i - 1)).Index, bord(0))


                points(0) = mp(i)
                points(1) = mp((2 * i + anzahlPflastersteine))
                ' Inner side of the stone, down to its inner lower corner.
                iLink((2 * i + 2 * anzahlPflastersteine - 1)) = lnks.Add(points, "")
                points(0) = mp((2 * i + anzahlPflastersteine))
                points(1) = mp((2 * i + anzahlPflastersteine - 1))
                ' Underside, running back toward the outer end so the four links form a loop.
                iLink((i - 1 + anzahlPflastersteine)) = lnks.Add(points, "")
                points(0) = mp((2 * i + anzahlPflastersteine - 1))
                points(1) = mp((i - 1))
                ' Outer side, closing the loop at the stone's outer node.
                iLink((2 * i + 2 * anzahlPflastersteine - 2)) = lnks.Add(points, "")
            Next

            points(0) = mp(anzahlPflastersteine)
            points(1) = mp(3 * anzahlPflastersteine + 1)
            ' Joins the innermost stone node to the origin; in the flat case both points coincide.
            iLink(4 * anzahlPflastersteine) = lnks.Add(points, "")
            Utilities.AddCodeToLink(lnks, iLink(4 * anzahlPflastersteine).Index, bord(0))
            ' Origin down to the inner bottom, along the bottom, then up to the outer top, tagged
            ' l2, l3 and l4.
            For i As Byte = 1 To 3
                points(0) = mp(3 * anzahlPflastersteine + i)
                points(1) = mp(3 * anzahlPflastersteine + i + 1)
                iLink(4 * anzahlPflastersteine + i) = lnks.Add(points, "")
                Utilities.AddCodeToLink(lnks, iLink(4 * anzahlPflastersteine + i).Index, bord(i))
            Next
            points(0) = mp(3 * anzahlPflastersteine + 4)
            points(1) = mp(0)
            ' Closes the outline from the outer top back to the outermost stone node, tagged l1.
            iLink(4 * anzahlPflastersteine + 4) = lnks.Add(points, "")
            Utilities.AddCodeToLink(lnks, iLink(4 * anzahlPflastersteine + 4).Index, bord(0))

            '-------------------Subassembly construction shapes-----------------
            Dim shps As ShapeCollection = .Shapes
            Dim slink(3) As Link
            ' One shape per stone from its four loop links, with code s1.
            For i As Long = 1 To anzahlPflastersteine
                slink(0) = iLink(i - 1)
                slink(1) = iLink(2 * i + 2 * anzahlPflastersteine - 1)
                slink(2) = iLink(i - 1 + anzahlPflastersteine)
                slink(3) = iLink(2 * i + 2 * anzahlPflastersteine - 2)
                shps.Add(slink, .ParamsString.Value("s1"))
            Next
            ' Unterbeton
            ReDim slink(3 * anzahlPflastersteine + 4)
            ' The bedding shape is bounded by each stone's outer side, underside and inner side,
            ' so it also fills the wedges between curved stones. The five outline links follow,
            ' for 3n+5 links in all.
            For i As Long = 1 To anzahlPflastersteine
                slink(3 * i - 3) = iLink((2 * i + 2 * (anzahlPflastersteine - 1)))
                slink(3 * i - 2) = iLink(i - 1 + anzahlPflastersteine)
                slink(3 * i - 1) = iLink(2 * i + 2 * anzahlPflastersteine - 1)
            Next
            For i As Long = 1 To 5
                slink(3 * anzahlPflastersteine + i - 1) = iLink((4 * anzahlPflastersteine + i - 1))
            Next
            ' Unlike the other parameters, s1 and s2 are read without a fallback.
            shps.Add(slink, .ParamsString.Value("s2"))

            ' Repeats the parameter registration from GetInputParametersImplement with the same
            ' defaults; both lists must be changed together when a parameter is added or renamed.
            With .ParamsLong
                .Add("Side", seiteDefault)
                .Add("anzahlPflastersteine", anzahlPflastersteineDefault)
            End With

            With .ParamsDouble
                .Add("pflastersteinhoehe", pflastersteinhoeheDefault)
                .Add("muldentiefe", muldentiefeDefault)
                .Add("pflastersteinbreite", pflastersteinbreiteDefault)
                .Add("dickeUnterbeton", dickeUnterbetonDefault)
                .Add("vorgabequerneigung", vorgabequerneigungDefault)
            End With

            With .ParamsLong
                .Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
            End With

            With .ParamsString
                For i As Byte = 0 To 3
                    If i = 0 Then
                        .Add("l" & (i + 1).ToString, "OK_Pflastermulde,Planung")
                    Else
                        .Add("l" & (i + 1).ToString, "NONE")
                    End If
                Next
                For i As Byte = 0 To 5
                    .Add("p" & (i + 1).ToString, "NONE")
                Next
                .Add("s1", "Bordstein")
                .Add("s2", "Unterbeton")
            End With

        End With

    End Sub
End Class
