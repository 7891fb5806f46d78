' Builds a Civil 3D corridor subassembly for a chamfered curb sitting on a concrete bed.
' GetInputParametersImplement registers the side, ten doubles, a slope flag and the point, link
' and shape code strings, each with a constant default. DrawImplement reads these values back,
' replacing any that cannot be read, are zero or are negative, and clamps the dimensions against
' the curb height and width. It then adds nine points, two closed link rings and two shapes: one
' for the curb and one for the bed below and behind it. Finally it writes every parameter again
' under the same names and defaults used at registration.
Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.DatabaseServices

Public Class bordsteinFase
    Inherits SATemplate
#Region "Parameter"
    'Nur bei Default-Werten wird Dimensionen in System integriert

    Const seiteDefault As Integer = 0
    ''' <summary>
    ''' These constants do two jobs: they are the registered values, and they replace any read that
    ''' fails or returns 0. With them the curb is 0.30 high and 0.15 wide, and its top is 0.12 above
    ''' the attachment point.
    ''' </summary>
    Const bordhoeheDefault As Double = 0.3
    Const hoeheDerFaseDefault As Double = 0.12
    Const auftrittshoeheDefault As Double = 0.12
    Const bordbreiteDefault As Double = 0.15

    ''' <summary>
    ''' breiteFase is how far pT(0) sits from the front face, and hoeheDerFase is the drop from
    ''' pT(0) to pT(1). DrawImplement keeps the two below bordbreite and bordhoehe.
    ''' </summary>
    Const breiteFaseDefault As Double = 0.03
    Const dickeUnterbetonDefault As Double = 0.2
    Const breiteRueckenstuetzeDefault As Double = 0.1
    Const versatzRueckenstuetzeDefault As Double = 0.11
    Const abtreppungRueckenstuetzeDefault As Double = 0.03
    ''' <summary>
    ''' Rise per unit width. With the other defaults, -0.025 lowers pT(6) by 0.025 × 0.25 = 0.00625
    ''' relative to pT(5).
    ''' </summary>
    Const vorgabequerneigungDefault As Double = -0.025

    ''' <summary>
    ''' A long flag passed to Utilities.GetSlope together with the side. How it affects the slope is
    ''' decided inside that helper.
    ''' </summary>
    Const ueberhoehungsneigungVerwendenDefault As Integer = 0

#End Region

    ''' <summary>
    ''' Registers Side and the slope flag as longs, ten dimensions and the slope as doubles, and
    ''' l1..l9, p1..p9, s1 and s2 as strings.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetInputParametersImplement(corridorState)

        With corridorState.ParamsLong
            .Add("Side", seiteDefault)
        End With

        With corridorState.ParamsDouble
            'Werte bei Null bis Prob. auf Null setzen, damit Defaults in System weitergegeben werden
            .Add("bordhoehe", bordhoeheDefault)
            .Add("hoeheDerFase", hoeheDerFaseDefault)
            .Add("auftrittshoehe", auftrittshoeheDefault)
            .Add("bordbreite", bordbreiteDefault)
            .Add("breiteFase", breiteFaseDefault)
            .Add("dickeUnterbeton", dickeUnterbetonDefault)
            .Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
            .Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
            .Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
            .Add("vorgabequerneigung", vorgabequerneigungDefault)
        End With

        With corridorState.ParamsLong
            .Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
        End With

        With corridorState.ParamsString
            ' i runs from 0 to 8, so the names are l1..l9 and p1..p9. Only l2 (i = 1) gets a real
            ' code, and DrawImplement puts it on the chamfer link from pT(0) to pT(1).
            For i As Byte = 0 To 8
                If i = 1 Then
                    .Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")
                Else
                    .Add("l" & (i + 1).ToString, "NONE")
                End If
                .Add("p" & (i + 1).ToString, "NONE")
            Next
            .Add("s1", "Bordstein")
            .Add("s2", "Unterbeton")
        End With
    End Sub

    ''' <summary>
    ''' Reads and normalises the parameters, then adds points, links and shapes in that order. The
    ''' links need the point objects, and the shapes need the finished link arrays.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)


        '[] Eingabedaten aufbereiten  -----------------------------------------------------------------------------------------
        Dim prgLong As ParamLongCollection = corridorState.ParamsLong
        Dim prgDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim prgString As ParamStringCollection = corridorState.ParamsString

        Dim seite As Long
        ' If a read throws, the value falls back to its constant default instead of stopping the
        ' draw. The same pattern covers every parameter below.
        Try
            seite = prgLong.Value("Side")
        Catch
            seite = seiteDefault
        End Try
        Dim Richtung As SByte = 1
        Dim breiteRueckenstuetze As Double
        Dim ueberhoehungsneigungVerwenden As Long
        Dim x As Double
        Dim y As Double
        Dim i As Byte
        ' Side 1 mirrors every x coordinate to the negative side. Any other value, including the
        ' default 0, draws toward positive x.
        If seite = 1 Then
            Richtung = -1
        Else
            Richtung = 1
        End If

        Dim bordhoehe As Double
        Try
            bordhoehe = prgDouble.Value("bordhoehe")
        Catch
            bordhoehe = bordhoeheDefault
        End Try

        Dim hoeheDerFase As Double
        Try
            hoeheDerFase = prgDouble.Value("hoeheDerFase")
        Catch
            hoeheDerFase = hoeheDerFaseDefault
        End Try

        Dim auftrittshoehe As Double

        Try
            auftrittshoehe = prgDouble.Value("auftrittshoehe")
        Catch
            auftrittshoehe = auftrittshoeheDefault
        End Try

        Dim bordbreite As Double

        Try
            bordbreite = prgDouble.Value("bordbreite")
        Catch
            bordbreite = bordbreiteDefault
        End Try

        Dim breiteFase As Double
        Try
            breiteFase = prgDouble.Value("breiteFase")
        Catch
            breiteFase = breiteFaseDefault
        End Try

        Dim dickeUnterbeton As Double
        Try
            dickeUnterbeton = prgDouble.Value("dickeUnterbeton")
        Catch
            dickeUnterbeton = dickeUnterbetonDefault
        End Try

        Try
            breiteRueckenstuetze = prgDouble.Value("breiteRueckenstuetze")
        Catch
            breiteRueckenstuetze = breiteRueckenstuetzeDefault
        End Try

        Dim versatzRueckenstuetze As Double
        Try
            versatzRueckenstuetze = prgDouble.Value("versatzRueckenstuetze")
        Catch
            versatzRueckenstuetze = versatzRueckenstuetzeDefault
        End Try

        Dim abtreppungRueckenstuetze As Double
        Try
            abtreppungRueckenstuetze = prgDouble.Value("abtreppungRueckenstuetze")
        Catch
            abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        End Try

        Dim vorgabequerneigung As Double
        Try
            vorgabequerneigung = prgDouble.Value("vorgabequerneigung")
        Catch
            vorgabequerneigung = vorgabequerneigungDefault
        End Try

        Try
            ueberhoehungsneigungVerwenden = prgLong.Value("ueberhoehungsneigungVerwenden")
        Catch
            ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
        End Try
        ' The entered slope, the side and the flag go to GetSlope, and its return value replaces
        ' the entered slope. Only pT(6) uses the result.
        vorgabequerneigung = Utilities.GetSlope(seite, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)

        Dim linkCodes(8) As String
        Dim pointCodes(8) As String
        ' The fallbacks repeat the registration defaults, so l2 keeps its code even when its
        ' string cannot be read.
        For i = 0 To 8
            Try
                linkCodes(i) = prgString.Value("l" & (i + 1).ToString)
            Catch
                If i = 1 Then
                    linkCodes(i) = "OK_Bordstein,Planung"
                Else
                    linkCodes(i) = "NONE"
                End If
            End Try
            Try
                pointCodes(i) = prgString.Value("p" & (i + 1).ToString)
            Catch
                pointCodes(i) = "NONE"
            End Try
        Next

        '[] Defaultwerte -------------------------------------------------------------------------------------------------------
        If bordhoehe = 0 Then bordhoehe = bordhoeheDefault
        ' Zero is tested before the sign, so 0 becomes the default while a negative entry keeps
        ' its size (-0.25 becomes 0.25). bordhoehe is settled first because the later clamps
        ' compare against it.
        If bordhoehe < 0 Then bordhoehe = -bordhoehe
        If hoeheDerFase = 0 Then hoeheDerFase = hoeheDerFaseDefault
        If hoeheDerFase < 0 Then hoeheDerFase = -hoeheDerFase
        ' Keeps the chamfer 0.001 inside the curb height, so pT(1) stays above pT(2). For example,
        ' hoeheDerFase 0.35 with bordhoehe 0.3 becomes 0.299.
        If hoeheDerFase >= bordhoehe Then hoeheDerFase = bordhoehe - 0.001
        If auftrittshoehe = 0 Then auftrittshoehe = auftrittshoeheDefault
        If auftrittshoehe < 0 Then auftrittshoehe = -auftrittshoehe
        ' With auftrittshoehe held below bordhoehe, the curb bottom at auftrittshoehe - bordhoehe
        ' lies below the attachment point's y of 0.
        If auftrittshoehe >= bordhoehe Then auftrittshoehe = bordhoehe - 0.001
        If bordbreite = 0 Then bordbreite = bordbreiteDefault
        If bordbreite < 0 Then bordbreite = -bordbreite
        If breiteFase = 0 Then breiteFase = breiteFaseDefault
        If breiteFase < 0 Then breiteFase = -breiteFase
        ' pT(0) sits breiteFase out and pT(4) sits bordbreite out, so this clamp keeps the top
        ' edge from pT(4) to pT(0) at least 0.001 long.
        If breiteFase >= bordbreite Then breiteFase = bordbreite - 0.001
        If dickeUnterbeton = 0 Then dickeUnterbeton = dickeUnterbetonDefault
        If dickeUnterbeton < 0 Then dickeUnterbeton = -dickeUnterbeton
        If breiteRueckenstuetze = 0 Then breiteRueckenstuetze = breiteRueckenstuetzeDefault
        If breiteRueckenstuetze < 0 Then breiteRueckenstuetze = -breiteRueckenstuetze
        If versatzRueckenstuetze = 0 Then versatzRueckenstuetze = versatzRueckenstuetzeDefault
        If versatzRueckenstuetze < 0 Then versatzRueckenstuetze = -versatzRueckenstuetze
        ' pT(8) sits at auftrittshoehe - versatzRueckenstuetze. Keeping versatzRueckenstuetze
        ' below bordhoehe keeps pT(8) above the curb bottom at pT(3).
        If versatzRueckenstuetze >= bordhoehe Then versatzRueckenstuetze = bordhoehe - 0.001
        If abtreppungRueckenstuetze = 0 Then abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        If abtreppungRueckenstuetze < 0 Then abtreppungRueckenstuetze = -abtreppungRueckenstuetze
        ' The step must fit in the height left below pT(8), which is 0.3 - 0.11 = 0.19 with
        ' defaults. An entry of 0.25 becomes 0.189, placing pT(7) at 0.12 - 0.11 - 0.189 = -0.179,
        ' just above the curb bottom at -0.18.
        If abtreppungRueckenstuetze >= bordhoehe - versatzRueckenstuetze Then abtreppungRueckenstuetze = bordhoehe - versatzRueckenstuetze - 0.001

        '[] Punkte zeichnen ---------------------------------------------------------------------------------------------------
        Dim points As PointCollection = corridorState.Points
        x = 0
        y = 0
        Dim pT(8) As Autodesk.Civil.DatabaseServices.Point
        ' With defaults and Richtung 1 the curb corners are pT(0) (0.03, 0.12), pT(1) (0, 0),
        ' pT(2) (0, -0.18), pT(3) (0.15, -0.18) and pT(4) (0.15, 0.12). Points are added without
        ' codes and coded afterwards.
        x = Richtung * breiteFase : y = auftrittshoehe : pT(0) = points.Add(x, y, "")
        x = 0 : y = auftrittshoehe - hoeheDerFase : pT(1) = points.Add(x, y, "")
        y = auftrittshoehe - bordhoehe : pT(2) = points.Add(x, y, "")
        x = Richtung * bordbreite : pT(3) = points.Add(x, y, "")
        y = auftrittshoehe : pT(4) = points.Add(x, y, "")
        ' pT(5) lies under the front face, dickeUnterbeton below the curb bottom: -0.18 - 0.2 =
        ' -0.38 with defaults.
        x = 0 : y = auftrittshoehe - bordhoehe - dickeUnterbeton : pT(5) = points.Add(x, y, "")
        ' pT(6) sits bordbreite + breiteRueckenstuetze out and drops by the slope over that width.
        ' The y term does not use Richtung, so both sides drop by the same amount: 0.00625 with
        ' defaults, giving -0.38625.
        x = Richtung * (bordbreite + breiteRueckenstuetze) : y = y + vorgabequerneigung * (bordbreite + breiteRueckenstuetze) : pT(6) = points.Add(x, y, "")
        ' pT(7) and pT(8) form the stepped back support. With defaults they land at (0.25, -0.02)
        ' and (0.15, 0.01).
        y = auftrittshoehe - versatzRueckenstuetze - abtreppungRueckenstuetze : pT(7) = points.Add(x, y, "")
        x = Richtung * bordbreite : y = auftrittshoehe - versatzRueckenstuetze : pT(8) = points.Add(x, y, "")

        ' Codes follow the pT order, so p1 goes to pT(0) and p9 to pT(8).
        For i = 0 To 8
            Utilities.AddCodeToPoint(points, pT(i).Index, pointCodes(i))
        Next

        '[] Links zeichnen ---------------------------------------------------------------------------------------------------------
        '[][] Linkdefinitionen 
        Dim links As LinkCollection = corridorState.Links
        Dim linksSeite(4) As Autodesk.Civil.DatabaseServices.Link
        Dim rechtsSeite(5) As Autodesk.Civil.DatabaseServices.Link

        '[][] Linken Seite zeichnen 
        Dim l As Byte
        ' Starting with the top edge from pT(4) to pT(0) lets the loop close the ring. linksSeite
        ' then runs pT(4), pT(0), pT(1), pT(2), pT(3) and back to pT(4).
        linksSeite(0) = links.Add(pT(4), pT(0), "")
        For l = 0 To 3
            linksSeite(l + 1) = links.Add(pT(l), pT(l + 1), "") 'Verbinde Punkt i mit i + 1 in i = 0 .. 3
        Next

        ' l1 goes to the top edge, l2 to the chamfer, l3 to the front face, l4 to the bottom and
        ' l5 to the back face.
        For i = 0 To 4
            Utilities.AddCodeToLink(links, linksSeite(i).Index, linkCodes(i))
        Next

        '[][] Rechte Seite zeichnen 
        rechtsSeite(0) = links.Add(pT(2), pT(5), "")
        ' The bed ring runs from pT(2) down to pT(5), out to pT(6), up to pT(7), across to pT(8),
        ' and then closes through pT(3) back to pT(2). It runs along the curb's bottom edge in the
        ' opposite direction.
        rechtsSeite(1) = links.Add(pT(5), pT(6), "")
        rechtsSeite(2) = links.Add(pT(6), pT(7), "")
        rechtsSeite(3) = links.Add(pT(7), pT(8), "")

        For i = 0 To 3
            Utilities.AddCodeToLink(links, rechtsSeite(i).Index, linkCodes(i + 5))
        Next
        ' These two closing links take no code, because l6 to l9 only cover rechtsSeite(0) to
        ' rechtsSeite(3).
        rechtsSeite(4) = links.Add(pT(8), pT(3), "")
        rechtsSeite(5) = links.Add(pT(3), pT(2), "")

        '[] Shapes zeichnen --------------------------------------------------------------------------------------------------------
        Dim shapes As ShapeCollection = corridorState.Shapes
        ' Each shape takes one whole closed link array: s1 names the curb ring and s2 the bed
        ' ring.
        shapes.Add(linksSeite, prgString.Value("s1"))
        shapes.Add(rechtsSeite, prgString.Value("s2"))

        '[] Alte Variablenwerte löschen und neue schreiben -------------------------------------------------------------------------
        With corridorState.ParamsLong
            ' Writes back the constant defaults rather than the values read above, using the same
            ' names as GetInputParametersImplement.
            .Add("Side", seiteDefault)
        End With

        With corridorState.ParamsDouble
            'Werte bei Null bis Prob. auf Null setzen, damit Defaults in System weitergegeben werden
            .Add("bordhoehe", bordhoeheDefault)
            .Add("hoeheDerFase", hoeheDerFaseDefault)
            .Add("auftrittshoehe", auftrittshoeheDefault)
            .Add("bordbreite", bordbreiteDefault)
            .Add("breiteFase", breiteFaseDefault)
            .Add("dickeUnterbeton", dickeUnterbetonDefault)
            .Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
            .Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
            .Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
            .Add("vorgabequerneigung", vorgabequerneigungDefault)
        End With

        With corridorState.ParamsLong
            .Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
        End With

        With corridorState.ParamsString
            ' The same l/p naming as at registration: l2 gets the code and the others get NONE.
            For i = 0 To 8
                If i = 1 Then
                    .Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")
                Else
                    .Add("l" & (i + 1).ToString, "NONE")
                End If
                .Add("p" & (i + 1).ToString, "NONE")
            Next
            .Add("s1", "Bordstein")
            .Add("s2", "Unterbeton")
        End With
    End Sub
End Class
