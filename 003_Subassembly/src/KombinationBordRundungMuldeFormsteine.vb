' Builds a corridor cross-section: a row of paving stones whose middle tops sit lower than their
' outer tops, a block with a rounded top edge beyond them, and a base layer under both that ends
' in a stepped back support. GetInputParametersImplement registers the long, double and string
' parameters with their defaults. DrawImplement reads those parameters back, falling back to the
' defaults, and normalises them. It then adds points, then links between those points, then closed
' shapes made of those links, and each stage indexes the array filled by the stage before. Every x
' value is multiplied by a sign taken from Side, and point and link codes come from the string
' parameters p1 to p13 and l1 to l13.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil
Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.DatabaseServices

Public Class KombinationBordRundungMuldeFormsteine

    Inherits SATemplate

    ''' <summary>
    ''' Fallback values, used as the registered defaults and whenever a value cannot be read or is
    ''' zero; lengths share the drawing's units, while vorgabequerneigung is a slope (rise per
    ''' horizontal run).
    ''' </summary>
    Const seiteDefault As Integer = 0
    Const bordhoeheDefault As Double = 0.3
    Const radiusDefault As Double = 0.03
    Const auftrittshoeheDefault As Double = 0.03
    Const bordbreiteDefault As Double = 0.15
    Const anzahlPflastersteineDefault As Integer = 3
    Const steinhoeheMittigDefault As Double = 0.1
    Const steinhoeheAussenDefault As Double = 0.12
    Const steinbreiteAussenDefault As Double = 0.1
    Const steinbreiteInnenDefault As Double = 0.1
    Const dickeUnterbetonDefault As Double = 0.2
    Const breiteRueckenstuetzeDefault As Double = 0.1
    Const versatzRueckenstuetzeDefault As Double = 0.11
    Const abtreppungRueckenstuetzeDefault As Double = 0.03
    ''' <summary>
    ''' Passed to Utilities.GetSlope as the fallback slope; if that slope is used, -0.025 over a run
    ''' of 0.55 lowers the base's far bottom corner by 0.01375.
    ''' </summary>
    Const vorgabequerneigungDefault As Double = -0.025
    Const ueberhoehungsneigungVerwendenDefault As Integer = 0

    ''' <summary>
    ''' Registers the inputs after the base class's own: Side, the stone count and the slope flag as
    ''' longs, thirteen dimensions as doubles, and 26 code strings plus three shape style names as
    ''' strings.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)

        MyBase.GetInputParametersImplement(corridorState)

        With corridorState

            With .ParamsLong

                .Add("Side", seiteDefault)
                .Add("anzahlPflastersteine", anzahlPflastersteineDefault)
                .Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

            End With

            With .ParamsDouble

                .Add("bordhoehe", bordhoeheDefault)
                .Add("radius", radiusDefault)
                .Add("auftrittshoehe", auftrittshoeheDefault)
                .Add("bordbreite", bordbreiteDefault)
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

            With .ParamsString

                ' Loop index k registers l(k+1) and p(k+1), so the names run 1 to 13 while
                ' DrawImplement's arrays run 0 to 12; only l2 and l6 get a default other than
                ' NONE.
                For linkekodierung As Byte = 0 To 12

                    Select Case linkekodierung

                        Case 1
                            .Add("l" & (linkekodierung + 1).ToString(), "OK_Bordstein,Planung")
                        Case 5
                            .Add("l" & (linkekodierung + 1).ToString(), "OK_Pflastermulde,Planung")
                        Case Else
                            .Add("l" & (linkekodierung + 1).ToString(), "NONE")
                    End Select

                    .Add("p" & (linkekodierung + 1).ToString(), "NONE")

                Next

                .Add("s1", "Bordstein")
                .Add("s2", "Unterbeton")
                .Add("s3", "Pflastermulde")

            End With

        End With

    End Sub

    ''' <summary>
    ''' Builds points, links and shapes in that order, keeping each in a local array with a fixed
    ''' index layout that the later stages address directly; inserting or reordering a point or link
    ''' means updating every index expression that follows.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)

        With corridorState

            Dim paramsLong As ParamLongCollection = .ParamsLong
            Dim paramsDouble As ParamDoubleCollection = .ParamsDouble
            Dim paramsString As ParamStringCollection = .ParamsString

            'Zuweisung von Richtlinienstandardwerten, falls kein Wert festgelegt wurde:
            Dim seite As Long
            ' Each value is read in its own Try block, so a value that cannot be read falls back
            ' to its own default without affecting the others.
            Try
                seite = paramsLong.Value("Side")
            Catch ex As System.Exception
                seite = seiteDefault
            End Try

            ' Side = 1 negates every x coordinate and mirrors the section; any other value,
            ' including the fallback 0, keeps it on the positive side.
            Dim vorzeichen As SByte = 1
            If seite = 1 Then
                vorzeichen = -1
            Else
                vorzeichen = 1
            End If

            Dim bordhoehe As Double
            Try
                bordhoehe = paramsDouble.Value("bordhoehe")
            Catch ex As System.Exception
                bordhoehe = bordhoeheDefault
            End Try

            Dim radius As Double
            Try
                radius = paramsDouble.Value("radius")
            Catch ex As System.Exception
                radius = radiusDefault
            End Try

            Dim auftrittshoehe As Double
            Try
                auftrittshoehe = paramsDouble.Value("auftrittshoehe")
            Catch ex As System.Exception
                auftrittshoehe = auftrittshoeheDefault
            End Try

            Dim bordbreite As Double
            Try
                bordbreite = paramsDouble.Value("bordbreite")
            Catch ex As System.Exception
                bordbreite = bordbreiteDefault
            End Try

            Dim anzahlPflastersteine As Long
            Try
                anzahlPflastersteine = paramsLong.Value("anzahlPflastersteine")
            Catch ex As System.Exception
                anzahlPflastersteine = anzahlPflastersteineDefault
            End Try

            Dim steinhoeheMittig As Double
            Try
                steinhoeheMittig = paramsDouble.Value("steinhoeheMittig")
            Catch ex As System.Exception
                steinhoeheMittig = steinhoeheMittigDefault
            End Try

            Dim steinhoeheAussen As Double
            Try
                steinhoeheAussen = paramsDouble.Value("steinhoeheAussen")
            Catch ex As System.Exception
                steinhoeheAussen = steinhoeheAussenDefault
            End Try

            Dim steinbreiteAussen As Double
            Try
                steinbreiteAussen = paramsDouble.Value("steinbreiteAussen")
            Catch ex As System.Exception
                steinbreiteAussen = steinbreiteAussenDefault
            End Try

            Dim steinbreiteInnen As Double
            Try
                steinbreiteInnen = paramsDouble.Value("steinbreiteInnen")
            Catch ex As System.Exception
                steinbreiteInnen = steinbreiteInnenDefault
            End Try

            Dim dickeUnterbeton As Double
            Try
                dickeUnterbeton = paramsDouble.Value("dickeUnterbeton")
            Catch ex As System.Exception
                dickeUnterbeton = dickeUnterbetonDefault
            End Try

            Dim breiteRueckenstuetze As Double
            Try
                breiteRueckenstuetze = paramsDouble.Value("breiteRueckenstuetze")
            Catch ex As System.Exception
                breiteRueckenstuetze = breiteRueckenstuetzeDefault
            End Try

            Dim versatzRueckenstuetze As Double
            Try
                versatzRueckenstuetze = paramsDouble.Value("versatzRueckenstuetze")
            Catch ex As System.Exception
                versatzRueckenstuetze = versatzRueckenstuetzeDefault
            End Try

            Dim abtreppungRueckenstuetze As Double
            Try
                abtreppungRueckenstuetze = paramsDouble.Value("abtreppungRueckenstuetze")
            Catch ex As System.Exception
                abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
            End Try

            Dim vorgabequerneigung As Double
            Try
                vorgabequerneigung = paramsDouble.Value("vorgabequerneigung")
            Catch ex As System.Exception
                vorgabequerneigung = vorgabequerneigungDefault
            End Try

            Dim ueberhoehungsneigungVerwenden As Long
            Try
                ueberhoehungsneigungVerwenden = paramsLong.Value("ueberhoehungsneigungVerwenden")
            Catch ex As System.Exception
                ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
            End Try

            ' Slope for the base's bottom edge under the back support, taken from
            ' Utilities.GetSlope using the side, the ueberhoehungsneigungVerwenden flag and
            ' vorgabequerneigung; it is applied only to point 2n+12.
            Dim querneigung As Double = Utilities.GetSlope(seite, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)

            ' Index k holds parameter l(k+1) or p(k+1); for example linkecodierung(5) is l6, the
            ' code given to every stone top.
            Dim linkecodierung(12) As String
            Dim pointcodierung(12) As String

            For kodierungsbyte As Byte = 0 To 12

                Try

                    linkecodierung(kodierungsbyte) = paramsString.Value("l" & (kodierungsbyte + 1).ToString())

                Catch ex As System.Exception

                    ' Same defaults as registered, so an unreadable l2 or l6 still leaves the
                    ' rounded edge and the stone tops coded.
                    Select Case kodierungsbyte

                        Case 1
                            linkecodierung(kodierungsbyte) = "OK_Bordstein,Planung"
                        Case 5
                            linkecodierung(kodierungsbyte) = "OK_Pflastermulde,Planung"
                        Case Else
                            linkecodierung(kodierungsbyte) = "NONE"
                    End Select

                End Try

                Try

                    pointcodierung(kodierungsbyte) = paramsString.Value("p" & (kodierungsbyte + 1).ToString())

                Catch ex As System.Exception

                    ' Point codes have no special defaults; any unreadable p parameter becomes
                    ' NONE.
                    pointcodierung(kodierungsbyte) = "NONE"
                End Try

            Next

            'Parametervariablen auf Plausibilität überprüfen:
            If bordhoehe = 0 Then bordhoehe = bordhoeheDefault
            ' Each length follows one rule: zero falls back to its default and a negative value is
            ' made positive, so every length used below is greater than zero; for example
            ' bordhoehe -0.25 becomes 0.25.
            If bordhoehe < 0 Then bordhoehe = -bordhoehe
            If bordbreite = 0 Then bordbreite = bordbreiteDefault
            If bordbreite < 0 Then bordbreite = -bordbreite
            If radius = 0 Then radius = radiusDefault
            If radius < 0 Then radius = -radius
            ' The radius is checked only after bordbreite and bordhoehe are positive, then held
            ' 0.001 below both so the arc fits inside the block; for example radius 0.2 with
            ' bordbreite 0.15 becomes 0.149.
            If radius >= bordbreite Then radius = bordbreite - 0.001
            If radius >= bordhoehe Then radius = bordhoehe - 0.001
            If auftrittshoehe = 0 Then auftrittshoehe = auftrittshoeheDefault
            If auftrittshoehe < 0 Then auftrittshoehe = -auftrittshoehe
            ' The block's top lies at auftrittshoehe and its bottom at auftrittshoehe - bordhoehe,
            ' so this cap keeps that bottom at or below the stones' outer tops at y = 0.
            If auftrittshoehe > bordhoehe Then auftrittshoehe = bordhoehe
            If anzahlPflastersteine < 0 Then anzahlPflastersteine = -anzahlPflastersteine
            ' At least three stones, so there are always two outer stones and one or more inner
            ' ones; the point and link arrays are sized from this value after it is settled.
            If anzahlPflastersteine < 3 Then anzahlPflastersteine = 3
            If steinhoeheMittig = 0 Then steinhoeheMittig = steinhoeheMittigDefault
            If steinhoeheMittig < 0 Then steinhoeheMittig = -steinhoeheMittig
            If steinhoeheAussen = 0 Then steinhoeheAussen = steinhoeheAussenDefault
            If steinhoeheAussen < 0 Then steinhoeheAussen = -steinhoeheAussen
            ' Keeps the inner stone tops, at -steinhoeheAussen + steinhoeheMittig, at or below the
            ' outer tops at 0; the defaults 0.12 and 0.10 put them at -0.02, a shallow dip.
            If steinhoeheAussen < steinhoeheMittig Then steinhoeheAussen = steinhoeheMittig
            If steinbreiteAussen = 0 Then steinbreiteAussen = steinbreiteAussenDefault
            If steinbreiteAussen < 0 Then steinbreiteAussen = -steinbreiteAussen
            If steinbreiteInnen = 0 Then steinbreiteInnen = steinbreiteInnenDefault
            If steinbreiteInnen < 0 Then steinbreiteInnen = -steinbreiteInnen
            If dickeUnterbeton = 0 Then dickeUnterbeton = dickeUnterbetonDefault
            If dickeUnterbeton < 0 Then dickeUnterbeton = -dickeUnterbeton
            If breiteRueckenstuetze = 0 Then breiteRueckenstuetze = breiteRueckenstuetzeDefault
            If breiteRueckenstuetze < 0 Then breiteRueckenstuetze = -breiteRueckenstuetze
            If versatzRueckenstuetze = 0 Then versatzRueckenstuetze = versatzRueckenstuetzeDefault
            If versatzRueckenstuetze < 0 Then versatzRueckenstuetze = -versatzRueckenstuetze
            ' Both values are measured down from the block's top; these caps keep the lowest step,
            ' at auftrittshoehe - versatz - abtreppung, above the block's bottom at auftrittshoehe
            ' - bordhoehe. With bordhoehe 0.3 and versatz 0.11, abtreppung is held below 0.19.
            If versatzRueckenstuetze >= bordhoehe Then versatzRueckenstuetze = bordhoehe - 0.001
            If abtreppungRueckenstuetze = 0 Then abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
            If abtreppungRueckenstuetze < 0 Then abtreppungRueckenstuetze = -abtreppungRueckenstuetze
            If abtreppungRueckenstuetze >= bordhoehe - versatzRueckenstuetze Then abtreppungRueckenstuetze = bordhoehe - versatzRueckenstuetze - 0.001


            'Punkte erzeugen:

            Dim punkte As PointCollection = .Points

            'auf dem Gehsteig:
            Dim p0X As Double = 0
            Dim p0Y As Double = 0
            Dim y1 As Double = -steinhoeheAussen
            ' Holds 2n + 15 points for n stones: 0 to 2n+1 are stone corners, 2n+2 to 2n+7 the
            ' rounded edge, 2n+8 to 2n+10 the block's other corners, 2n+11 the base's bottom at x
            ' = 0, and 2n+12 to 2n+14 the back support.
            Dim pnktListeVorUnterbeton(2 * anzahlPflastersteine + 14) As Autodesk.Civil.DatabaseServices.Point

            ' Points 0 and 1 form the first stone's edge at x = 0, from the top at y = 0 down to
            ' -steinhoeheAussen, and take codes p7 and p8.
            pnktListeVorUnterbeton(0) = punkte.Add(p0X, p0Y)
            pnktListeVorUnterbeton(1) = punkte.Add(p0X, y1)

            'Punkte für die Gehsteigpflasterung:
            For i As Byte = 0 To 1
                Utilities.AddCodeToPoint(punkte, pnktListeVorUnterbeton(i).Index, pointcodierung(6 + i))
            Next

            ' Every later pair is added top first, so even indices are stone tops and odd indices
            ' stone bottoms; the first stone is steinbreiteAussen wide.
            p0X = vorzeichen * steinbreiteAussen
            Dim y2 As Double = -steinhoeheAussen + steinhoeheMittig

            pnktListeVorUnterbeton(2) = punkte.Add(p0X, y2)
            pnktListeVorUnterbeton(3) = punkte.Add(p0X, y1)

            ' Inner stones, each steinbreiteInnen wide; for n = 3 this runs once and, with the
            ' default widths, puts points 4 and 5 at x = 0.2.
            For i As Long = 1 To anzahlPflastersteine - 2

                p0X = p0X + vorzeichen * steinbreiteInnen
                pnktListeVorUnterbeton(2 * i + 2) = punkte.Add(p0X, y2)
                pnktListeVorUnterbeton(2 * i + 3) = punkte.Add(p0X, y1)

            Next

            ' The last outer stone rises back to y = 0, so the stone tops dip only between the two
            ' outer edges; with the defaults this edge is at x = 0.3, and its points take p6 and
            ' p9.
            p0X = p0X + vorzeichen * steinbreiteAussen
            y2 = 0
            pnktListeVorUnterbeton(2 * anzahlPflastersteine) = punkte.Add(p0X, y2)
            Utilities.AddCodeToPoint(punkte, pnktListeVorUnterbeton(2 * anzahlPflastersteine).Index, pointcodierung(5))
            pnktListeVorUnterbeton(2 * anzahlPflastersteine + 1) = punkte.Add(p0X, y1)
            Utilities.AddCodeToPoint(punkte, pnktListeVorUnterbeton(2 * anzahlPflastersteine + 1).Index, pointcodierung(8))

            'Punkte für den Bordstein:
            Dim x1 As Double = p0X + vorzeichen * radius
            ' x1 is the arc centre's x, one radius beyond the stones' end, and auftrittshoehe -
            ' radius is its height; point 2n+2 sits level with the centre on the block's front
            ' face, where the arc begins.
            y1 = auftrittshoehe - radius
            pnktListeVorUnterbeton(2 * anzahlPflastersteine + 2) = punkte.Add(p0X, y1)
            Utilities.AddCodeToPoint(punkte, pnktListeVorUnterbeton(2 * anzahlPflastersteine + 2).Index, pointcodierung(1))

            ' Adds four arc points at 162, 144, 126 and 108 degrees as 2n+3 to 2n+6; with 2n+2 at
            ' 180 and 2n+7 at 90 degrees, the quarter circle is drawn as five 18-degree segments.
            For i As SByte = 9 To 6 Step -1
                p0X = x1 + vorzeichen * Math.Cos(i * Math.PI / 10) * radius
                y1 = auftrittshoehe - radius + Math.Sin(i * Math.PI / 10) * radius
                pnktListeVorUnterbeton(2 * anzahlPflastersteine + 12 - i) = punkte.Add(p0X, y1)
            Next

            ' The top of the arc lies directly above the centre, and this point takes code p1.
            p0X = x1
            y1 = auftrittshoehe
            pnktListeVorUnterbeton(2 * anzahlPflastersteine + 7) = punkte.Add(p0X, y1)
            Utilities.AddCodeToPoint(punkte, pnktListeVorUnterbeton(2 * anzahlPflastersteine + 7).Index, pointcodierung(0))

            'Punkte für die Straßenpflasterung:
            p0X = pnktListeVorUnterbeton(2 * anzahlPflastersteine).Offset + vorzeichen * bordbreite
            ' The back edge is bordbreite beyond point 2n's offset, so the block's width does not
            ' depend on the radius; points 2n+8 to 2n+10 are its top-back, bottom-back and
            ' bottom-front corners, coded p5, p4 and p3.
            pnktListeVorUnterbeton(2 * anzahlPflastersteine + 8) = punkte.Add(p0X, y1)
            y1 = y1 - bordhoehe
            pnktListeVorUnterbeton(2 * anzahlPflastersteine + 9) = punkte.Add(p0X, y1)
            p0X = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 2).Offset
            pnktListeVorUnterbeton(2 * anzahlPflastersteine + 10) = punkte.Add(p0X, y1)

            For i As Byte = 0 To 2
                Utilities.AddCodeToPoint(punkte, pnktListeVorUnterbeton(2 * anzahlPflastersteine + 8 + i).Index, pointcodierung(4 - i))
            Next

            'Punkt(e) für den Unterbeton:
            p0X = 0
            ' The base's bottom starts at x = 0, dickeUnterbeton below the block's bottom; with
            ' the defaults that is 0.03 - 0.3 - 0.2 = -0.47.
            y1 = y1 - dickeUnterbeton
            pnktListeVorUnterbeton(2 * anzahlPflastersteine + 11) = punkte.Add(p0X, y1)

            'Punkte für die Rückenstütze:
            p0X = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 8).Offset + vorzeichen * breiteRueckenstuetze
            ' Point 2n+11 lies at x = 0, so Math.Abs(p0X) is the horizontal run from it; with the
            ' defaults p0X is 0.55, and a slope of -0.025 puts this point at -0.48375.
            y1 = y1 + querneigung * Math.Abs(p0X)
            pnktListeVorUnterbeton(2 * anzahlPflastersteine + 12) = punkte.Add(p0X, y1)
            ' The support then rises vertically to auftrittshoehe - versatz - abtreppung (-0.11
            ' with the defaults) and steps back to the block's back face at auftrittshoehe -
            ' versatz (-0.08).
            y1 = auftrittshoehe - versatzRueckenstuetze - abtreppungRueckenstuetze
            pnktListeVorUnterbeton(2 * anzahlPflastersteine + 13) = punkte.Add(p0X, y1)
            p0X = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 8).Offset
            y1 = auftrittshoehe - versatzRueckenstuetze
            pnktListeVorUnterbeton(2 * anzahlPflastersteine + 14) = punkte.Add(p0X, y1)

            ' Codes p10 to p13 go to points 2n+11 to 2n+14.
            For i As Byte = 0 To 3
                Utilities.AddCodeToPoint(punkte, pnktListeVorUnterbeton(2 * anzahlPflastersteine + 11 + i).Index, pointcodierung(9 + i))
            Next

            'Links So zeichnen, dass die kleinere Schleife immer die größere umschließt
            'Erzeugen der Links:
            Dim links As LinkCollection = .Links
            Dim pntLnk(1) As Autodesk.Civil.DatabaseServices.Point
            ' Holds 3n + 17 links: 0 to n-1 stone tops, n to 2n-1 stone bottoms, 2n to 3n the
            ' vertical stone edges, 3n+1 to 3n+9 the block outline, and 3n+10 to 3n+16 the rest of
            ' the base outline.
            Dim lnkListeVorUnterbeton(3 * anzahlPflastersteine + 16) As Autodesk.Civil.DatabaseServices.Link

            ' Stone tops run from each stone's far top corner back toward x = 0, and each takes
            ' code l6.
            For i As Long = 1 To anzahlPflastersteine

                pntLnk(0) = pnktListeVorUnterbeton(2 * i)
                pntLnk(1) = pnktListeVorUnterbeton(2 * i - 2)
                lnkListeVorUnterbeton(i - 1) = links.Add(pntLnk)
                Utilities.AddCodeToLink(links, lnkListeVorUnterbeton(i - 1).Index, linkecodierung(5))

            Next

            ' Stone bottoms run away from x = 0 and take code l8; for n = 3 they join points 1-3,
            ' 3-5 and 5-7.
            For i As Long = 1 To anzahlPflastersteine

                pntLnk(0) = pnktListeVorUnterbeton(2 * i - 1)
                pntLnk(1) = pnktListeVorUnterbeton(2 * i + 1)
                lnkListeVorUnterbeton(i + anzahlPflastersteine - 1) = links.Add(pntLnk)
                Utilities.AddCodeToLink(links, lnkListeVorUnterbeton(i + anzahlPflastersteine - 1).Index, linkecodierung(7))

            Next

            ' Link 2n is the edge at x = 0, coded l7, and link 3n, the edge at the far end of the
            ' stones, is coded l9.
            pntLnk(0) = pnktListeVorUnterbeton(0)
            pntLnk(1) = pnktListeVorUnterbeton(1)
            lnkListeVorUnterbeton(2 * anzahlPflastersteine) = links.Add(pntLnk)
            Utilities.AddCodeToLink(links, lnkListeVorUnterbeton(2 * anzahlPflastersteine).Index, linkecodierung(6))

            For i As Long = 1 To anzahlPflastersteine - 1

                pntLnk(0) = pnktListeVorUnterbeton(2 * i)
                pntLnk(1) = pnktListeVorUnterbeton(2 * i + 1)
                ' The vertical edges between neighbouring stones get no code.
                lnkListeVorUnterbeton(2 * anzahlPflastersteine + i) = links.Add(pntLnk)

            Next

            pntLnk(0) = pnktListeVorUnterbeton(2 * anzahlPflastersteine)
            pntLnk(1) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 1)
            lnkListeVorUnterbeton(3 * anzahlPflastersteine) = links.Add(pntLnk)
            Utilities.AddCodeToLink(links, lnkListeVorUnterbeton(3 * anzahlPflastersteine).Index, linkecodierung(8))

            'Bordstein:

            pntLnk(0) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 10)
            pntLnk(1) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 2)
            ' The block outline runs up the front face (l3), over five arc segments (l2), along
            ' the top (l1), then down the back and along the bottom; these nine links are stored
            ' consecutively so the block shape can take them as one range.
            lnkListeVorUnterbeton(3 * anzahlPflastersteine + 1) = links.Add(pntLnk)
            Utilities.AddCodeToLink(links, lnkListeVorUnterbeton(3 * anzahlPflastersteine + 1).Index, linkecodierung(2))
            For i As Byte = 2 To 6
                pntLnk(0) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + i)
                pntLnk(1) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + i + 1)
                lnkListeVorUnterbeton(3 * anzahlPflastersteine + i) = links.Add(pntLnk)
                Utilities.AddCodeToLink(links, lnkListeVorUnterbeton(3 * anzahlPflastersteine + i).Index, linkecodierung(1))

            Next

            pntLnk(0) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 7)
            pntLnk(1) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 8)
            lnkListeVorUnterbeton(3 * anzahlPflastersteine + 7) = links.Add(pntLnk)
            Utilities.AddCodeToLink(links, lnkListeVorUnterbeton(3 * anzahlPflastersteine + 7).Index, linkecodierung(0))

            pntLnk(0) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 8)
            pntLnk(1) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 9)
            lnkListeVorUnterbeton(3 * anzahlPflastersteine + 8) = links.Add(pntLnk)
            pntLnk(0) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 9)
            pntLnk(1) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 10)
            lnkListeVorUnterbeton(3 * anzahlPflastersteine + 9) = links.Add(pntLnk)

            'Pflaster unterhalb des Bordsteins:

            For i As Byte = 0 To 1
                ' The block's back face takes code l5 and its bottom l4.
                Utilities.AddCodeToLink(links, lnkListeVorUnterbeton(3 * anzahlPflastersteine + 8 + i).Index, linkecodierung(4 - i))
            Next

            ' These three links close the base toward x = 0: up from the block's bottom-front
            ' corner to the last stone's bottom, back along under the stones to x = 0, then down
            ' to the base's bottom.
            pntLnk(0) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 10)
            pntLnk(1) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 1)
            lnkListeVorUnterbeton(3 * anzahlPflastersteine + 10) = links.Add(pntLnk)
            pntLnk(0) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 1)
            pntLnk(1) = pnktListeVorUnterbeton(1)
            lnkListeVorUnterbeton(3 * anzahlPflastersteine + 11) = links.Add(pntLnk)
            pntLnk(0) = pnktListeVorUnterbeton(1)
            pntLnk(1) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 11)
            lnkListeVorUnterbeton(3 * anzahlPflastersteine + 12) = links.Add(pntLnk)

            'Rückenstütze:

            For i As Byte = 1 To 3
                ' Links 3n+13 to 3n+15 are the sloped bottom, the vertical back of the support and
                ' its step in to the block.
                pntLnk(0) = pnktListeVorUnterbeton(i + 2 * anzahlPflastersteine + 10)
                pntLnk(1) = pnktListeVorUnterbeton(i + 2 * anzahlPflastersteine + 11)
                lnkListeVorUnterbeton(i + 3 * anzahlPflastersteine + 12) = links.Add(pntLnk)
            Next

            ' Codes l10 to l13 go to links 3n+12 to 3n+15, from the edge below x = 0 to the step.
            For i As Byte = 0 To 3
                Utilities.AddCodeToLink(links, lnkListeVorUnterbeton(3 * anzahlPflastersteine + 12 + i).Index, linkecodierung(9 + i))
            Next

            'vertikaler Link zwischen Rückenstütze und Bordstein:
            pntLnk(0) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 14)
            ' This link closes the base outline, running from the step down the block's back face
            ' to its bottom-back corner; it gets no code.
            pntLnk(1) = pnktListeVorUnterbeton(2 * anzahlPflastersteine + 9)
            lnkListeVorUnterbeton(3 * anzahlPflastersteine + 16) = links.Add(pntLnk)

            'Shapes erzeugen:

            Dim shapes As ShapeCollection = .Shapes
            Dim lnks(3) As Autodesk.Civil.DatabaseServices.Link

            'Formsteine:
            For i As Long = 1 To anzahlPflastersteine

                ' Each stone is closed by four links: its top, its near edge (link 2n for the
                ' first stone), its bottom and its far edge (link 3n for the last). The style name
                ' is read from s3 without the fallback used for the codes.
                lnks(0) = lnkListeVorUnterbeton(i - 1)
                lnks(1) = lnkListeVorUnterbeton(i + 2 * anzahlPflastersteine - 1)
                lnks(2) = lnkListeVorUnterbeton(i + anzahlPflastersteine - 1)
                lnks(3) = lnkListeVorUnterbeton(i + 2 * anzahlPflastersteine)
                shapes.Add(lnks, paramsString.Value("s3"))

            Next

            'Bordstein:
            ReDim lnks(8)

            ' The block shape takes the nine consecutive links 3n+1 to 3n+9 in drawing order, with
            ' the style from s1.
            For i As Byte = 0 To 8
                lnks(i) = lnkListeVorUnterbeton(3 * anzahlPflastersteine + i + 1)
            Next

            shapes.Add(lnks, paramsString.Value("s1"))

            'Unterbeton:
            ReDim lnks(7)

            ' The base shape takes links 3n+9 to 3n+16 and shares 3n+9, the block's bottom, with
            ' the block shape; its style comes from s2.
            For i As Byte = 0 To 7
                lnks(i) = lnkListeVorUnterbeton(3 * anzahlPflastersteine + i + 9)
            Next

            shapes.Add(lnks, paramsString.Value("s2"))

            ' Repeats the registrations from GetInputParametersImplement with the same names
            ' and defaults. A renamed parameter must be changed in both places.
            paramsLong.Add("Side", seiteDefault)
            paramsDouble.Add("bordhoehe", bordhoeheDefault)
            paramsDouble.Add("radius", radiusDefault)
            paramsDouble.Add("auftrittshoehe", auftrittshoeheDefault)
            paramsDouble.Add("bordbreite", bordbreiteDefault)
            paramsLong.Add("anzahlPflastersteine", anzahlPflastersteineDefault)
            paramsDouble.Add("steinhoeheMittig", steinhoeheMittigDefault)
            paramsDouble.Add("steinhoeheAussen", steinhoeheAussenDefault)
            paramsDouble.Add("steinbreiteAussen", steinbreiteAussenDefault)
            paramsDouble.Add("steinbreiteInnen", steinbreiteInnenDefault)
            paramsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
            paramsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
            paramsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
            paramsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
            paramsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
            paramsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

            ' These string registrations run after every point, link and shape has been added.
            paramsString = .ParamsString

            For linkekodierung As Byte = 0 To 12

                Select Case linkekodierung

                    Case 1
                        paramsString.Add("l" & (linkekodierung + 1).ToString(), "OK_Bordstein,Planung")
                    Case 5
                        paramsString.Add("l" & (linkekodierung + 1).ToString(), "OK_Pflastermulde,Planung")
                    Case Else
                        paramsString.Add("l" & (linkekodierung + 1).ToString(), "NONE")
                End Select

                paramsString.Add("p" & (linkekodierung + 1).ToString(), "NONE")

            Next

            paramsString.Add("s1", "Bordstein")
            paramsString.Add("s2", "Unterbeton")
            paramsString.Add("s3", "Pflastermulde")

        End With

    End Sub

End Class
