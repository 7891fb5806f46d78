' Builds a corridor cross-section from three parts: a row of paving stones laid in a shallow
' trough, a kerb with a rounded top edge beside it, and a concrete bed with a stepped back support
' behind the kerb. The three framework hooks first register the input parameters with their
' defaults, then an output width and the logical names. DrawImplement then reads the same
' parameter names back, using the constants whenever a read throws, and corrects values that are
' out of range. It then creates points, links and shapes, in that order. The point and link slots
' follow index formulas in n, the stone count, and later sections reuse those formulas, so moving
' one slot means updating every place that refers to it.
Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.DatabaseServices
Public Class KombinationBordRundungMuldeRechteckpflaster
    Inherits SATemplate


#Region "Constants"
    ''' <summary>
    ''' Defaults serve three purposes: they are registered as parameter values, they are used when a
    ''' read throws, and they replace zero inputs in DrawImplement. The exceptions are muldentiefe,
    ''' where zero is kept, and the integer flags.
    ''' </summary>
    Const seiteDefault As Integer = 0
    Const bordhoeheDefault As Double = 0.3
    Const radiusDefault As Double = 0.03
    Const auftrittshoeheDefault As Double = 0.03
    Const bordbreiteDefault As Double = 0.15
    Const anzahlPflastersteineDefault As Integer = 5
    Const pflastersteinhoeheDefault As Double = 0.1
    Const muldentiefeDefault As Double = 0.03
    Const pflastersteinbreiteDefault As Double = 0.1
    ''' <summary>
    ''' Only the value registered before the first draw; DrawImplement adds gesamtbreite again with
    ''' the computed width.
    ''' </summary>
    Const gesamtbreiteDefault As Double = 0.5336958971900989
    Const dickeUnterbetonDefault As Double = 0.2
    Const breiteRueckenstuetzeDefault As Double = 0.1
    Const versatzRueckenstuetzeDefault As Double = 0.11
    Const abtreppungRueckenstuetzeDefault As Double = 0.03
    ''' <summary>
    ''' A negative cross slope lowers the back-support bottom point as its distance from the origin
    ''' grows; Utilities.GetSlope may replace it at draw time.
    ''' </summary>
    Const vorgabequerneigungDefault As Double = -0.025
    Const ueberhoehungsneigungVerwendenDefault As Integer = 0
#End Region


    ''' <summary>
    ''' Side, anzahlPflastersteine and ueberhoehungsneigungVerwenden go into the long collection
    ''' through longParams even though they are written inside the ParamsDouble block; DrawImplement
    ''' reads them with ParamsLong, so they must stay there.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetInputParametersImplement(corridorState)
        With corridorState
            Dim longParams As ParamLongCollection = .ParamsLong
            With .ParamsDouble
                longParams.Add("Side", seiteDefault)
                .Add("bordhoehe", bordhoeheDefault)
                .Add("radius", radiusDefault)
                .Add("auftrittshoehe", auftrittshoeheDefault)
                .Add("bordbreite", bordbreiteDefault)
                longParams.Add("anzahlPflastersteine", anzahlPflastersteineDefault)
                .Add("pflastersteinhoehe", pflastersteinhoeheDefault)
                .Add("muldentiefe", muldentiefeDefault)
                .Add("pflastersteinbreite", pflastersteinbreiteDefault)
                .Add("dickeUnterbeton", dickeUnterbetonDefault)
                .Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
                .Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
                .Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
                .Add("vorgabequerneigung", vorgabequerneigungDefault)
                longParams.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
            End With

            ' Registers string parameters in three groups: l1 to l10 are link codes, p1 to p11 are
            ' point codes, and s1 to s3 are shape names. Only l2 and l6 get a real code by
            ' default.
            With corridorState.ParamsString
                Dim i As Byte
                ' Index i maps to name i + 1, so Case 1 sets "l2" and Case 5 sets "l6";
                ' DrawImplement reads them back into l(1) and l(5) with the same zero-based
                ' mapping.
                For i = 0 To 9
                    Select Case i
                        Case 1
                            .Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")

                        Case 5
                            .Add("l" & (i + 1).ToString, "OK_Pflastermulde,Planung")

                        Case Else
                            .Add("l" & (i + 1).ToString, "NONE")
                    End Select
                Next i
                For i = 0 To 10
                    .Add("p" & (i + 1).ToString, "NONE")
                Next i
                .Add("s1", "Bordstein")
                .Add("s2", "Unterbeton")
                .Add("s3", "Pflastermulde")
            End With

        End With
    End Sub

    ''' <summary>
    ''' Marks gesamtbreite as an output so the computed width from DrawImplement is exposed rather
    ''' than edited.
    ''' </summary>
    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetOutputParametersImplement(corridorState)
        Dim param As IParam
        With corridorState
            With .ParamsDouble
                param = .Add("gesamtbreite", gesamtbreiteDefault)
                param.DisplayName = "2621"
                If Not param Is Nothing Then param.Access = ParamAccessType.Output
            End With
        End With
    End Sub

    ''' <summary>
    ''' Adds gesamtbreite once more, with the value 2 and the same display name as the output
    ''' registration.
    ''' </summary>
    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)
        With corridorState
            With .ParamsDouble
                With .Add("gesamtbreite", 2)
                    .DisplayName = "2621"
                End With
            End With
        End With
    End Sub

    ''' <summary>
    ''' Reads and corrects the inputs, then places points in three steps: the stone surface curve
    ''' with per-stone bottom points, a shift so the last stone bottom sits at offset 0, and then
    ''' the kerb and concrete points. Links, shapes and the width output follow, built from those
    ''' point slots.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)
        With corridorState
            Dim seite As Long
            ' Each read sits in its own Try, so one unreadable parameter falls back to its
            ' constant without affecting the others.
            Try
                seite = .ParamsLong.Value("Side")
            Catch
                seite = seiteDefault
            End Try
            ' znglb multiplies every horizontal step; Side 1 gives -1 and mirrors the section,
            ' while any other value, 0 included, keeps it on the positive side.
            Dim znglb As SByte = 1
            If seite = 1 Then znglb = -1 Else znglb = 1

            Dim bordhoehe As Double
            Try
                bordhoehe = .ParamsDouble.Value("bordhoehe")
            Catch
                bordhoehe = bordhoeheDefault
            End Try

            Dim radius As Double
            Try
                radius = .ParamsDouble.Value("radius")
            Catch
                radius = radiusDefault
            End Try

            Dim auftrittshoehe As Double
            Try
                auftrittshoehe = .ParamsDouble.Value("auftrittshoehe")
            Catch
                auftrittshoehe = auftrittshoeheDefault
            End Try

            Dim bordbreite As Double
            Try
                bordbreite = .ParamsDouble.Value("bordbreite")
            Catch
                bordbreite = bordbreiteDefault
            End Try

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

            Dim breiteRueckenstuetze As Double
            Try
                breiteRueckenstuetze = .ParamsDouble.Value("breiteRueckenstuetze")
            Catch
                breiteRueckenstuetze = breiteRueckenstuetzeDefault
            End Try

            Dim versatzRueckenstuetze As Double
            Try
                versatzRueckenstuetze = .ParamsDouble.Value("versatzRueckenstuetze")
            Catch
                versatzRueckenstuetze = versatzRueckenstuetzeDefault
            End Try

            Dim abtreppungRueckenstuetze As Double
            Try
                abtreppungRueckenstuetze = .ParamsDouble.Value("abtreppungRueckenstuetze")
            Catch
                abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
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

            ' The slope used from here on is whatever Utilities.GetSlope returns for this side,
            ' flag and corridor state, with the entered slope passed in; only point 3n+13 uses it.
            vorgabequerneigung = Utilities.GetSlope(seite, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)
            Dim l(9) As String
            Dim p(10) As String
            Dim i As Long
            ' The fallbacks here repeat the registered defaults, so a missing l2 or l6 still gets
            ' its code and any other index gets "NONE".
            For i = 0 To 9
                Try
                    l(i) = .ParamsString.Value("l" & (i + 1).ToString)
                Catch
                    Select Case i
                        Case 1
                            l(i) = "OK_Bordstein,Planung"

                        Case 5
                            l(i) = "OK_Pflastermulde,Planung"

                        Case Else
                            l(i) = "NONE"
                    End Select

                End Try
            Next i

            For i = 0 To 10
                Try
                    p(i) = .ParamsString.Value("p" & (i + 1).ToString)
                Catch
                    p(i) = "NONE"
                End Try
            Next i


            ' Corrections follow one pattern: zero becomes the default and a negative value
            ' becomes its absolute value. Later limits depend on earlier corrected values, so this
            ' order must be kept.
            If bordhoehe = 0 Then bordhoehe = bordhoeheDefault
            If bordhoehe < 0 Then bordhoehe = -bordhoehe

            If bordbreite = 0 Then bordbreite = bordbreiteDefault
            If bordbreite < 0 Then bordbreite = -bordbreite

            If radius = 0 Then radius = radiusDefault
            If radius < 0 Then radius = -radius
            ' The radius is kept 0.001 below both kerb width and kerb height; for example, radius
            ' 0.2 with width 0.15 and height 0.3 becomes 0.149.
            If radius >= bordbreite Then radius = bordbreite - 0.001
            If radius >= bordhoehe Then radius = bordhoehe - 0.001

            If auftrittshoehe = 0 Then auftrittshoehe = auftrittshoeheDefault
            If auftrittshoehe < 0 Then auftrittshoehe = -auftrittshoehe
            ' Keeps the step height no larger than the kerb height, so the kerb bottom is never
            ' above the paving level.
            If auftrittshoehe > bordhoehe Then auftrittshoehe = bordhoehe

            ' Negative counts flip first, so -3 becomes 3, while 0 and 1 become 5; afterwards
            ' every stone loop runs at least twice.
            If anzahlPflastersteine < 0 Then anzahlPflastersteine = -anzahlPflastersteine
            If anzahlPflastersteine < 2 Then anzahlPflastersteine = anzahlPflastersteineDefault

            If pflastersteinhoehe = 0 Then pflastersteinhoehe = pflastersteinhoeheDefault
            If pflastersteinhoehe < 0 Then pflastersteinhoehe = -pflastersteinhoehe

            ' Zero is kept here on purpose: a zero depth selects the straight-line layout below.
            If muldentiefe < 0 Then muldentiefe = -muldentiefe

            If pflastersteinbreite = 0 Then pflastersteinbreite = pflastersteinbreiteDefault
            If pflastersteinbreite < 0 Then pflastersteinbreite = -pflastersteinbreite

            If dickeUnterbeton = 0 Then dickeUnterbeton = dickeUnterbetonDefault
            If dickeUnterbeton < 0 Then dickeUnterbeton = -dickeUnterbeton

            If breiteRueckenstuetze = 0 Then breiteRueckenstuetze = breiteRueckenstuetzeDefault
            If breiteRueckenstuetze < 0 Then breiteRueckenstuetze = -breiteRueckenstuetze

            If versatzRueckenstuetze = 0 Then versatzRueckenstuetze = versatzRueckenstuetzeDefault
            If versatzRueckenstuetze < 0 Then versatzRueckenstuetze = -versatzRueckenstuetze
            ' The back-support offset stays below the kerb height, and the following step stays
            ' below what is left, so points 3n+14 and 3n+15 lie within the kerb's height.
            If versatzRueckenstuetze >= bordhoehe Then versatzRueckenstuetze = bordhoehe - 0.001

            If abtreppungRueckenstuetze = 0 Then abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
            If abtreppungRueckenstuetze < 0 Then abtreppungRueckenstuetze = -abtreppungRueckenstuetze
            If abtreppungRueckenstuetze >= (bordhoehe - versatzRueckenstuetze) Then abtreppungRueckenstuetze = bordhoehe - versatzRueckenstuetze - 0.001
            Dim offsetRundungsmittelpunkt As Double

            Dim pointsCol As PointCollection = .Points
            ' Point 0 starts at the far edge of the stone row, n stone widths out on the chosen
            ' side, and the row is then built back toward the origin.
            Dim offsetStart As Double = znglb * anzahlPflastersteine * pflastersteinbreite
            Dim elevationStart As Double = 0

            ' Slots: 0..n hold surface points, n+1..3n hold the stone bottom points, 3n+1..3n+9
            ' hold the kerb, and 3n+10..3n+15 hold the concrete bed and back support.
            Dim points(3 * anzahlPflastersteine + 15) As Point

            ' First bisection guess: half the straight row width, for example 5 × 0.1 / 2 = 0.25.
            Dim radiusBogenParabel As Double = anzahlPflastersteine * pflastersteinbreite / 2
            Dim winkelBogenParabel As Double

            ' Flat trough: with defaults, offsets 0.5, 0.4, …, 0.0, all at elevation 0.
            If muldentiefe = 0 Then
                Dim dx As Double = pflastersteinbreite

                Dim i1 As Long
                For i1 = 0 To anzahlPflastersteine
                    points(i1) = pointsCol.Add(offsetStart, elevationStart, "")
                    offsetStart -= znglb * dx
                Next i1

            Else
                ' Bisection on the chord width r of a circular trough, searched between 0 and the
                ' straight row width n·b. Each of the 20 passes halves the gap between the current
                ' guess and one of the bounds.
                Dim radiusBogenParabelMax As Double = anzahlPflastersteine * pflastersteinbreite
                Dim radiusBogenParabelMin As Double = 0
                Dim iteration As Byte
                For iteration = 1 To 20
                    ' The test compares two diameters: b / sin(α/2n), which n equal chords of
                    ' length b need, and r²/(4t) + t, the diameter of an arc with chord r and
                    ' depth t; atan(2t/r) is a quarter of the arc's central angle α. With defaults
                    ' at r = 0.5, the test gives about −0.019, so r moves down.
                    If -radiusBogenParabel ^ 2 / (4 * muldentiefe) - muldentiefe + pflastersteinbreite / Math.Sin(2 / anzahlPflastersteine * Math.Atan(2 * muldentiefe / radiusBogenParabel)) > 0 Then
                        radiusBogenParabelMin = radiusBogenParabel
                        radiusBogenParabel = (radiusBogenParabelMax + radiusBogenParabel) / 2
                    Else
                        radiusBogenParabelMax = radiusBogenParabel
                        radiusBogenParabel = (radiusBogenParabelMin + radiusBogenParabel) / 2
                    End If
                Next iteration
                ' The arc has its ends at elevation 0 and its lowest point at −t, so its centre
                ' lies R − t above the chord, where R = r²/(8t) + t/2. For r = 0.5 and t = 0.03
                ' this gives h ≈ 1.027.
                Dim hoeheBogenparabelRadius As Double = (radiusBogenParabel * 0.5) ^ 2 / (2 * muldentiefe) - muldentiefe / 2
                ' h is non-negative exactly when r ≥ 2t, that is, when the trough is no deeper
                ' than half its chord; deeper troughs use the parabola branch.
                If hoeheBogenparabelRadius >= 0 Then
                    Dim xMittelpunktBogen As Double = radiusBogenParabel * 0.5
                    Dim radiusBogen As Double = hoeheBogenparabelRadius + muldentiefe
                    ' This is the start angle, measured below the horizontal from the centre, at
                    ' which the arc meets the chord end at offset r; for example, acos(0.25 /
                    ' 1.057) ≈ 1.332 rad.
                    winkelBogenParabel = Math.Acos(radiusBogenParabel * 0.5 / radiusBogen)
                    ' The sweep runs from the start angle to π minus it, symmetric about straight
                    ' down, split into n equal steps; the last point lands at offset 0, elevation
                    ' 0.
                    Dim winkelErhöhung As Double = 2 * (Math.PI / 2 - winkelBogenParabel) / anzahlPflastersteine
                    offsetStart = znglb * radiusBogenParabel
                    points(0) = pointsCol.Add(offsetStart, elevationStart, "")
                    Dim i1 As Long
                    For i1 = 1 To anzahlPflastersteine
                        winkelBogenParabel += winkelErhöhung
                        ' At the start angle, cos·R equals r/2, so point 0 sits at offset r, and
                        ' at π/2 the point reaches the bottom, elevation h − R = −t.
                        offsetStart = znglb * (xMittelpunktBogen + Math.Cos(winkelBogenParabel) * radiusBogen)
                        elevationStart = hoeheBogenparabelRadius - Math.Sin(winkelBogenParabel) * radiusBogen
                        points(i1) = pointsCol.Add(offsetStart, elevationStart, "")
                    Next i1
                Else
                    ' Berechnung aus Parabelhöhe über 2 Punkte

                    Dim dx As Double = pflastersteinbreite
                    Dim i1 As Long
                    For i1 = 0 To anzahlPflastersteine
                        points(i1) = pointsCol.Add(offsetStart, elevationStart, "")
                        offsetStart -= znglb * dx
                        elevationStart = 4 * muldentiefe / (anzahlPflastersteine * pflastersteinbreite) ^ 2 * (offsetStart - znglb * (anzahlPflastersteine * pflastersteinbreite) / 2) ^ 2 - muldentiefe
                    Next i1
                End If


            End If

            ' Each stone gets its own two bottom corners, offset by pflastersteinhoehe at right
            ' angles to that stone's top chord, so adjacent stones share top points but not bottom
            ' ones.
            For i = 1 To anzahlPflastersteine
                Dim signLeft As Double = (points(i).Offset - points(i - 1).Offset) * znglb
                Dim signUp As Double = (points(i - 1).Elevation - points(i).Elevation) * znglb
                ' The vector (signUp, signLeft) is the chord rotated toward the underside on
                ' either side. For example, in a flat row from 0.5 to 0.4 with height 0.1, the
                ' bottom corners are (0.5, −0.1) and (0.4, −0.1).
                offsetStart = points(i - 1).Offset + pflastersteinhoehe / Math.Sqrt(signUp ^ 2 + signLeft ^ 2) * signUp
                elevationStart = points(i - 1).Elevation + pflastersteinhoehe / Math.Sqrt(signUp ^ 2 + signLeft ^ 2) * signLeft

                ' Stone i's bottom corners go to slots 2i+n−1 (under point i−1) and 2i+n (under
                ' point i), so stone 1 uses n+1 and n+2 and stone n ends at 3n.
                points(2 * i + anzahlPflastersteine - 1) = pointsCol.Add(offsetStart, elevationStart, "")
                offsetStart = points(i).Offset + pflastersteinhoehe / Math.Sqrt(signUp ^ 2 + signLeft ^ 2) * signUp
                elevationStart = points(i).Elevation + pflastersteinhoehe / Math.Sqrt(signUp ^ 2 + signLeft ^ 2) * signLeft

                points(2 * i + anzahlPflastersteine) = pointsCol.Add(offsetStart, elevationStart, "")
            Next i

            ' This shifts all stone points so that the bottom corner under the last surface point,
            ' slot 3n, lands at offset 0. Slot 3n must come last in the loop, because every
            ' earlier slot subtracts its offset before it is zeroed.
            For i = 0 To 3 * anzahlPflastersteine
                points(i).Offset = points(i).Offset - points(3 * anzahlPflastersteine).Offset
            Next i

            ' The kerb face is at the outer bottom corner of the first stone, and the rounding
            ' centre lies one radius further out, on the chosen side.
            offsetRundungsmittelpunkt = points(anzahlPflastersteine + 1).Offset + znglb * radius
            offsetStart = points(anzahlPflastersteine + 1).Offset
            elevationStart = auftrittshoehe - radius

            ' This is the foot of the rounding, at elevation auftrittshoehe − radius; with
            ' defaults, 0.03 − 0.03 = 0.
            points(3 * anzahlPflastersteine + 1) = pointsCol.Add(offsetStart, elevationStart, "")
            Utilities.AddCodeToPoint(pointsCol, points(3 * anzahlPflastersteine + 1).Index, p(1))
            ' Angles 9π/10 down to 6π/10, in steps of 18°, fill slots 3n+2 to 3n+5 via 3n+11−i.
            ' Slot 3n+1 is the angle π and slot 3n+6 is π/2, so the curve has five segments.
            For i = 9 To 6 Step -1
                offsetStart = offsetRundungsmittelpunkt + znglb * Math.Cos(i * Math.PI / 10.0) * radius
                elevationStart = auftrittshoehe - radius + Math.Sin(i * Math.PI / 10.0) * radius

                points(3 * anzahlPflastersteine + 11 - i) = pointsCol.Add(offsetStart, elevationStart, "")

            Next i
            offsetStart = offsetRundungsmittelpunkt
            elevationStart = auftrittshoehe

            ' The top of the rounding lies directly over the centre, at full step height.
            points(3 * anzahlPflastersteine + 6) = pointsCol.Add(offsetStart, elevationStart, "")
            Utilities.AddCodeToPoint(pointsCol, points(3 * anzahlPflastersteine + 6).Index, p(0))
            ' The back top corner is one kerb width from the face. Subtracting bordhoehe then
            ' gives the kerb bottom, for example 0.03 − 0.3 = −0.27.
            offsetStart = points(anzahlPflastersteine + 1).Offset + znglb * bordbreite
            points(3 * anzahlPflastersteine + 7) = pointsCol.Add(offsetStart, elevationStart, "")
            elevationStart = elevationStart - bordhoehe

            points(3 * anzahlPflastersteine + 8) = pointsCol.Add(offsetStart, elevationStart, "")
            offsetStart = points(anzahlPflastersteine + 1).Offset
            points(3 * anzahlPflastersteine + 9) = pointsCol.Add(offsetStart, elevationStart, "")
            For i = 0 To 2
                Utilities.AddCodeToPoint(pointsCol, points(3 * anzahlPflastersteine + 7 + i).Index, p(4 - i))
            Next i

            ' This is where the concrete bed starts: directly under the kerb face at elevation 0,
            ' then at the origin at elevation 0.
            elevationStart = 0
            points(3 * anzahlPflastersteine + 10) = pointsCol.Add(offsetStart, elevationStart, "")

            offsetStart = 0
            points(3 * anzahlPflastersteine + 11) = pointsCol.Add(offsetStart, elevationStart, "")

            ' With defaults, the bed bottom is 0.03 − 0.3 − 0.2 = −0.47, which is one concrete
            ' thickness below the kerb bottom.
            elevationStart = auftrittshoehe - bordhoehe - dickeUnterbeton

            points(3 * anzahlPflastersteine + 12) = pointsCol.Add(offsetStart, elevationStart, "")
            offsetStart = points(3 * anzahlPflastersteine + 7).Offset + znglb * breiteRueckenstuetze
            ' The back support sits one breiteRueckenstuetze beyond the kerb back, at 0.65 + 0.1 =
            ' 0.75 for defaults. Its bottom drops by slope × |offset|, giving −0.47 − 0.025 × 0.75
            ' ≈ −0.489.
            elevationStart = elevationStart + vorgabequerneigung * Math.Abs(offsetStart)

            points(3 * anzahlPflastersteine + 13) = pointsCol.Add(offsetStart, elevationStart, "")

            ' The back support rises to auftrittshoehe − versatz − abtreppung (−0.11 with
            ' defaults), then steps in to the kerb back at auftrittshoehe − versatz (−0.08).
            elevationStart = auftrittshoehe - versatzRueckenstuetze - abtreppungRueckenstuetze
            points(3 * anzahlPflastersteine + 14) = pointsCol.Add(offsetStart, elevationStart, "")
            offsetStart = points(3 * anzahlPflastersteine + 7).Offset
            elevationStart = auftrittshoehe - versatzRueckenstuetze
            points(3 * anzahlPflastersteine + 15) = pointsCol.Add(offsetStart, elevationStart, "")

            ' Codes p6 to p11 go to the six concrete and back-support points, slots 3n+10 to
            ' 3n+15, in order.
            For i = 0 To 5
                Utilities.AddCodeToPoint(pointsCol, points(3 * anzahlPflastersteine + 10 + i).Index, p(5 + i))
            Next i


            ' The width is the absolute offset of point 3n+1, the kerb face, measured from the
            ' origin set by the shift above. It is written back as output on every draw.
            Dim gesamtbreite As Double = Math.Abs(points(3 * anzahlPflastersteine + 1).Offset)
            ' The width is added with this draw's value and marked as output again here, so it
            ' reflects the current inputs.
            Dim paramGesamtbreite As ParamDouble = .ParamsDouble.Add("gesamtbreite", gesamtbreite)
            If Not paramGesamtbreite Is Nothing Then
                paramGesamtbreite.Access = ParamAccessType.Output
                paramGesamtbreite.DisplayName = "2621"
            End If
            Dim linksCol As LinkCollection = .Links
            Dim pointsTemp(1) As Point
            ' Links 0..n−1 are stone tops, n..2n−1 are stone bottoms, and 2n..4n−1 are stone
            ' sides. Links 4n..4n+8 outline the kerb and 4n+9..4n+16 outline the concrete.
            Dim links(4 * anzahlPflastersteine + 16) As Link

            ' The four links per stone form the closed loop top → right side → bottom → left side.
            ' Only the top gets code l6.
            For i = 1 To anzahlPflastersteine
                pointsTemp(0) = points(i - 1)
                pointsTemp(1) = points(i)
                links(i - 1) = linksCol.Add(pointsTemp, "")
                Utilities.AddCodeToLink(linksCol, links(i - 1).Index, l(5))

                pointsTemp(0) = points(i)
                pointsTemp(1) = points(2 * i + anzahlPflastersteine)
                links(2 * i + 2 * anzahlPflastersteine - 1) = linksCol.Add(pointsTemp, "")

                pointsTemp(0) = points(2 * i + anzahlPflastersteine)
                pointsTemp(1) = points(2 * i + anzahlPflastersteine - 1)
                links(i - 1 + anzahlPflastersteine) = linksCol.Add(pointsTemp, "")

                pointsTemp(0) = points(2 * i + anzahlPflastersteine - 1)
                pointsTemp(1) = points(i - 1)
                links(2 * i + 2 * anzahlPflastersteine - 2) = linksCol.Add(pointsTemp, "")

            Next i
            ' The kerb outline runs from the bottom front up the face (l3), around the rounding
            ' (l2 for all five segments), across the top (l1), down the back (l5) and along the
            ' bottom (l4), and it closes at slot 3n+9.
            pointsTemp(0) = points(3 * anzahlPflastersteine + 9)
            pointsTemp(1) = points(3 * anzahlPflastersteine + 1)
            links(4 * anzahlPflastersteine) = linksCol.Add(pointsTemp, "")
            Utilities.AddCodeToLink(linksCol, links(4 * anzahlPflastersteine).Index, l(2))

            For i = 1 To 5
                pointsTemp(0) = points(3 * anzahlPflastersteine + i)
                pointsTemp(1) = points(3 * anzahlPflastersteine + i + 1)
                links(4 * anzahlPflastersteine + i) = linksCol.Add(pointsTemp, "")
                Utilities.AddCodeToLink(linksCol, links(4 * anzahlPflastersteine + i).Index, l(1))
            Next i

            pointsTemp(0) = points(3 * anzahlPflastersteine + 6)
            pointsTemp(1) = points(3 * anzahlPflastersteine + 7)
            links(4 * anzahlPflastersteine + 6) = linksCol.Add(pointsTemp, "")
            Utilities.AddCodeToLink(linksCol, links(4 * anzahlPflastersteine + 6).Index, l(0))

            pointsTemp(0) = points(3 * anzahlPflastersteine + 7)
            pointsTemp(1) = points(3 * anzahlPflastersteine + 8)
            links(4 * anzahlPflastersteine + 7) = linksCol.Add(pointsTemp, "")
            pointsTemp(0) = points(3 * anzahlPflastersteine + 8)
            pointsTemp(1) = points(3 * anzahlPflastersteine + 9)
            links(4 * anzahlPflastersteine + 8) = linksCol.Add(pointsTemp, "")
            For i = 0 To 1
                Utilities.AddCodeToLink(linksCol, links(4 * anzahlPflastersteine + 7 + i).Index, l(4 - i))
            Next i


            ' The bed links run from the kerb bottom up to the face at elevation 0 and across to
            ' the first stone's top point. That second link also gets l6.
            pointsTemp(0) = points(3 * anzahlPflastersteine + 9)
            pointsTemp(1) = points(3 * anzahlPflastersteine + 10)
            links(4 * anzahlPflastersteine + 9) = linksCol.Add(pointsTemp, "")

            pointsTemp(0) = points(3 * anzahlPflastersteine + 10)
            pointsTemp(1) = points(0)
            links(4 * anzahlPflastersteine + 10) = linksCol.Add(pointsTemp, "")
            Utilities.AddCodeToLink(linksCol, links(4 * anzahlPflastersteine + 10).Index, l(5))

            ' This joins the last stone's top point to the origin point at elevation 0; in the
            ' flat case both lie at (0, 0).
            pointsTemp(0) = points(anzahlPflastersteine)
            pointsTemp(1) = points(3 * anzahlPflastersteine + 11)
            links(4 * anzahlPflastersteine + 11) = linksCol.Add(pointsTemp, "")

            For i = 1 To 4
                pointsTemp(0) = points(3 * anzahlPflastersteine + 10 + i)
                pointsTemp(1) = points(3 * anzahlPflastersteine + 11 + i)
                links(4 * anzahlPflastersteine + 11 + i) = linksCol.Add(pointsTemp, "")
            Next i

            ' Codes l6 to l10 go to links 4n+11 to 4n+15, from the origin link through the
            ' back-support step. Link 4n+16, down the kerb back, gets no code.
            For i = 0 To 4
                Utilities.AddCodeToLink(linksCol, links(4 * anzahlPflastersteine + 11 + i).Index, l(5 + i))
            Next i

            pointsTemp(0) = points(3 * anzahlPflastersteine + 15)
            pointsTemp(1) = points(3 * anzahlPflastersteine + 8)
            links(4 * anzahlPflastersteine + 16) = linksCol.Add(pointsTemp, "")

            With corridorState.Shapes
                Dim linksTemp(3) As Link
                ' Each stone becomes a shape named by s3, from its four links; the name is read
                ' with no fallback.
                For i = 1 To anzahlPflastersteine
                    linksTemp(0) = links(i - 1)
                    linksTemp(1) = links(2 * i + 2 * anzahlPflastersteine - 1)
                    linksTemp(2) = links(i - 1 + anzahlPflastersteine)
                    linksTemp(3) = links(2 * i + 2 * anzahlPflastersteine - 2)
                    .Add(linksTemp, corridorState.ParamsString.Value("s3"))
                Next i

                ' The kerb shape uses the nine consecutive links 4n to 4n+8, which form the closed
                ' outline above.
                Dim links4(8) As Link
                For i = 0 To 8
                    links4(i) = links(4 * anzahlPflastersteine + i)
                Next i
                .Add(links4, corridorState.ParamsString.Value("s1"))

                ' The concrete outline has 3n+9 links. It starts with the kerb bottom, the riser
                ' and the link to point 0, follows each stone's left side, bottom and right side
                ' beneath the row, and ends with the six links from the origin around the back
                ' support to the kerb bottom.
                Dim links3(3 * anzahlPflastersteine + 8) As Link

                For i = 0 To 2
                    links3(i) = links(4 * anzahlPflastersteine + 8 + i)
                Next i
                For i = 1 To anzahlPflastersteine
                    links3(3 * i) = links(2 * i + 2 * (anzahlPflastersteine - 1))
                    links3(3 * i + 1) = links(i - 1 + anzahlPflastersteine)
                    links3(3 * i + 2) = links(2 * i + 2 * anzahlPflastersteine - 1)
                Next i
                For i = 1 To 6
                    links3(3 * anzahlPflastersteine + i + 2) = links(4 * anzahlPflastersteine + i + 10)
                Next i
                .Add(links3, corridorState.ParamsString.Value("s2"))
            End With

            ' After drawing, this registers every input and string parameter again under the same
            ' names and default values used in GetInputParametersImplement.
            Dim longParams As ParamLongCollection = .ParamsLong
            With .ParamsDouble
                longParams.Add("Side", seiteDefault)
                .Add("bordhoehe", bordhoeheDefault)
                .Add("radius", radiusDefault)
                .Add("auftrittshoehe", auftrittshoeheDefault)
                .Add("bordbreite", bordbreiteDefault)
                longParams.Add("anzahlPflastersteine", anzahlPflastersteineDefault)
                .Add("pflastersteinhoehe", pflastersteinhoeheDefault)
                .Add("muldentiefe", muldentiefeDefault)
                .Add("pflastersteinbreite", pflastersteinbreiteDefault)
                .Add("dickeUnterbeton", dickeUnterbetonDefault)
                .Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
                .Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
                .Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
                .Add("vorgabequerneigung", vorgabequerneigungDefault)
                longParams.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
            End With

            With corridorState.ParamsString
                For i = 0 To 9
                    Select Case i
                        Case 1
                            .Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")

                        Case 5
                            .Add("l" & (i + 1).ToString, "OK_Pflastermulde,Planung")

                        Case Else
                            .Add("l" & (i + 1).ToString, "NONE")
                    End Select
                Next i
                For i = 0 To 10
                    .Add("p" & (i + 1).ToString, "NONE")
                Next i
                .Add("s1", "Bordstein")
                .Add("s2", "Unterbeton")
                .Add("s3", "Pflastermulde")
            End With
        End With
    End Sub

End Class
