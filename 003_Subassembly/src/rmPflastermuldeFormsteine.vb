' Builds a Civil 3D subassembly cross-section of a row of paving stones on a concrete bed, with
' the inner stones set lower than the two outer ones so the top surface dips between the edges.
' GetInputParametersImplement registers the side, the stone count and sizes, the bed thickness,
' the cross slope and the layer, point and shape code strings, each with a default. DrawImplement
' reads them back with fallbacks and repairs invalid values. It then adds points, then links
' between those points, then shapes from those links, picking each element by its computed index.
' It ends by adding the same parameter set again.
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

''' <summary>
''' The numeric constants below are both the registered defaults and the fallbacks DrawImplement
''' uses when a read fails or a value is zero or too small.
''' </summary>
Public Class rmPflastermuldeFormsteine
    Inherits SATemplate             ' kann geändert werden in SA

    '  Defaultwerte
    Const seiteDefault As Integer = 0
    Const anzahlPflastersteineDefault As Integer = 3
    ''' <summary>
    ''' Inner top points sit at -steinhoeheAussen + steinhoeheMittig, so with these defaults the dip
    ''' is 0.12 - 0.1 = 0.02 below the outer edges.
    ''' </summary>
    Const steinhoeheMittigDefault As Double = 0.1

    Const steinhoeheAussenDefault As Double = 0.12
    ''' <summary>
    ''' Total width is 2 * steinbreiteAussen + (count - 2) * steinbreiteInnen, so the defaults give
    ''' 0.1 + 0.1 + 0.1 = 0.3.
    ''' </summary>
    Const steinbreiteAussenDefault As Double = 0.1
    Const steinbreiteInnenDefault As Double = 0.1
    ''' <summary>
    ''' Bed thickness below the stone underside at the start edge; the far bottom corner is then
    ''' moved by the cross slope.
    ''' </summary>
    Const dickeUnterbetonDefault As Double = 0.2
    Const vorgabequerneigungDefault As Double = -0.025                      ' neg links hoch!
    Const ueberhoehungsneigungVerwendenDefault As Integer = 0
    ''' <summary>
    ''' Registers every input with its default; names and defaults must stay in step with the reads
    ''' and fallbacks in DrawImplement.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetInputParametersImplement(corridorState)

        With corridorState.ParamsLong
            .Add("Side", seiteDefault)
            .Add("anzahlPflastersteine", anzahlPflastersteineDefault)
        End With

        With corridorState.ParamsDouble
            .Add("steinhoeheMittig", steinhoeheMittigDefault)
            .Add("steinhoeheAussen", steinhoeheAussenDefault)
            .Add("steinbreiteAussen", steinbreiteAussenDefault)
            .Add("steinbreiteInnen", steinbreiteInnenDefault)
            .Add("dickeUnterbeton", dickeUnterbetonDefault)
            .Add("vorgabequerneigung", vorgabequerneigungDefault)
        End With

        With corridorState.ParamsLong
            .Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
        End With

        ' l1 to l7 are link codes and only l1 gets a real default, p1 to p6 are point codes, and
        ' s1/s2 are the stone and bed shape codes.
        With corridorState.ParamsString
            ' layers:
            For nn As Byte = 0 To 6
                If nn = 0 Then
                    .Add("l" & (nn + 1).ToString, "OK_Pflastermulde,Planung")
                Else
                    .Add("l" & (nn + 1).ToString, "NONE")
                End If
            Next

            ' Codes:
            For nn As Byte = 0 To 5
                .Add("p" & (nn + 1).ToString, "NONE")
            Next

            .Add("s1", "Bordstein")
            .Add("s2", "Unterbeton")
        End With
    End Sub
    ''' <summary>
    ''' Reads and repairs the inputs, then builds points, links and shapes in that order, because
    ''' links reference Point objects and shapes reference Link objects.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Anwendbarkeit nur auf 1. Link prüfen!!!
        ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        With corridorState
            Dim Seite As Long
            Dim anzahlPflastersteine As Long                        '(wird >= 2)!
            Dim steinhoeheMittig As Double                          '(x 'M')    Mittagshöhe
            Dim steinhoeheAussen As Double                          '(x 'M')    Mittagshöhe
            Dim steinbreiteAussen As Double                         '(y 'I')    Innenbreite(durchnummeriert von links nach rechts
            Dim steinbreiteInnen As Double                          '(y 'I')    Innenbreite(durchnummeriert von links nach rechts
            Dim dickeUnterbeton As Double
            Dim vorgabequerneigung As Double
            Dim ueberhoehungsneigungVerwenden As Long

            ' Index k holds parameter l(k+1); l1 tops, l2 start edge, l3 undersides, l4 far edge,
            ' l5 to l7 bed sides and bottom.
            Dim plLinkCodes(7 - 1) As String                        ' layers for links along the lane pattern
            ' Index k holds parameter p(k+1), used once each on the two start points, the two far
            ' points and the two bed bottom corners.
            Dim plPointCodes(5) As String                           ' codes for points

            ' Parameterzuweisung 1
            Try
                ' Each read is wrapped so a missing or unreadable parameter falls back to its
                ' default instead of aborting the draw.
                Seite = .ParamsLong.Value("Side")
            Catch
                Seite = seiteDefault
            End Try
            ' Only Side = 1 mirrors the section (x grows negative); 0 and any other value build
            ' toward positive x.
            Dim sideDirection As Integer = 1
            If Seite = 1 Then
                sideDirection = -1
            Else
                sideDirection = 1
            End If

            Try
                anzahlPflastersteine = .ParamsLong.Value("anzahlPflastersteine")
            Catch
                anzahlPflastersteine = anzahlPflastersteineDefault
            End Try

            Try
                steinhoeheMittig = .ParamsDouble.Value("steinhoeheMittig")
            Catch
                steinhoeheMittig = steinhoeheMittigDefault
            End Try
            Try
                steinhoeheAussen = .ParamsDouble.Value("steinhoeheAussen")
            Catch
                steinhoeheAussen = steinhoeheAussenDefault
            End Try

            Try
                steinbreiteAussen = .ParamsDouble.Value("steinbreiteAussen")
            Catch
                steinbreiteAussen = steinbreiteAussenDefault
            End Try
            Try
                steinbreiteInnen = .ParamsDouble.Value("steinbreiteInnen")
            Catch
                steinbreiteInnen = steinbreiteInnenDefault
            End Try

            Try
                dickeUnterbeton = .ParamsDouble.Value("dickeUnterbeton")
            Catch
                dickeUnterbeton = dickeUnterbetonDefault
            End Try
            Try
                vorgabequerneigung = .ParamsDouble.Value("vorgabequerneigung")
            Catch
                vorgabequerneigung = vorgabequerneigungDefault
            End Try
            Try
                ueberhoehungsneigungVerwenden = .ParamsLong.Value("ueberhoehungsneigungVerwenden")
            Catch
                ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
            End Try

            ' The value returned here is used only for the bed bottom, not for the stone surface.
            vorgabequerneigung = Utilities.GetSlope(Seite, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)

            ' Parameterzuweisungen 2
            Dim nn As Byte
            ' The fallbacks repeat the defaults registered in GetInputParametersImplement.
            For nn = 0 To 7 - 1
                Try
                    plLinkCodes(nn) = .ParamsString.Value("l" & (nn + 1).ToString)
                Catch
                    If nn = 0 Then
                        plLinkCodes(nn) = "OK_Pflastermulde,Planung"
                    Else
                        plLinkCodes(nn) = "NONE"
                    End If
                End Try
            Next
            For nn = 0 To 5
                Try
                    plPointCodes(nn) = .ParamsString.Value("p" & (nn + 1).ToString)
                Catch
                    plPointCodes(nn) = "NONE"
                End Try
            Next
            ' Parameterprüfung
            If anzahlPflastersteine < 0 Then
                anzahlPflastersteine = -anzahlPflastersteine
            End If
            ' The sign is removed first, so -5 becomes 5 and -1 becomes 1 and then 3; with fewer
            ' than 2 stones the far points at index 2n would land on the slot already used for the
            ' first inner points.
            If anzahlPflastersteine < 2 Then
                anzahlPflastersteine = anzahlPflastersteineDefault
            End If
            ' A zero is replaced before the sign is flipped, so only non-zero values keep their
            ' magnitude.
            If steinhoeheMittig = 0 Then
                steinhoeheMittig = steinhoeheMittigDefault
            End If
            If steinhoeheMittig < 0 Then
                steinhoeheMittig = -steinhoeheMittig
            End If
            If steinhoeheAussen = 0 Then
                steinhoeheAussen = steinhoeheAussenDefault
            End If
            If steinhoeheAussen < 0 Then
                steinhoeheAussen = -steinhoeheAussen
            End If
            ' Clamping makes steinhoeheMittig the lower bound; equal heights give inner top points
            ' at y = 0 and a flat surface.
            If steinhoeheAussen < steinhoeheMittig Then
                steinhoeheAussen = steinhoeheMittig
            End If
            If steinbreiteAussen = 0 Then
                steinbreiteAussen = steinbreiteAussenDefault
            End If
            If steinbreiteAussen < 0 Then
                steinbreiteAussen = -steinbreiteAussen
            End If
            If steinbreiteInnen = 0 Then
                steinbreiteInnen = steinbreiteInnenDefault
            End If
            If steinbreiteInnen < 0 Then
                steinbreiteInnen = -steinbreiteInnen
            End If
            If dickeUnterbeton = 0 Then
                dickeUnterbeton = dickeUnterbetonDefault
            End If
            If dickeUnterbeton < 0 Then
                dickeUnterbeton = -dickeUnterbeton
            End If

            Dim mePts As PointCollection = .Points
            Dim lePtX As Double = 0
            Dim lePtY As Double = 0
            ' Every stone underside point shares this y, so the underside stays level whatever the
            ' slope.
            Dim lePtYUnten As Double = -steinhoeheAussen
            ' Punktedefinitionen
            Dim meIx As Byte
            ' Holds 2n + 4 points: even indices 0..2n on the top surface, odd 1..2n+1 under them,
            ' then 2n+2 and 2n+3 for the bed bottom.
            Dim plPts(2 * anzahlPflastersteine + 5) As Point
            '   Außenkante links oben
            '   Außenkante links unten
            plPts(0) = mePts.Add(lePtX, lePtY, "")                          ' Start
            ' Points 0 and 1 form the start edge and take codes p1 and p2.
            plPts(1) = mePts.Add(lePtX, lePtYUnten, "")                     ' Start Unterkante
            For meIx = 0 To 1
                Utilities.AddCodeToPoint(mePts, plPts(meIx).Index, plPointCodes(meIx))
            Next
            '   Anfang Mitte links oben
            '   Anfang Mitte links unten
            lePtX = sideDirection * steinbreiteAussen
            'lePtY It works better for the Slope-view - also the Slope-auditing
            '   is based on the absolute y-value!
            lePtY = -steinhoeheAussen + steinhoeheMittig
            ' The first inner joint lies one outer width from the start, at the lowered height.
            plPts(2) = mePts.Add(lePtX, lePtY, "")
            plPts(3) = mePts.Add(lePtX, lePtYUnten, "")
            '   LOOP{
            For stIx As Long = 1 To anzahlPflastersteine - 2
                ' Each further inner joint adds one inner width; with the default 3 stones this
                ' runs once, giving x = 0.2 at indices 4 and 5.
                lePtX += sideDirection * steinbreiteInnen
                plPts(2 * stIx + 2) = mePts.Add(lePtX, lePtY, "")
                plPts(2 * stIx + 3) = mePts.Add(lePtX, lePtYUnten, "")
            Next
            '   Mitte unten rechts oben
            '   Mitte unten rechts unten
            lePtX += sideDirection * steinbreiteAussen
            ' The far edge returns to y = 0 to match the start edge, so only inner joints are
            ' lowered.
            lePtY = 0
            plPts(2 * anzahlPflastersteine) = mePts.Add(lePtX, lePtY, "")
            plPts(2 * anzahlPflastersteine + 1) = mePts.Add(lePtX, lePtYUnten, "")
            For ptIx As Integer = 0 To 1
                ' Codes are crossed: the far top point gets p4 and the far bottom point gets p3.
                Utilities.AddCodeToPoint(mePts, plPts(2 * anzahlPflastersteine + ptIx).Index, plPointCodes(3 - ptIx))
            Next

            '   Außenkante rechts unten
            lePtX = 0
            ' The bed start corner lies straight below the start edge; defaults give -0.12 - 0.2 =
            ' -0.32.
            lePtY = -steinhoeheAussen - dickeUnterbeton
            plPts(2 * anzahlPflastersteine + 2) = mePts.Add(lePtX, lePtY, "")
            lePtX = plPts(2 * anzahlPflastersteine).Offset                          ' abhängig von seitenRichtung!
            ' Multiplying by sideDirection makes the run positive on either side; defaults with
            ' slope -0.025 give -0.32 + (-0.025 * 0.3) = -0.3275.
            lePtY += vorgabequerneigung * (sideDirection * lePtX)
            ' The bed bottom corners take p5 (start) and p6 (far).
            plPts(2 * anzahlPflastersteine + 3) = mePts.Add(lePtX, lePtY, "")
            '   Außenkante rechts oben (implizit)
            For ptIx As Integer = 2 To 3
                ' Surface-Layer nur bis Links unten berücksichtigen!
                Utilities.AddCodeToPoint(mePts, plPts(2 * anzahlPflastersteine + ptIx).Index, plPointCodes(ptIx + 2))
            Next
            ' Linkcode
            Dim meLk As LinkCollection = .Links
            Dim plPtsL(2 - 1) As Point                              ' Für Linkdefinitionen Punkte
            ' Holds 3n + 5 links: tops 0..n-1, undersides n..2n-1, the n+1 vertical edges 2n..3n
            ' in order of x, then four bed links 3n+1..3n+4.
            Dim plLks(3 * anzahlPflastersteine + 4) As Link         ' Für Shapedefinitionen Links
            '   LOOP{
            For stIx As Long = 1 To anzahlPflastersteine
                ' Top of stone stIx runs from its outer top point back to its inner one; all tops
                ' use l1.
                plPtsL(0) = plPts(2 * stIx)
                plPtsL(1) = plPts(2 * stIx - 2)
                plLks(stIx - 1) = meLk.Add(plPtsL, "")
                Utilities.AddCodeToLink(meLk, plLks(stIx - 1).Index, plLinkCodes(0))
            Next
            '   Mitte links Oberkante
            '   Mitte öffentliche Fläche Oberkante
            For stIx As Long = 1 To anzahlPflastersteine
                ' Underside of stone stIx, all coded l3.
                plPtsL(0) = plPts(2 * stIx - 1)
                plPtsL(1) = plPts(2 * stIx + 1)
                plLks(stIx + anzahlPflastersteine - 1) = meLk.Add(plPtsL, "")
                Utilities.AddCodeToLink(meLk, plLks(stIx + anzahlPflastersteine - 1).Index, plLinkCodes(2))
            Next
            '   Links unten
            plPtsL(0) = plPts(0)
            ' Start edge at index 2n, the first of the vertical edges, coded l2.
            plPtsL(1) = plPts(1)
            plLks(2 * anzahlPflastersteine) = meLk.Add(plPtsL, "")
            Utilities.AddCodeToLink(meLk, plLks(2 * anzahlPflastersteine).Index, plLinkCodes(1))
            '   Mitte öffentliche Fläche Unterkante
            For stIx As Long = 1 To anzahlPflastersteine - 1
                ' The inner joints fill indices 2n+1..3n-1 and get no code.
                plPtsL(0) = plPts(2 * stIx)
                plPtsL(1) = plPts(2 * stIx + 1)
                plLks(2 * anzahlPflastersteine + stIx) = meLk.Add(plPtsL, "")
            Next
            '   rechts unten1
            plPtsL(0) = plPts(2 * anzahlPflastersteine)
            ' The far edge at 3n closes the run of verticals and is also the first of the links
            ' coded l4 to l7.
            plPtsL(1) = plPts(2 * anzahlPflastersteine + 1)
            plLks(3 * anzahlPflastersteine) = meLk.Add(plPtsL, "")
            '   rechts unten2
            plPtsL(0) = plPts(1)
            ' The bed runs down from the start underside to its bottom corner, along the sloped
            ' bottom, then up to the far underside.
            plPtsL(1) = plPts(2 + 2 * anzahlPflastersteine)
            plLks(3 * anzahlPflastersteine + 1) = meLk.Add(plPtsL, "")
            '   rechts unten3
            plPtsL(0) = plPts(2 + 2 * anzahlPflastersteine)
            plPtsL(1) = plPts(3 + 2 * anzahlPflastersteine)
            plLks(3 * anzahlPflastersteine + 2) = meLk.Add(plPtsL, "")
            '   rechts unten4
            plPtsL(0) = plPts(3 + 2 * anzahlPflastersteine)
            plPtsL(1) = plPts(1 + 2 * anzahlPflastersteine)
            plLks(3 * anzahlPflastersteine + 3) = meLk.Add(plPtsL, "")
            For meIx = 0 To 3
                ' l4 goes to the far stone edge, l5 to the bed start side, l6 to the bed bottom,
                ' l7 to the bed far side.
                Utilities.AddCodeToLink(meLk, plLks(3 * anzahlPflastersteine + meIx).Index, plLinkCodes(meIx + 3))
            Next
            plPtsL(0) = plPts(1 + 2 * anzahlPflastersteine)
            plPtsL(1) = plPts(1)
            ' The bed top is a single uncoded link across the full width, from the far underside
            ' back to the start, closing the bed outline.
            plLks(3 * anzahlPflastersteine + 4) = meLk.Add(plPtsL, "")

            ' Shapedefinitionen
            '   Außenform
            Dim meSh As ShapeCollection = .Shapes
            ' A four-link buffer, reused for each stone and then for the bed.
            Dim plLksS(4 - 1) As Link
            ' shape 1
            For stIx As Long = 1 To anzahlPflastersteine
                ' Stone stIx takes its top, the vertical at 2n + stIx - 1 on one side, its
                ' underside and the vertical at 2n + stIx on the other; stone 1 therefore uses the
                ' start edge and stone n the far edge.
                plLksS(0) = plLks(stIx - 1)
                plLksS(1) = plLks(stIx + 2 * anzahlPflastersteine - 1)
                plLksS(2) = plLks(stIx + anzahlPflastersteine - 1)
                plLksS(3) = plLks(stIx + 2 * anzahlPflastersteine)
                ' Every stone shape gets the s1 code, so n shapes share it.
                meSh.Add(plLksS, .ParamsString.Value("s1"))
            Next
            ' shape 2
            For shIx As Long = 0 To 3
                ' Links 3n+1..3n+4 form the closed bed outline, and that outline becomes the
                ' single s2 shape.
                plLksS(shIx) = plLks(3 * anzahlPflastersteine + shIx + 1)
            Next
            meSh.Add(plLksS, .ParamsString.Value("s2"))
        End With

        ' Adds the same names and defaults as GetInputParametersImplement, in the same order.
        With corridorState.ParamsLong
            .Add("Side", seiteDefault)
            .Add("anzahlPflastersteine", anzahlPflastersteineDefault)
        End With

        With corridorState.ParamsDouble
            .Add("steinhoeheMittig", steinhoeheMittigDefault)
            .Add("steinhoeheAussen", steinhoeheAussenDefault)
            .Add("steinbreiteAussen", steinbreiteAussenDefault)
            .Add("steinbreiteInnen", steinbreiteInnenDefault)
            .Add("dickeUnterbeton", dickeUnterbetonDefault)
            .Add("vorgabequerneigung", vorgabequerneigungDefault)
        End With

        With corridorState.ParamsLong
            .Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
        End With

        With corridorState.ParamsString
            ' layers:
            For nn As Byte = 0 To 6
                If nn = 0 Then
                    .Add("l" & (nn + 1).ToString, "OK_Pflastermulde,Planung")
                Else
                    .Add("l" & (nn + 1).ToString, "NONE")
                End If
            Next

            ' Codes:
            For nn As Byte = 0 To 5
                .Add("p" & (nn + 1).ToString, "NONE")
            Next

            .Add("s1", "Bordstein")
            .Add("s2", "Unterbeton")
        End With
    End Sub
End Class
