' Builds a corridor cross-section of a concrete gutter, a curb beside it, and a concrete base
' under and behind both. GetInputParametersImplement registers each numeric and string parameter
' with its default. DrawImplement reads the parameters back, falling back to the same defaults
' when a lookup throws, and clamps them into a consistent geometry. It then adds 20 points, 22
' links and three shapes to the corridor state. Offsets start at 0 on the gutter's edge away from
' the curb, at elevation 0 on the gutter top. All offsets are multiplied by S, so Side 1 puts the
' whole section at negative offsets.
Option Explicit On
Option Strict On

Imports System.Math

Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports Autodesk.Civil.Runtime

''' <summary>
''' Each default constant is registered as the parameter value and is the fallback when a read
''' fails; most lengths also take it when the input is zero.
''' </summary>
Public Class KombinationBordRechteckigBetonmulde
    Inherits SATemplate

#Region "Deklarationen"

    'Subassembly-Parameter (Fall, dass kein Wert übergeben wird)
    Private Const seiteDefault As Integer = 0
    Private Const bordhoeheDefault As Double = 0.3
    Private Const auftrittshoeheDefault As Double = 0.12
    Private Const bordbreiteDefault As Double = 0.15
    Private Const muldenhoeheDefault As Double = 0.15
    Private Const muldentiefeDefault As Double = 0.03
    Private Const muldenbreiteDefault As Double = 0.4
    Private Const seitenbreiteDefault As Double = 0.03
    Private Const dickeUnterbetonDefault As Double = 0.2
    Private Const breiteRueckenstuetzeDefault As Double = 0.1
    Private Const versatzRueckenstuetzeDefault As Double = 0.11
    Private Const abtreppungRueckenstuetzeDefault As Double = 0.03
    ''' <summary>
    ''' Slope as rise over run. The default of -0.025 over the default run of 0.65 lowers the base
    ''' bottom by 0.01625.
    ''' </summary>
    Private Const vorgabequerneigungDefault As Double = -0.025
    Private Const ueberhoehungsneigungVerwendenDefault As Integer = 0

#End Region


#Region "Methoden"

    ''' <summary>
    ''' Registers the parameters after the base class's own, under the names DrawImplement reads.
    ''' Side and ueberhoehungsneigungVerwenden are longs; the dimensions and slope are doubles.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetInputParametersImplement(corridorState)
        Dim params As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim paramd As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble

        params.Add("Side", seiteDefault)
        paramd.Add("bordhoehe", bordhoeheDefault)
        paramd.Add("auftrittshoehe", auftrittshoeheDefault)
        paramd.Add("bordbreite", bordbreiteDefault)
        paramd.Add("muldenhoehe", muldenhoeheDefault)
        paramd.Add("muldentiefe", muldentiefeDefault)
        paramd.Add("muldenbreite", muldenbreiteDefault)
        paramd.Add("seitenbreite", seitenbreiteDefault)
        paramd.Add("dickeUnterbeton", dickeUnterbetonDefault)
        paramd.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        paramd.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        paramd.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        paramd.Add("vorgabequerneigung", vorgabequerneigungDefault)
        params.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        Dim paramc As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString
        ' Index 1 is skipped, so the names run l1, l3 … l13 and p1, p3 … p13. l1 and l6 get their
        ' own default code strings; every other name defaults to NONE.
        For i As Byte = 0 To 12
            If Not i = 1 Then
                Select Case i
                    Case 0 : paramc.Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")
                    Case 5 : paramc.Add("l" & (i + 1).ToString, "OK_Fertigteilmulde,Planung")
                    Case Else : paramc.Add("l" & (i + 1).ToString, "NONE")
                End Select
                paramc.Add("p" & (i + 1).ToString, "NONE")
            End If
        Next
        ' s1, s2 and s3 are the codes for the curb, base and gutter shapes.
        paramc.Add("s1", "Bordstein")
        paramc.Add("s2", "Unterbeton")
        paramc.Add("s3", "Fertigteilmulde")
    End Sub

    ''' <summary>
    ''' The order is read, clamp, add points, link them, then group links into shapes. The shape
    ''' arrays pick links by ca index, so renumbering links must be repeated there.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        Dim params As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim paramd As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim paramc As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString
        Dim Es As Long
        Try
            Es = params.Value("Side")
        Catch
            Es = seiteDefault
        End Try

        'Eingabeparameter
        Dim S As Integer = 1
        If Es = 1 Then S = -1

        Dim Hb0, Bmh, Ka, Du, T, WmH, WmS, Hm As Double
        Dim Br, Va, At, Vq As Double
        Try
            Hb0 = paramd.Value("bordhoehe")
        Catch
            Hb0 = bordhoeheDefault
        End Try

        Try
            Bmh = paramd.Value("auftrittshoehe")
        Catch
            Bmh = auftrittshoeheDefault
        End Try

        Try
            Ka = paramd.Value("bordbreite")
        Catch
            Ka = bordbreiteDefault
        End Try

        Try
            Hm = paramd.Value("muldenhoehe")
        Catch
            Hm = muldenhoeheDefault
        End Try

        Try
            T = paramd.Value("muldentiefe")
        Catch
            T = muldentiefeDefault
        End Try

        Try
            WmH = paramd.Value("muldenbreite")
        Catch
            WmH = muldenbreiteDefault
        End Try

        Try
            WmS = paramd.Value("seitenbreite")
        Catch
            WmS = seitenbreiteDefault
        End Try

        Try
            Du = paramd.Value("dickeUnterbeton")
        Catch
            Du = dickeUnterbetonDefault
        End Try

        Try
            Br = paramd.Value("breiteRueckenstuetze")
        Catch
            Br = breiteRueckenstuetzeDefault
        End Try

        Try
            Va = paramd.Value("versatzRueckenstuetze")
        Catch
            Va = versatzRueckenstuetzeDefault
        End Try

        Try
            At = paramd.Value("abtreppungRueckenstuetze")
        Catch
            At = abtreppungRueckenstuetzeDefault
        End Try

        Try
            Vq = paramd.Value("vorgabequerneigung")
        Catch
            Vq = vorgabequerneigungDefault
        End Try

        Dim ueberhoehungsneigungVerwenden As Long
        Try
            ueberhoehungsneigungVerwenden = params.Value("ueberhoehungsneigungVerwenden")
        Catch
            ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
        End Try

        ' Vq becomes whatever Utilities.GetSlope returns for this side, flag and corridor state,
        ' with the entered slope passed in.
        Vq = Utilities.GetSlope(Es, ueberhoehungsneigungVerwenden, corridorState, Vq)


        ' lc and pc are indexed by parameter number minus one, so lc(5) holds l6; entry 1 is never
        ' filled.
        Dim lc(12) As String
        Dim pc(12) As String
        For i As Byte = 0 To 12
            If Not i = 1 Then
                Try
                    lc(i) = paramc.Value("l" & (i + 1).ToString)
                Catch
                    Select Case i
                        Case 0 : lc(i) = "OK_Bordstein,Planung"
                        Case 5 : lc(i) = "OK_Fertigteilmulde,Planung"
                        Case Else : lc(i) = "NONE"
                    End Select
                End Try

                Try
                    pc(i) = paramc.Value("p" & (i + 1).ToString)
                Catch
                    pc(i) = "NONE"
                End Try
            End If
        Next

        'Kontrolle der Eingabeparameter
        If Hb0 = 0 Then Hb0 = bordhoeheDefault
        If Hb0 < 0 Then Hb0 = -Hb0
        If Bmh = 0 Then Bmh = auftrittshoeheDefault
        If Bmh < 0 Then Bmh = -Bmh
        ' The curb bottom lies at Bmh - Hb0, so Bmh must stay below Hb0; for example, Hb0 0.3 with
        ' Bmh 0.5 gives Bmh 0.299.
        If Bmh >= Hb0 Then Bmh = Hb0 - 0.001
        If Ka = 0 Then Ka = bordbreiteDefault
        If Ka < 0 Then Ka = -Ka
        If Du = 0 Then Du = dickeUnterbetonDefault
        If Du < 0 Then Du = -Du
        If Hm = 0 Then Hm = muldenhoeheDefault
        If Hm < 0 Then Hm = -Hm
        ' Keeps the gutter underside -Hm above the base bottom at Bmh - Hb0 - Du. With the
        ' defaults the limit is 0.3 + 0.2 - 0.12 = 0.38.
        If Hm >= Hb0 + Du - Bmh Then Hm = Hb0 + Du - Bmh - 0.001
        ' Zero is allowed here and selects the flat bottom. T stays below Hm so the gutter
        ' keeps material under its lowest point.
        If T < 0 Then T = -T
        If T >= Hm Then T = Hm - 0.001

        If WmH = 0 Then WmH = muldenbreiteDefault
        If WmH < 0 Then WmH = -WmH
        If WmH < Hm Then WmH = Hm
        If WmS = 0 Then WmS = seitenbreiteDefault
        If WmS < 0 Then WmS = -WmS
        ' This cap keeps the trough span WmH - 2*WmS at zero or more. Hitting the cap exactly
        ' selects the first profile branch below.
        If WmS > WmH * 0.5 Then WmS = WmH * 0.5

        If Br = 0 Then Br = breiteRueckenstuetzeDefault
        If Br < 0 Then Br = -Br
        If Va = 0 Then Va = versatzRueckenstuetzeDefault
        If Va < 0 Then Va = -Va
        ' Va and At together stay below Hb0, so the back support stays above the curb bottom. With
        ' the defaults, cp(19) sits at 0.12 - 0.11 = 0.01 and cp(18) at -0.02.
        If Va >= Hb0 Then Va = Hb0 - 0.001
        If At = 0 Then At = abtreppungRueckenstuetzeDefault
        If At < 0 Then At = -At
        If At >= Hb0 - Va Then At = Hb0 - Va - 0.001

        'Datenbankobjekte
        Dim corridorPoints As PointCollection = corridorState.Points
        Dim corridorLinks As LinkCollection = corridorState.Links
        Dim corridorShapes As ShapeCollection = corridorState.Shapes

        'Punkte
        Dim L, Hx As Double
        Dim cp(19) As Point

        ' cp(0) to cp(7) trace the trough from S*(WmH - WmS) to S*WmS, both ends at elevation 0.
        ' The branch decides where the six points between them go.
        L = S * (WmH - WmS)
        Hx = 0.0#
        cp(0) = corridorPoints.Add(L, Hx, "")
        ' With no trough width left, all six inner points sit on cp(0), which keeps the point and
        ' link counts fixed.
        If WmS = WmH * 0.5 Then
            For i As Byte = 1 To 6
                cp(i) = corridorPoints.Add(L, Hx, "")
            Next
        ElseIf T = 0.0# Then
            Dim Lm As Double = (WmH - 2 * WmS) / 7
            For i As Byte = 1 To 6
                L = L - S * Lm
                cp(i) = corridorPoints.Add(L, Hx, "")
            Next
        ElseIf T <= WmH / 2 - WmS Then
            Dim l0, Hy0, Rm, Wm, dW As Double
            l0 = WmH * 0.5
            Hy0 = (WmH * 0.5 - WmS) ^ 2 / (2 * T) - T / 2
            Rm = Hy0 + T
            ' At this start angle Cos(Wm)*Rm equals c, the outer edge. Seven steps of dW reach the
            ' mirrored inner edge, and the loop stops after six. Defaults: c 0.17, Hy0 ≈ 0.4667,
            ' Rm ≈ 0.4967, Wm ≈ 1.221, dW ≈ 0.0998.
            Wm = Acos((WmH * 0.5 - WmS) / Rm)
            dW = 2 * (PI / 2 - Wm) / 7
            For i As Byte = 1 To 6
                Wm = Wm + dW
                ' l0 is unsigned and S scales the whole sum, so mirroring keeps the arc. Hx stays
                ' between 0 and -T.
                L = S * (l0 + Cos(Wm) * Rm)
                Hx = Hy0 - Sin(Wm) * Rm
                cp(i) = corridorPoints.Add(L, Hx, "")
            Next
        Else
            Dim Lm As Double = (WmH - 2 * WmS) / 7
            For i As Byte = 1 To 6
                L = L - S * Lm
                ' Because S² = 1, the formula holds on both sides. Example with WmH 0.4, WmS 0.03
                ' and T 0.2: at L = 0.2 the bracket is -0.0289, so Hx = 0.8 * -0.0289 / 0.1156 =
                ' -0.2.
                Hx = (4 * T * L ^ 2 - S * (4 * WmH * T) * L + 4 * (WmH - WmS) * WmS * T) / (WmH - 2 * WmS) ^ 2
                cp(i) = corridorPoints.Add(L, Hx, "")
            Next
        End If
        L = S * WmS
        Hx = 0.0#
        cp(7) = corridorPoints.Add(L, Hx, "")
        ' cp(8) to cp(11) are the gutter corners: inner top, inner bottom and outer bottom at -Hm,
        ' then outer top at S*WmH.
        L = 0.0#
        cp(8) = corridorPoints.Add(L, Hx, "")
        Hx = -Hm
        cp(9) = corridorPoints.Add(L, Hx, "")

        L = S * WmH
        cp(10) = corridorPoints.Add(L, Hx, "")
        ' pc(i - 2) gives cp(8), cp(9) and cp(10) the codes p7, p8 and p9.
        For i As Byte = 8 To 10
            Utilities.AddCodeToPoint(corridorPoints, cp(i).Index, pc(i - 2))
        Next
        Hx = 0.0#
        cp(11) = corridorPoints.Add(L, Hx, "")
        Utilities.AddCodeToPoint(corridorPoints, cp(11).Index, pc(5))
        Hx = Bmh
        ' cp(12) to cp(15) are the curb's front top, back top, back bottom and front bottom. The
        ' front stands on the gutter's outer edge and rises Bmh above it.
        cp(12) = corridorPoints.Add(L, Hx, "")
        Utilities.AddCodeToPoint(corridorPoints, cp(12).Index, pc(0))
        L = S * (WmH + Ka)
        cp(13) = corridorPoints.Add(L, Hx, "")
        Hx = Hx - Hb0
        cp(14) = corridorPoints.Add(L, Hx, "")
        L = cp(12).Offset
        cp(15) = corridorPoints.Add(L, Hx, "")
        ' pc(5 - i) gives cp(13), cp(14) and cp(15) the codes p5, p4 and p3.
        For i As Byte = 1 To 3
            Utilities.AddCodeToPoint(corridorPoints, cp(12 + i).Index, pc(5 - i))
        Next

        ' cp(16) is the base bottom under offset 0, Du below the curb bottom; with the defaults it
        ' is 0.12 - 0.3 - 0.2 = -0.38.
        L = 0.0#
        Hx = Hx - Du
        cp(16) = corridorPoints.Add(L, Hx, "")
        L = S * (WmH + Ka + Br)
        ' The run is unsigned, so a negative Vq lowers cp(17) on either side. With the defaults it
        ' lands at -0.38 - 0.025*0.65 = -0.39625.
        Hx = Hx + Vq * (WmH + Ka + Br) ' Vq muss negative sein
        cp(17) = corridorPoints.Add(L, Hx, "")
        ' cp(19), on the curb's back face Va below its top, and cp(18), Br further out and At
        ' lower, form the stepped back support.
        Hx = Bmh - Va - At
        cp(18) = corridorPoints.Add(L, Hx, "")
        L = cp(14).Offset
        Hx = Bmh - Va
        cp(19) = corridorPoints.Add(L, Hx, "")
        For i As Byte = 0 To 3
            Utilities.AddCodeToPoint(corridorPoints, cp(16 + i).Index, pc(9 + i))
        Next

        'Linien
        Dim ca(21) As Link
        Dim cx(1) As Point
        cx(0) = cp(11)
        cx(1) = cp(0)
        ' ca(0) to ca(8) form the gutter's top surface from cp(11) through the trough to cp(8),
        ' all coded l6.
        ca(0) = corridorLinks.Add(cx, "")
        For i As Byte = 1 To 8
            cx(0) = cp(i - 1)
            cx(1) = cp(i)
            ca(i) = corridorLinks.Add(cx, "")
        Next
        For i As Byte = 0 To 8
            Utilities.AddCodeToLink(corridorLinks, ca(i).Index, lc(5))
        Next

        ' ca(9) to ca(11) close the gutter with its inner face, bottom and outer face, coded l7 to
        ' l9.
        For i As Byte = 1 To 3
            cx(0) = cp(7 + i)
            cx(1) = cp(8 + i)
            ca(8 + i) = corridorLinks.Add(cx, "")
            Utilities.AddCodeToLink(corridorLinks, ca(8 + i).Index, lc(5 + i))
        Next

        cx(0) = cp(15)
        cx(1) = cp(12)
        ' ca(12) to ca(15) run round the curb: front face l3, top l1, back face l5 and bottom l4.
        ca(12) = corridorLinks.Add(cx, "")
        Utilities.AddCodeToLink(corridorLinks, ca(12).Index, lc(2))

        cx(0) = cp(12)
        cx(1) = cp(13)
        ca(13) = corridorLinks.Add(cx, "")
        Utilities.AddCodeToLink(corridorLinks, ca(13).Index, lc(0))

        cx(0) = cp(13)
        cx(1) = cp(14)
        ca(14) = corridorLinks.Add(cx, "")

        cx(0) = cp(14)
        cx(1) = cp(15)
        ca(15) = corridorLinks.Add(cx, "")
        For i As Byte = 0 To 1
            Utilities.AddCodeToLink(corridorLinks, ca(14 + i).Index, lc(4 - i))
        Next

        ' This link bounds the base between the gutter and the curb and carries no code.
        cx(0) = cp(10)
        cx(1) = cp(15)
        ca(16) = corridorLinks.Add(cx, "")

        ' ca(17) to ca(20) outline the base from the gutter's inner bottom, along the sloped
        ' bottom and over the back support, coded l10 to l13. ca(21) closes the outline along the
        ' curb's back face.
        cx(0) = cp(16)
        cx(1) = cp(9)
        ca(17) = corridorLinks.Add(cx, "")
        For i As Byte = 1 To 3
            cx(0) = cp(16 + i)
            cx(1) = cp(15 + i)
            ca(17 + i) = corridorLinks.Add(cx, "")
        Next
        For i As Byte = 0 To 3
            Utilities.AddCodeToLink(corridorLinks, ca(17 + i).Index, lc(9 + i))
        Next

        cx(0) = cp(14)
        cx(1) = cp(19)
        ca(21) = corridorLinks.Add(cx, "")

        ' Subassembly aus Formen und Linien zusammensetzen:
        'Formen für die Schichten
        Dim Pa(11) As Link
        For i As Byte = 0 To 11
            Pa(i) = ca(i)
        Next
        corridorShapes.Add(Pa, paramc.Value("s3"))
        ReDim Pa(3)
        For i As Byte = 0 To 3
            Pa(i) = ca(12 + i)
        Next
        corridorShapes.Add(Pa, paramc.Value("s1"))
        ' The base loop runs cp(14), cp(15), cp(10), cp(9), cp(16), cp(17), cp(18), cp(19) and
        ' back. It reuses ca(15) and ca(10), so the edges it shares with the curb and gutter are
        ' single links.
        ReDim Pa(7)
        Pa(0) = ca(15)
        Pa(1) = ca(16)
        Pa(2) = ca(10)
        For i As Byte = 3 To 7
            Pa(i) = ca(14 + i)
        Next
        corridorShapes.Add(Pa, paramc.Value("s2"))

        'Parameterdefinitionen neu laden
        params.Add("Side", seiteDefault)

        ' These calls repeat the registration in GetInputParametersImplement with the same names
        ' and defaults, so both lists must change together.
        paramd.Add("bordhoehe", bordhoeheDefault)
        paramd.Add("auftrittshoehe", auftrittshoeheDefault)
        paramd.Add("bordbreite", bordbreiteDefault)
        paramd.Add("muldenhoehe", muldenhoeheDefault)
        paramd.Add("muldentiefe", muldentiefeDefault)
        paramd.Add("muldenbreite", muldenbreiteDefault)
        paramd.Add("seitenbreite", seitenbreiteDefault)
        paramd.Add("dickeUnterbeton", dickeUnterbetonDefault)
        paramd.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        paramd.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        paramd.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        paramd.Add("vorgabequerneigung", vorgabequerneigungDefault)
        params.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        paramc = corridorState.ParamsString
        For i As Byte = 0 To 12
            If Not i = 1 Then
                Select Case i
                    Case 0 : paramc.Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")
                    Case 5 : paramc.Add("l" & (i + 1).ToString, "OK_Fertigteilmulde,Planung")
                    Case Else : paramc.Add("l" & (i + 1).ToString, "NONE")
                End Select
                paramc.Add("p" & (i + 1).ToString, "NONE")
            End If
        Next
        paramc.Add("s1", "Bordstein")
        paramc.Add("s2", "Unterbeton")
        paramc.Add("s3", "Fertigteilmulde")

    End Sub

#End Region


End Class
