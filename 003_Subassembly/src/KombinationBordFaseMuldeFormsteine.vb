' Builds a corridor cross-section from n four-sided stone shapes set side by side in a shallow
' dip, a raised block with a sloped upper corner next to them, and a larger body underneath with a
' stepped back face. GetInputParametersImplement registers the numeric inputs and the style
' strings l1..l13, p1..p13 and s1..s3 on the CorridorState. DrawImplement reads those same names
' back and normalizes the values. It then creates points in aPkt, links between those points in
' aErzLink, and closed shapes assembled from those links. Each stage addresses the previous
' stage's array by computed index, so the index layouts described below must stay consistent with
' each other.
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

''' <summary>
''' Derives from SATemplate and overrides the two hooks that register the parameters and draw the
''' geometry.
''' </summary>
Public Class KombinationBordFaseMuldeFormsteine
    Inherits SATemplate

#Region "Local Constants"
    ' define local constants
    Private Const seiteDefault As Integer = 0
    ''' <summary>
    ''' Each default has two roles: it is the fallback when a parameter read throws, and it replaces
    ''' a zero input during validation in DrawImplement.
    ''' </summary>
    Private Const bordhoeheDefault As Double = 0.3
    Private Const hoeheDerFaseDefault As Double = 0.12
    Private Const auftrittshoeheDefault As Double = 0.12
    Private Const bordbreiteDefault As Double = 0.15
    Private Const breiteFaseDefault As Double = 0.03
    ''' <summary>
    ''' This default equals the minimum stone count that DrawImplement enforces.
    ''' </summary>
    Private Const anzahlPflastersteineDefault As Integer = 3
    Private Const steinhoeheMittigDefault As Double = 0.1
    Private Const steinhoeheAussenDefault As Double = 0.12
    Private Const steinbreiteAussenDefault As Double = 0.1
    Private Const steinbreiteInnenDefault As Double = 0.1
    Private Const dickeUnterbetonDefault As Double = 0.2
    Private Const breiteRueckenstuetzeDefault As Double = 0.1
    Private Const versatzRueckenstuetzeDefault As Double = 0.11
    Private Const abtreppungRueckenstuetzeDefault As Double = 0.03
    ''' <summary>
    ''' A negative value lowers the bottom back corner in proportion to its horizontal distance from
    ''' offset 0.
    ''' </summary>
    Private Const vorgabequerneigungDefault As Double = -0.025
    ''' <summary>
    ''' Passed unchanged to Utilities.GetSlope together with the side and the default slope.
    ''' </summary>
    Private Const ueberhoehungsneigungVerwendenDefault As Integer = 0
#End Region

    ''' <summary>
    ''' Registers every input under the exact names that DrawImplement reads. A name changed here
    ''' but not there leaves DrawImplement using the constant fallback.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetInputParametersImplement(corridorState)

        Dim longParams As ParamLongCollection = corridorState.ParamsLong
        Dim doubleParams As ParamDoubleCollection = corridorState.ParamsDouble

        ' Side is stored as a long. DrawImplement treats only the value 1 specially.
        longParams.Add("Side", seiteDefault)
        doubleParams.Add("bordhoehe", bordhoeheDefault)
        doubleParams.Add("hoeheDerFase", hoeheDerFaseDefault)
        doubleParams.Add("auftrittshoehe", auftrittshoeheDefault)
        doubleParams.Add("bordbreite", bordbreiteDefault)
        doubleParams.Add("breiteFase", breiteFaseDefault)
        longParams.Add("anzahlPflastersteine", anzahlPflastersteineDefault)
        doubleParams.Add("steinhoeheMittig", steinhoeheMittigDefault)
        doubleParams.Add("steinhoeheAussen", steinhoeheAussenDefault)
        doubleParams.Add("steinbreiteAussen", steinbreiteAussenDefault)
        doubleParams.Add("steinbreiteInnen", steinbreiteInnenDefault)
        doubleParams.Add("dickeUnterbeton", dickeUnterbetonDefault)
        doubleParams.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        doubleParams.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        doubleParams.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        doubleParams.Add("vorgabequerneigung", vorgabequerneigungDefault)
        longParams.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        ' This is part of how Code Set Style is specified on the parameters page.
        Dim stringParams As ParamStringCollection = corridorState.ParamsString
        Dim i As Byte

        ' Registers 13 pairs named l1..l13 and p1..p13, one per array slot i, so i = 1 produces
        ' "l2". Only l2 and l6 get a default other than NONE.
        For i = 0 To 12
            Select Case i
                Case 1
                    ' Includes special code from [Feature Settings] for ATA.
                    stringParams.Add("l" & (i + 1).ToString(), "OK_Bordstein,Planung")
                Case 5
                    ' Includes special code from [Feature Settings] for ATA.
                    stringParams.Add("l" & (i + 1).ToString(), "OK_Pflastermulde,Planung")
                Case Else
                    stringParams.Add("l" & (i + 1).ToString(), "NONE")
            End Select
            stringParams.Add("p" & (i + 1).ToString(), "NONE")
        Next i

        ' These three style names are looked up when the shapes are added. s3 is used for each
        ' stone, s1 for the raised block and s2 for the body below it.
        stringParams.Add("s1", "Bordstein")
        stringParams.Add("s2", "Unterbeton")
        stringParams.Add("s3", "Pflastermulde")

    End Sub

    ''' <summary>
    ''' Reads and cleans the inputs, then adds points, links and shapes to corridorState in that
    ''' order. Later stages refer to earlier objects only through aPkt and aErzLink indices.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        ' Get the collections from the state object for convenience.
        Dim longParams As ParamLongCollection = corridorState.ParamsLong
        Dim doubleParams As ParamDoubleCollection = corridorState.ParamsDouble
        Dim stringParams As ParamStringCollection = corridorState.ParamsString

        ' naming of variables:
        ' p - points
        ' l - links
        ' sh - shape
        ' e.g. pWitHoe -> "point with Height"

        ' Get parameters.

        Dim side As Long
        ' Every read below follows the same pattern: if the value lookup throws, the matching
        ' constant is used instead.
        Try
            side = longParams.Value("Side")
        Catch
            side = seiteDefault
        End Try

        ' Every horizontal step is multiplied by this factor. Side 1 mirrors the section to
        ' negative offsets; any other value, including the default 0, keeps offsets positive.
        Dim seitenvorfaktor As SByte = 1
        If (side = 1) Then
            seitenvorfaktor = -1
        Else
            seitenvorfaktor = 1
        End If

        Dim eingangsparameter_bordhoehe As Double
        Try
            eingangsparameter_bordhoehe = doubleParams.Value("bordhoehe")
        Catch
            eingangsparameter_bordhoehe = bordhoeheDefault
        End Try

        Dim eingangsparameter_hoeheDerFase As Double
        Try
            eingangsparameter_hoeheDerFase = doubleParams.Value("hoeheDerFase")
        Catch
            eingangsparameter_hoeheDerFase = hoeheDerFaseDefault
        End Try

        Dim eingangsparameter_auftrittshoehe As Double
        Try
            eingangsparameter_auftrittshoehe = doubleParams.Value("auftrittshoehe")
        Catch
            eingangsparameter_auftrittshoehe = auftrittshoeheDefault
        End Try

        Dim eingangsparameter_bordbreite As Double
        Try
            eingangsparameter_bordbreite = doubleParams.Value("bordbreite")
        Catch
            eingangsparameter_bordbreite = bordbreiteDefault
        End Try

        Dim eingangsparameter_breiteFase As Double
        Try
            eingangsparameter_breiteFase = doubleParams.Value("breiteFase")
        Catch
            eingangsparameter_breiteFase = breiteFaseDefault
        End Try

        Dim eingangsparameter_anzahlPflastersteine As Long
        Try
            eingangsparameter_anzahlPflastersteine = longParams.Value("anzahlPflastersteine")
        Catch
            eingangsparameter_anzahlPflastersteine = anzahlPflastersteineDefault
        End Try

        Dim eingangsparameter_steinhoeheMittig As Double
        Try
            eingangsparameter_steinhoeheMittig = doubleParams.Value("steinhoeheMittig")
        Catch
            eingangsparameter_steinhoeheMittig = steinhoeheMittigDefault
        End Try

        Dim eingangsparameter_steinhoeheAussen As Double
        Try
            eingangsparameter_steinhoeheAussen = doubleParams.Value("steinhoeheAussen")
        Catch
            eingangsparameter_steinhoeheAussen = steinhoeheAussenDefault
        End Try

        Dim eingangsparameter_steinbreiteAussen As Double
        Try
            eingangsparameter_steinbreiteAussen = doubleParams.Value("steinbreiteAussen")
        Catch
            eingangsparameter_steinbreiteAussen = steinbreiteAussenDefault
        End Try

        Dim eingangsparameter_steinbreiteInnen As Double
        Try
            eingangsparameter_steinbreiteInnen = doubleParams.Value("steinbreiteInnen")
        Catch
            eingangsparameter_steinbreiteInnen = steinbreiteInnenDefault
        End Try

        Dim eingangsparameter_dickeUnterbeton As Double
        Try
            eingangsparameter_dickeUnterbeton = doubleParams.Value("dickeUnterbeton")
        Catch
            eingangsparameter_dickeUnterbeton = dickeUnterbetonDefault
        End Try

        Dim eingangsparameter_breiteRueckenstuetze As Double
        Try
            eingangsparameter_breiteRueckenstuetze = doubleParams.Value("breiteRueckenstuetze")
        Catch
            eingangsparameter_breiteRueckenstuetze = breiteRueckenstuetzeDefault
        End Try

        Dim eingangsparameter_versatzRueckenstuetze As Double
        Try
            eingangsparameter_versatzRueckenstuetze = doubleParams.Value("versatzRueckenstuetze")
        Catch
            eingangsparameter_versatzRueckenstuetze = versatzRueckenstuetzeDefault
        End Try

        Dim eingangsparameter_abtreppungRueckenstuetze As Double
        Try
            eingangsparameter_abtreppungRueckenstuetze = doubleParams.Value("abtreppungRueckenstuetze")
        Catch
            eingangsparameter_abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        End Try

        Dim eingangsparameter_vorgabequerneigung As Double
        Try
            eingangsparameter_vorgabequerneigung = doubleParams.Value("vorgabequerneigung")
        Catch
            eingangsparameter_vorgabequerneigung = vorgabequerneigungDefault
        End Try

        Dim eingangsparameter_ueberhoehungsneigungVerwenden As Long
        Try
            eingangsparameter_ueberhoehungsneigungVerwenden = longParams.Value("ueberhoehungsneigungVerwenden")
        Catch
            eingangsparameter_ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
        End Try

        ' The slope is replaced by whatever GetSlope returns for this side and flag. The result is
        ' used only when placing the bottom back corner.
        eingangsparameter_vorgabequerneigung = Utilities.GetSlope(side, eingangsparameter_ueberhoehungsneigungVerwenden, corridorState, eingangsparameter_vorgabequerneigung)

        ' Both arrays have 13 slots: slot i holds parameter l(i+1) or p(i+1). Every slot is used
        ' later as a link or point code.
        Dim codestyles(12) As String
        Dim points(12) As String
        Dim i As Byte
        For i = 0 To 12
            Try
                codestyles(i) = stringParams.Value("l" & (i + 1).ToString())
            Catch
                ' The fallbacks repeat the registration defaults, so a missing l2 or l6 still
                ' yields its special code.
                Select Case i
                    Case 1
                        ' Includes special code from [Feature Settings] for ATA.
                        codestyles(i) = "OK_Bordstein,Planung"
                    Case 5
                        ' Includes special code from [Feature Settings] for ATA.
                        codestyles(i) = "OK_Pflastermulde,Planung"
                    Case Else
                        codestyles(i) = "NONE"
                End Select
            End Try
            Try
                points(i) = stringParams.Value("p" & (i + 1).ToString())
            Catch
                points(i) = "NONE"
            End Try
        Next i

        ' check parameters

        If eingangsparameter_bordhoehe = 0 Then
            eingangsparameter_bordhoehe = bordhoeheDefault
        End If
        ' Validation follows one pattern throughout: zero becomes the default and a negative value
        ' becomes its magnitude. bordhoehe is settled first because several later limits are
        ' measured against it.
        If eingangsparameter_bordhoehe < 0 Then
            eingangsparameter_bordhoehe = -eingangsparameter_bordhoehe
        End If

        If eingangsparameter_hoeheDerFase = 0 Then
            eingangsparameter_hoeheDerFase = hoeheDerFaseDefault
        End If
        If eingangsparameter_hoeheDerFase < 0 Then
            eingangsparameter_hoeheDerFase = -eingangsparameter_hoeheDerFase
        End If
        ' Keeps the chamfer height strictly below the block height. For example, 0.3 against a
        ' bordhoehe of 0.3 becomes 0.299.
        If eingangsparameter_hoeheDerFase >= eingangsparameter_bordhoehe Then
            eingangsparameter_hoeheDerFase = eingangsparameter_bordhoehe - 0.001
        End If

        If eingangsparameter_auftrittshoehe = 0 Then
            eingangsparameter_auftrittshoehe = auftrittshoeheDefault
        End If
        If eingangsparameter_auftrittshoehe < 0 Then
            eingangsparameter_auftrittshoehe = -eingangsparameter_auftrittshoehe
        End If
        ' This uses the same 0.001 margin below bordhoehe, so the top of the block stays above its
        ' bottom at auftrittshoehe - bordhoehe.
        If eingangsparameter_auftrittshoehe >= eingangsparameter_bordhoehe Then
            eingangsparameter_auftrittshoehe = eingangsparameter_bordhoehe - 0.001
        End If

        If eingangsparameter_bordbreite = 0 Then
            eingangsparameter_bordbreite = bordbreiteDefault
        End If
        If eingangsparameter_bordbreite < 0 Then
            eingangsparameter_bordbreite = -eingangsparameter_bordbreite
        End If


        If eingangsparameter_breiteFase = 0 Then
            eingangsparameter_breiteFase = breiteFaseDefault
        End If
        If eingangsparameter_breiteFase < 0 Then
            eingangsparameter_breiteFase = -eingangsparameter_breiteFase
        End If
        ' bordbreite was normalized just above, so this limit compares against a positive width.
        ' For example, 0.2 against 0.15 becomes 0.149.
        If eingangsparameter_breiteFase >= eingangsparameter_bordbreite Then
            eingangsparameter_breiteFase = eingangsparameter_bordbreite - 0.001
        End If

        ' The sign is removed first and the minimum applied second, so -5 becomes 5 and 1 becomes
        ' 3. With at least 3 stones, the inner-stone loop (n - 2 passes) runs at least once.
        If eingangsparameter_anzahlPflastersteine < 0 Then
            eingangsparameter_anzahlPflastersteine = -eingangsparameter_anzahlPflastersteine
        End If
        If eingangsparameter_anzahlPflastersteine < 3 Then
            eingangsparameter_anzahlPflastersteine = 3
        End If

        If eingangsparameter_steinhoeheMittig = 0 Then
            eingangsparameter_steinhoeheMittig = steinhoeheMittigDefault
        End If
        If eingangsparameter_steinhoeheMittig < 0 Then
            eingangsparameter_steinhoeheMittig = -eingangsparameter_steinhoeheMittig
        End If

        If eingangsparameter_steinhoeheAussen = 0 Then
            eingangsparameter_steinhoeheAussen = steinhoeheAussenDefault
        End If
        If eingangsparameter_steinhoeheAussen < 0 Then
            eingangsparameter_steinhoeheAussen = -eingangsparameter_steinhoeheAussen
        End If
        ' The inner stones' top sits at -steinhoeheAussen + steinhoeheMittig. This raise keeps
        ' that top at or below 0. For example, Aussen 0.08 with Mittig 0.1 becomes 0.1, which puts
        ' the inner top at exactly 0.
        If eingangsparameter_steinhoeheAussen < eingangsparameter_steinhoeheMittig Then
            eingangsparameter_steinhoeheAussen = eingangsparameter_steinhoeheMittig
        End If

        If eingangsparameter_steinbreiteAussen = 0 Then
            eingangsparameter_steinbreiteAussen = steinbreiteAussenDefault
        End If
        If eingangsparameter_steinbreiteAussen < 0 Then
            eingangsparameter_steinbreiteAussen = -eingangsparameter_steinbreiteAussen
        End If

        If eingangsparameter_steinbreiteInnen = 0 Then
            eingangsparameter_steinbreiteInnen = steinbreiteInnenDefault
        End If
        If eingangsparameter_steinbreiteInnen < 0 Then
            eingangsparameter_steinbreiteInnen = -eingangsparameter_steinbreiteInnen
        End If

        If eingangsparameter_dickeUnterbeton = 0 Then
            eingangsparameter_dickeUnterbeton = dickeUnterbetonDefault
        End If
        If eingangsparameter_dickeUnterbeton < 0 Then
            eingangsparameter_dickeUnterbeton = -eingangsparameter_dickeUnterbeton
        End If

        If eingangsparameter_breiteRueckenstuetze = 0 Then
            eingangsparameter_breiteRueckenstuetze = breiteRueckenstuetzeDefault
        End If
        If eingangsparameter_breiteRueckenstuetze < 0 Then
            eingangsparameter_breiteRueckenstuetze = -eingangsparameter_breiteRueckenstuetze
        End If

        If eingangsparameter_versatzRueckenstuetze = 0 Then
            eingangsparameter_versatzRueckenstuetze = versatzRueckenstuetzeDefault
        End If
        If eingangsparameter_versatzRueckenstuetze < 0 Then
            eingangsparameter_versatzRueckenstuetze = -eingangsparameter_versatzRueckenstuetze
        End If
        ' versatz must be settled before abtreppung, because the next limit subtracts it from
        ' bordhoehe.
        If eingangsparameter_versatzRueckenstuetze >= eingangsparameter_bordhoehe Then
            eingangsparameter_versatzRueckenstuetze = eingangsparameter_bordhoehe - 0.001
        End If

        If eingangsparameter_abtreppungRueckenstuetze = 0 Then
            eingangsparameter_abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        End If
        If eingangsparameter_abtreppungRueckenstuetze < 0 Then
            eingangsparameter_abtreppungRueckenstuetze = -eingangsparameter_abtreppungRueckenstuetze
        End If
        ' The step is kept smaller than the remaining height. With bordhoehe 0.3 and versatz 0.11,
        ' any value of 0.19 or more becomes 0.189.
        If eingangsparameter_abtreppungRueckenstuetze >= eingangsparameter_bordhoehe - eingangsparameter_versatzRueckenstuetze Then
            eingangsparameter_abtreppungRueckenstuetze = eingangsparameter_bordhoehe - eingangsparameter_versatzRueckenstuetze - 0.001
        End If

        ' Get the point and link collections from the state object for convenience.
        Dim pts As PointCollection = corridorState.Points
        ' pWi is a running offset and pHoe a running elevation. Both are reassigned before each
        ' point.
        Dim pWi, pHoe, pHoeUnten As Double


        pWi = 0
        pHoe = 0
        ' pHoeUnten is the common bottom line of every stone, -0.12 with defaults.
        pHoeUnten = -eingangsparameter_steinhoeheAussen

        ' ----------------------------------------------------------------------
        ' punkte erzeugen
        ' ----------------------------------------------------------------------
        Dim aPkt(2 * eingangsparameter_anzahlPflastersteine + 10) As Point


        ' bordkante
        aPkt(0) = pts.Add(pWi, pHoe, "")
        ' aPkt layout with n stones: even indices 0..2n are upper corners and odd indices 1..2n+1
        ' lower corners of the stone row. 2n+2..2n+6 outline the raised block, and 2n+7..2n+10 the
        ' back of the body.
        aPkt(1) = pts.Add(pWi, pHoeUnten, "")
        ' The two points at offset 0 receive codes p7 and p8.
        For i = 0 To 1
            Utilities.AddCodeToPoint(pts, aPkt(i).Index, points(6 + i))
        Next i


        ' fase
        ' -----------------------------------
        pWi = seitenvorfaktor * eingangsparameter_steinbreiteAussen
        ' This is the top level for all interior stone boundaries; it is -0.02 with the defaults.
        ' Only the two outer boundaries sit at elevation 0.
        pHoe = -eingangsparameter_steinhoeheAussen + eingangsparameter_steinhoeheMittig
        ' The first stone ends here, one outer width from offset 0.
        aPkt(2) = pts.Add(pWi, pHoe, "")
        aPkt(3) = pts.Add(pWi, pHoeUnten, "")


        'viereckige pflastersteine
        For k As Long = 1 To eingangsparameter_anzahlPflastersteine - 2
            ' Each pass adds one inner stone and stores its right edge as the pair 2k+2, 2k+3.
            ' With n = 3 there is one pass, ending at offset 0.2.
            pWi = pWi + seitenvorfaktor * eingangsparameter_steinbreiteInnen
            aPkt(2 * k + 2) = pts.Add(pWi, pHoe, "")
            aPkt(2 * k + 3) = pts.Add(pWi, pHoeUnten, "")
        Next

        ' mittlerer unterster pflasterstein
        ' ---------------------------------
        pWi = pWi + seitenvorfaktor * eingangsparameter_steinbreiteAussen
        ' The last stone has the outer width and rises back to 0. Its edge lies at
        ' 2*steinbreiteAussen + (n-2)*steinbreiteInnen, which is 0.3 with the defaults.
        pHoe = 0
        aPkt(2 * eingangsparameter_anzahlPflastersteine) = pts.Add(pWi, pHoe, "")
        ' The top and bottom corners of the row's far edge get codes p6 and p9.
        Utilities.AddCodeToPoint(pts, aPkt(2 * eingangsparameter_anzahlPflastersteine).Index, points(5))
        aPkt(2 * eingangsparameter_anzahlPflastersteine + 1) = pts.Add(pWi, pHoeUnten, "")
        Utilities.AddCodeToPoint(pts, aPkt(2 * eingangsparameter_anzahlPflastersteine + 1).Index, points(8))


        ' mittlerer oberster pflasterstein
        ' --------------------------------
        pHoe = eingangsparameter_auftrittshoehe - eingangsparameter_hoeheDerFase
        ' This corner shares the offset of aPkt(2n). With the defaults, auftrittshoehe -
        ' hoeheDerFase is 0, so the two points coincide.
        aPkt(2 * eingangsparameter_anzahlPflastersteine + 2) = pts.Add(pWi, pHoe, "")
        ' The sloped face ends breiteFase beyond the row's edge, at 0.33 and height 0.12 with the
        ' defaults.
        pWi = aPkt(2 * eingangsparameter_anzahlPflastersteine).Offset + seitenvorfaktor * eingangsparameter_breiteFase
        pHoe = eingangsparameter_auftrittshoehe
        aPkt(2 * eingangsparameter_anzahlPflastersteine + 3) = pts.Add(pWi, pHoe, "")
        For i = 0 To 1
            ' The index is reversed: aPkt(2n+2) gets p2 and aPkt(2n+3) gets p1.
            Utilities.AddCodeToPoint(pts, aPkt(2 * eingangsparameter_anzahlPflastersteine + 2 + i).Index, points(1 - i))
        Next i

        ' The block's back top corner is bordbreite from the row edge, at 0.45 with the defaults.
        pWi = aPkt(2 * eingangsparameter_anzahlPflastersteine).Offset + seitenvorfaktor * eingangsparameter_bordbreite
        aPkt(2 * eingangsparameter_anzahlPflastersteine + 4) = pts.Add(pWi, pHoe, "")
        ' The block's bottom is bordhoehe below its top: 0.12 - 0.3 = -0.18 with the defaults.
        pHoe = pHoe - eingangsparameter_bordhoehe
        aPkt(2 * eingangsparameter_anzahlPflastersteine + 5) = pts.Add(pWi, pHoe, "")

        'einschnitt rückenstütze
        pWi = aPkt(2 * eingangsparameter_anzahlPflastersteine + 2).Offset
        ' This corner lies under the row edge at the block's bottom, (0.3, -0.18). That is below
        ' the stones' underside at -0.12, so the block reaches deeper than the row.
        aPkt(2 * eingangsparameter_anzahlPflastersteine + 6) = pts.Add(pWi, pHoe, "")
        For i = 0 To 2
            ' aPkt(2n+4), (2n+5) and (2n+6) get p5, p4 and p3 respectively.
            Utilities.AddCodeToPoint(pts, aPkt(2 * eingangsparameter_anzahlPflastersteine + 4 + i).Index, points(4 - i))
        Next i

        ' rueckenstuetze außenkante
        ' --------------------------------
        pWi = 0
        ' The body's bottom at offset 0 lies dickeUnterbeton below the block's bottom: -0.18 - 0.2
        ' = -0.38.
        pHoe = pHoe - eingangsparameter_dickeUnterbeton
        aPkt(2 * eingangsparameter_anzahlPflastersteine + 7) = pts.Add(pWi, pHoe, "")

        ' The body extends breiteRueckenstuetze past the block's back face, to 0.55 with the
        ' defaults.
        pWi = aPkt(2 * eingangsparameter_anzahlPflastersteine + 4).Offset + seitenvorfaktor * eingangsparameter_breiteRueckenstuetze
        ' Math.Abs makes the drop depend only on distance, so a mirrored offset of -0.55 yields
        ' the same -0.38 - 0.025*0.55 = -0.39375.
        pHoe = pHoe + eingangsparameter_vorgabequerneigung * Math.Abs(pWi)
        aPkt(2 * eingangsparameter_anzahlPflastersteine + 8) = pts.Add(pWi, pHoe, "")

        ' The outer top of the back step is at 0.12 - 0.11 - 0.03 = -0.02 with the defaults.
        pHoe = eingangsparameter_auftrittshoehe - eingangsparameter_versatzRueckenstuetze - eingangsparameter_abtreppungRueckenstuetze
        aPkt(2 * eingangsparameter_anzahlPflastersteine + 9) = pts.Add(pWi, pHoe, "")

        ' The inner top of the step sits on the block's back face, at (0.45, 0.01). The pair 2n+9
        ' and 2n+10 forms the stepped top of the back.
        pWi = aPkt(2 * eingangsparameter_anzahlPflastersteine + 4).Offset
        pHoe = eingangsparameter_auftrittshoehe - eingangsparameter_versatzRueckenstuetze
        aPkt(2 * eingangsparameter_anzahlPflastersteine + 10) = pts.Add(pWi, pHoe, "")

        For i = 0 To 3
            ' The four back-outline points 2n+7..2n+10 get p10..p13.
            Utilities.AddCodeToPoint(pts, aPkt(2 * eingangsparameter_anzahlPflastersteine + 7 + i).Index, points(9 + i))
        Next i

        ' ----------------------------------------------------------------------
        ' Links erzeugen
        ' ----------------------------------------------------------------------

        Dim links As LinkCollection = corridorState.Links
        ' aErzLink layout: 0..n-1 are stone tops and n..2n-1 stone bottoms. 2n..3n are the
        ' vertical stone edges from left to right. 3n+1..3n+5 run around the block and 3n+5..3n+12
        ' around the body.
        Dim aErzLink() As Link
        Dim punktindexPaar(1) As Point

        ' This makes room for 3n+13 links, so index 3n+12 is the last.
        ReDim aErzLink(3 * eingangsparameter_anzahlPflastersteine + 12)

        ' pflastersteine links
        ' aLink 0 1
        For k As Long = 1 To eingangsparameter_anzahlPflastersteine
            ' Each top link runs from the stone's far corner back to its near corner. All top
            ' links get code l6.
            punktindexPaar(0) = aPkt(2 * k)
            punktindexPaar(1) = aPkt(2 * k - 2)
            aErzLink(k - 1) = links.Add(punktindexPaar, "")
            Utilities.AddCodeToLink(links, aErzLink(k - 1).Index, codestyles(5))
        Next k

        ' pflastersteine rechts
        For k As Long = 1 To eingangsparameter_anzahlPflastersteine
            ' The bottom links run outward and get code l8.
            punktindexPaar(0) = aPkt(2 * k - 1)
            punktindexPaar(1) = aPkt(2 * k + 1)
            aErzLink(k + eingangsparameter_anzahlPflastersteine - 1) = links.Add(punktindexPaar, "")
            Utilities.AddCodeToLink(links, aErzLink(k + eingangsparameter_anzahlPflastersteine - 1).Index, codestyles(7))
        Next k

        ' mittlerer unterster pflasterstein
        punktindexPaar(0) = aPkt(0)
        ' This outer edge at offset 0 is vertical edge number 2n and gets code l7. It becomes the
        ' first stone's left side in the shape loop.
        punktindexPaar(1) = aPkt(1)
        aErzLink(2 * eingangsparameter_anzahlPflastersteine) = links.Add(punktindexPaar, "")
        Utilities.AddCodeToLink(links, aErzLink(2 * eingangsparameter_anzahlPflastersteine).Index, codestyles(6))

        ' links flachbereich
        For k As Long = 1 To eingangsparameter_anzahlPflastersteine - 1
            ' The vertical edges between neighbouring stones are uncoded. Each one is shared by
            ' the two stone shapes on either side.
            punktindexPaar(0) = aPkt(2 * k)
            punktindexPaar(1) = aPkt(2 * k + 1)
            aErzLink(2 * eingangsparameter_anzahlPflastersteine + k) = links.Add(punktindexPaar, "")
        Next k

        ' mitte
        punktindexPaar(0) = aPkt(2 * eingangsparameter_anzahlPflastersteine)
        ' This is the row's last vertical edge, index 3n, and gets code l9.
        punktindexPaar(1) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 1)
        aErzLink(3 * eingangsparameter_anzahlPflastersteine) = links.Add(punktindexPaar, "")
        Utilities.AddCodeToLink(links, aErzLink(3 * eingangsparameter_anzahlPflastersteine).Index, codestyles(8))

        ' mittlerer oberster pflasterstein links
        punktindexPaar(0) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 6)
        ' Link 3n+1 runs up the block's front face from its bottom corner, where it meets the
        ' stone row.
        punktindexPaar(1) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 2)
        aErzLink(3 * eingangsparameter_anzahlPflastersteine + 1) = links.Add(punktindexPaar, "")

        ' Pflastermulde wegbegrenzen
        punktindexPaar(0) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 2)
        ' Link 3n+2 is the sloped corner and link 3n+3 the block's top.
        punktindexPaar(1) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 3)
        aErzLink(3 * eingangsparameter_anzahlPflastersteine + 2) = links.Add(punktindexPaar, "")

        punktindexPaar(0) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 3)
        punktindexPaar(1) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 4)
        aErzLink(3 * eingangsparameter_anzahlPflastersteine + 3) = links.Add(punktindexPaar, "")

        For i = 1 To 3
            ' Codes are assigned in reverse order: 3n+1 gets l3, 3n+2 gets l2 and 3n+3 gets l1.
            Utilities.AddCodeToLink(links, aErzLink(3 * eingangsparameter_anzahlPflastersteine + i).Index, codestyles(3 - i))
        Next i

        punktindexPaar(0) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 4)
        punktindexPaar(1) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 5)
        ' Links 3n+4, the back face, and 3n+5, the bottom, get l5 and l4.
        aErzLink(3 * eingangsparameter_anzahlPflastersteine + 4) = links.Add(punktindexPaar, "")
        punktindexPaar(0) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 5)
        punktindexPaar(1) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 6)
        aErzLink(3 * eingangsparameter_anzahlPflastersteine + 5) = links.Add(punktindexPaar, "")

        For i = 0 To 1
            Utilities.AddCodeToLink(links, aErzLink(3 * eingangsparameter_anzahlPflastersteine + 4 + i).Index, codestyles(4 - i))
        Next i

        ' rückenstuetze links
        punktindexPaar(0) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 6)
        punktindexPaar(1) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 1)
        ' Link 3n+6 drops from the row's underside to the block's bottom. Link 3n+7 spans the
        ' whole row underside in one link back to offset 0.
        aErzLink(3 * eingangsparameter_anzahlPflastersteine + 6) = links.Add(punktindexPaar, "")
        punktindexPaar(0) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 1)
        punktindexPaar(1) = aPkt(1)
        aErzLink(3 * eingangsparameter_anzahlPflastersteine + 7) = links.Add(punktindexPaar, "")

        ' unterbeton
        punktindexPaar(0) = aPkt(1)
        punktindexPaar(1) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 7)
        ' Link 3n+8 goes down the offset-0 side of the body to its bottom.
        aErzLink(3 * eingangsparameter_anzahlPflastersteine + 8) = links.Add(punktindexPaar, "")

        ' rechte rueckenstuetze
        For i = 1 To 3
            ' Links 3n+9..3n+11 follow the body's bottom, outer side and step top.
            punktindexPaar(0) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 6 + i)
            punktindexPaar(1) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 7 + i)
            aErzLink(3 * eingangsparameter_anzahlPflastersteine + 8 + i) = links.Add(punktindexPaar, "")
        Next i

        For i = 0 To 3
            ' Links 3n+8..3n+11 get codes l10..l13.
            Utilities.AddCodeToLink(links, aErzLink(3 * eingangsparameter_anzahlPflastersteine + 8 + i).Index, codestyles(9 + i))
        Next i

        punktindexPaar(0) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 10)
        punktindexPaar(1) = aPkt(2 * eingangsparameter_anzahlPflastersteine + 5)
        ' Link 3n+12 runs down the block's back face and closes the body outline. It is left
        ' uncoded.
        aErzLink(3 * eingangsparameter_anzahlPflastersteine + 12) = links.Add(punktindexPaar, "")

        ' ----------------------------------------------------------------------
        ' Shape erzeugen
        ' ----------------------------------------------------------------------

        Dim shapes As ShapeCollection = corridorState.Shapes
        ' The array is resized for each shape: 4 links per stone, 5 for the block and 8 for the
        ' body.
        Dim aErzShape() As Link
        ReDim aErzShape(3)

        ' pflastersteine
        For k As Long = 1 To eingangsparameter_anzahlPflastersteine
            ' Stone k is closed by its top, left vertical, bottom and right vertical. With n = 3,
            ' stone 1 uses links 0, 6, 3, 7 and stone 3 uses links 2, 8, 5, 9.
            aErzShape(0) = aErzLink(k - 1)
            aErzShape(1) = aErzLink(k + 2 * eingangsparameter_anzahlPflastersteine - 1)
            aErzShape(2) = aErzLink(k + eingangsparameter_anzahlPflastersteine - 1)
            aErzShape(3) = aErzLink(k + 2 * eingangsparameter_anzahlPflastersteine)
            shapes.Add(aErzShape, stringParams.Value("s3"))
        Next k

        ' mittlerer oberster Bereich
        ReDim aErzShape(4)
        ' The block loop runs 2n+6 → 2n+2 → 2n+3 → 2n+4 → 2n+5 → 2n+6.
        For i = 0 To 4
            aErzShape(i) = aErzLink(3 * eingangsparameter_anzahlPflastersteine + 1 + i)
        Next i
        shapes.Add(aErzShape, stringParams.Value("s1"))

        ' rückenstuetze
        ReDim aErzShape(7)
        ' The eight body links start with 3n+5, so the block's bottom is shared by both shapes.
        For i = 0 To 7
            aErzShape(i) = aErzLink(3 * eingangsparameter_anzahlPflastersteine + 5 + i)
        Next i
        shapes.Add(aErzShape, stringParams.Value("s2"))

        ' These calls repeat the registrations from GetInputParametersImplement with identical
        ' names and defaults. Any parameter added or renamed there must be changed here too.
        longParams.Add("Side", seiteDefault)
        doubleParams.Add("bordhoehe", bordhoeheDefault)
        doubleParams.Add("hoeheDerFase", hoeheDerFaseDefault)
        doubleParams.Add("auftrittshoehe", auftrittshoeheDefault)
        doubleParams.Add("bordbreite", bordbreiteDefault)
        doubleParams.Add("breiteFase", breiteFaseDefault)
        longParams.Add("anzahlPflastersteine", anzahlPflastersteineDefault)
        doubleParams.Add("steinhoeheMittig", steinhoeheMittigDefault)
        doubleParams.Add("steinhoeheAussen", steinhoeheAussenDefault)
        doubleParams.Add("steinbreiteAussen", steinbreiteAussenDefault)
        doubleParams.Add("steinbreiteInnen", steinbreiteInnenDefault)
        doubleParams.Add("dickeUnterbeton", dickeUnterbetonDefault)
        doubleParams.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        doubleParams.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        doubleParams.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        doubleParams.Add("vorgabequerneigung", vorgabequerneigungDefault)
        longParams.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        ' This refers to the same ParamsString collection that was already read above.
        stringParams = corridorState.ParamsString

        ' This uses the same l/p defaults as the registration loop, including the special values
        ' for l2 and l6.
        For i = 0 To 12
            Select Case i
                Case 1
                    stringParams.Add("l" & (i + 1).ToString(), "OK_Bordstein,Planung")
                Case 5
                    stringParams.Add("l" & (i + 1).ToString(), "OK_Pflastermulde,Planung")
                Case Else
                    stringParams.Add("l" & (i + 1).ToString(), "NONE")
            End Select
            stringParams.Add("p" & (i + 1).ToString(), "NONE")
        Next i

        stringParams.Add("s1", "Bordstein")
        stringParams.Add("s2", "Unterbeton")
        stringParams.Add("s3", "Pflastermulde")

        Return


    End Sub

End Class
