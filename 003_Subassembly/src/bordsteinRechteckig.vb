' Builds a Civil 3D corridor subassembly for a rectangular curb on a concrete bed.
' GetInputParametersImplement registers the side, eight doubles, a slope flag and the codes
' l1..l8, p1..p8, s1 and s2, each with a constant default. DrawImplement reads every value with a
' fallback and lets Utilities.GetSlope adjust the slope. It then normalises and clamps the
' dimensions and adds eight points, a four-link curb ring, a six-link bed ring and two shapes. It
' finishes by writing every parameter again with its constant default.
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

Public Class bordsteinRechteckig

    Inherits SATemplate
#Region "Parameter"
    'Nur bei Default-Werten wird Dimensionen in System integriert

    Const seiteDefault As Integer = 0
    ''' <summary>
    ''' With these defaults the curb is 0.25 high and 0.10 wide, and its top is 0.03 above the
    ''' attachment point, so pT(1) sits at -0.22.
    ''' </summary>
    Const bordhoeheDefault As Double = 0.25
    Const auftrittshoeheDefault As Double = 0.03
    Const bordbreiteDefault As Double = 0.1

    Const dickeUnterbetonDefault As Double = 0.2
    Const breiteRueckenstuetzeDefault As Double = 0.1
    ''' <summary>
    ''' versatz 0.09 and abtreppung 0.03 place the back support points pT(7) and pT(6) at y -0.06
    ''' and -0.09.
    ''' </summary>
    Const versatzRueckenstuetzeDefault As Double = 0.09
    Const abtreppungRueckenstuetzeDefault As Double = 0.03
    ''' <summary>
    ''' Over the 0.2 width from pT(4) to pT(5), -0.025 lowers pT(5) by 0.005.
    ''' </summary>
    Const vorgabequerneigungDefault As Double = -0.025

    Const ueberhoehungsneigungVerwendenDefault As Integer = 0

#End Region

    ''' <summary>
    ''' Registers Side and the slope flag as longs, the eight doubles, and l1..l8, p1..p8, s1 and s2
    ''' as strings.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetInputParametersImplement(corridorState)
        With corridorState.ParamsLong
            .Add("Side", seiteDefault)
        End With

        With corridorState.ParamsDouble
            'Werte bei Null bis Prob. auf Null setzen, damit Defaults in System weitergegeben werden
            .Add("bordhoehe", bordhoeheDefault)
            .Add("auftrittshoehe", auftrittshoeheDefault)
            .Add("bordbreite", bordbreiteDefault)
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
            ' Only l1 (i = 0) gets a real code. DrawImplement puts it on the top edge from pT(3)
            ' to pT(0).
            For i As Byte = 0 To 7
                If i = 0 Then
                    .Add("l1", "OK_Bordstein,Planung")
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
    ''' Here the slope and the dimension checks run before the code strings are read, and neither
    ''' step depends on the other. The points, links and shapes follow in that order.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)

        '[] Eingabedaten aufbereiten  -----------------------------------------------------------------------------------------
        Dim prgLong As ParamLongCollection = corridorState.ParamsLong
        Dim prgDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim prgString As ParamStringCollection = corridorState.ParamsString

        Dim seite As Long
        ' If a read throws, the value falls back to its constant default. Every parameter below
        ' follows the same pattern.
        Try
            seite = prgLong.Value("Side")
        Catch
            seite = seiteDefault
        End Try
        Dim Richtung As SByte = 1
        Dim x As Double
        Dim y As Double
        Dim breiteRueckenstuetze As Double
        Dim ueberhoehungsneigungVerwenden As Long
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

        ' GetSlope's return value replaces the entered slope, and pT(5) is the only point that
        ' uses it.
        vorgabequerneigung = Utilities.GetSlope(seite, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)

        '[] Defaultwerte -------------------------------------------------------------------------------------------------------
        If bordhoehe = 0 Then bordhoehe = bordhoeheDefault
        ' Zero is tested before the sign, so 0 becomes the default while a negative entry keeps
        ' its size. bordhoehe is settled first because the later clamps compare against it.
        If bordhoehe < 0 Then bordhoehe = -bordhoehe
        If auftrittshoehe = 0 Then auftrittshoehe = auftrittshoeheDefault
        If auftrittshoehe < 0 Then auftrittshoehe = -auftrittshoehe
        ' For example, auftrittshoehe 0.3 with bordhoehe 0.25 becomes 0.249, which leaves pT(1) at
        ' -0.001, still below the attachment point.
        If auftrittshoehe >= bordhoehe Then auftrittshoehe = bordhoehe - 0.001
        If bordbreite = 0 Then bordbreite = bordbreiteDefault
        If bordbreite < 0 Then bordbreite = -bordbreite
        If dickeUnterbeton = 0 Then dickeUnterbeton = dickeUnterbetonDefault
        If dickeUnterbeton < 0 Then dickeUnterbeton = -dickeUnterbeton
        If breiteRueckenstuetze = 0 Then breiteRueckenstuetze = breiteRueckenstuetzeDefault
        If breiteRueckenstuetze < 0 Then breiteRueckenstuetze = -breiteRueckenstuetze
        If versatzRueckenstuetze = 0 Then versatzRueckenstuetze = versatzRueckenstuetzeDefault
        If versatzRueckenstuetze < 0 Then versatzRueckenstuetze = -versatzRueckenstuetze
        ' pT(7) sits at auftrittshoehe - versatzRueckenstuetze, so this clamp keeps it above the
        ' curb bottom at pT(2).
        If versatzRueckenstuetze >= bordhoehe Then versatzRueckenstuetze = bordhoehe - 0.001
        If abtreppungRueckenstuetze = 0 Then abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        If abtreppungRueckenstuetze < 0 Then abtreppungRueckenstuetze = -abtreppungRueckenstuetze
        ' The step must fit below pT(7): 0.25 - 0.09 = 0.16. An entry of 0.2 becomes 0.159, so
        ' pT(6) lands at 0.03 - 0.09 - 0.159 = -0.219, just above -0.22.
        If abtreppungRueckenstuetze >= bordhoehe - versatzRueckenstuetze Then abtreppungRueckenstuetze = bordhoehe - versatzRueckenstuetze - 0.001

        Dim linkCodes(7) As String
        Dim pointCodes(7) As String
        ' The fallbacks match the registration defaults, so l1 keeps its code when its string
        ' cannot be read.
        For i = 0 To 7
            Try
                linkCodes(i) = prgString.Value("l" & (i + 1).ToString)
            Catch
                If i = 0 Then
                    linkCodes(0) = "OK_Bordstein,Planung"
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

        '[] Punkte zeichnen ---------------------------------------------------------------------------------------------------
        Dim points As PointCollection = corridorState.Points
        x = 0
        y = 0
        Dim pT(7) As Autodesk.Civil.DatabaseServices.Point

        ' With defaults and Richtung 1: pT(0) (0, 0.03), pT(1) (0, -0.22), pT(2) (0.1, -0.22) and
        ' pT(3) (0.1, 0.03). pT(1)'s y is taken relative to pT(0).
        y = auftrittshoehe            : pT(0) = points.Add(x, y, "")
        y = y - bordhoehe             : pT(1) = points.Add(x, y, "")
        x = Richtung * bordbreite     : pT(2) = points.Add(x, y, "")
        y = auftrittshoehe            : pT(3) = points.Add(x, y, "")
        ' pT(4) lies under the front face, dickeUnterbeton below the curb bottom: -0.42 with
        ' defaults.
        x = 0                         : y = auftrittshoehe - bordhoehe - dickeUnterbeton : pT(4) = points.Add(x, y, "")
        ' pT(5) sits bordbreite + breiteRueckenstuetze = 0.2 out. Its drop does not use Richtung,
        ' so both sides give -0.425 with defaults.
        x = Richtung * (bordbreite + breiteRueckenstuetze)
        y = y + vorgabequerneigung * (bordbreite + breiteRueckenstuetze)
        pT(5) = points.Add(x, y, "")
        ' pT(6) (0.2, -0.09) and pT(7) (0.1, -0.06) form the stepped back support.
        y = auftrittshoehe - versatzRueckenstuetze - abtreppungRueckenstuetze : pT(6) = points.Add(x, y, "")
        x = Richtung * bordbreite     : y = auftrittshoehe - versatzRueckenstuetze     : pT(7) = points.Add(x, y, "")

        ' Codes follow the pT order: p1 goes to pT(0) and p8 to pT(7).
        For i = 0 To 7
            Utilities.AddCodeToPoint(points, pT(i).Index, pointCodes(i))
        Next

        '[] Links zeichnen ---------------------------------------------------------------------------------------------------------
        '[][] Linkdefinitionen
        Dim links As LinkCollection = corridorState.Links
        Dim twoPoints(1) As Autodesk.Civil.DatabaseServices.Point
        ' twoPoints is refilled with each link's start and end before each Add. The curb ring runs
        ' pT(3) to pT(0) along the top, down the front to pT(1), along the bottom to pT(2) and
        ' back up to pT(3).
        Dim linksSeite(3) As Autodesk.Civil.DatabaseServices.Link
        Dim rechtsSeite(5) As Autodesk.Civil.DatabaseServices.Link

        '[][] Linken Seite zeichnen
        twoPoints(0) = pT(3) : twoPoints(1) = pT(0) : linksSeite(0) = links.Add(twoPoints, "")
        twoPoints(0) = pT(0) : twoPoints(1) = pT(1) : linksSeite(1) = links.Add(twoPoints, "")
        twoPoints(0) = pT(1) : twoPoints(1) = pT(2) : linksSeite(2) = links.Add(twoPoints, "")
        twoPoints(0) = pT(2) : twoPoints(1) = pT(3) : linksSeite(3) = links.Add(twoPoints, "")

        ' l1 goes to the top edge, l2 to the front face, l3 to the bottom and l4 to the back face.
        For i = 0 To 3
            Utilities.AddCodeToLink(links, linksSeite(i).Index, linkCodes(i))
        Next

        '[][] Rechte Seite zeichnen
        twoPoints(0) = pT(1) : twoPoints(1) = pT(4)  : rechtsSeite(0) = links.Add(twoPoints, "")
        twoPoints(0) = pT(4) : twoPoints(1) = pT(5)  : rechtsSeite(1) = links.Add(twoPoints, "")
        twoPoints(0) = pT(5) : twoPoints(1) = pT(6)  : rechtsSeite(2) = links.Add(twoPoints, "")
        twoPoints(0) = pT(6) : twoPoints(1) = pT(7)  : rechtsSeite(3) = links.Add(twoPoints, "")

        ' The bed ring runs pT(1), pT(4), pT(5), pT(6), pT(7), pT(2) and back to pT(1). l5..l8
        ' code its first four links, while the two closing links added below get no code.
        For i = 0 To 3
            Utilities.AddCodeToLink(links, rechtsSeite(i).Index, linkCodes(i + 4))
        Next
        twoPoints(0) = pT(7) : twoPoints(1) = pT(2)  : rechtsSeite(4) = links.Add(twoPoints, "")
        twoPoints(0) = pT(2) : twoPoints(1) = pT(1)  : rechtsSeite(5) = links.Add(twoPoints, "")

        '[] Shapes zeichnen --------------------------------------------------------------------------------------------------------
        Dim shapes As ShapeCollection = corridorState.Shapes
        ' Each shape takes one whole closed link array: s1 names the curb ring and s2 the bed
        ' ring.
        shapes.Add(linksSeite, prgString.Value("s1"))
        shapes.Add(rechtsSeite, prgString.Value("s2"))

        '[] Alte Variablenwerte löschen und neue schreiben -------------------------------------------------------------------------
        With corridorState.ParamsLong
            ' This list must stay in step with GetInputParametersImplement.
            .Add("Side", seiteDefault)
        End With

        ' The doubles are rewritten with their constants, not with the normalised values used for
        ' drawing.
        With corridorState.ParamsDouble
            'Werte bei Null bis Prob. auf Null setzen, damit Defaults in System weitergegeben werden
            .Add("bordhoehe", bordhoeheDefault)
            .Add("auftrittshoehe", auftrittshoeheDefault)
            .Add("bordbreite", bordbreiteDefault)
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
            ' As at registration, only l1 gets the code, and every p entry is NONE.
            For i = 0 To 7
                If i = 0 Then
                    .Add("l1", "OK_Bordstein,Planung")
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
