' Draws a Civil 3D subassembly made of a curb with a rounded top front edge, sitting on a concrete
' base with a back support, mirrored into negative x when Side is 1. GetInputParametersImplement
' registers the dimensions, the Side and slope flags, and the point, link and shape codes with
' their defaults. DrawImplement reads these back, falling back to the same constants whenever a
' lookup throws, and then normalizes the dimensions. It adds thirteen points relative to the
' origin, joins them into two closed link loops and turns each loop into a shape. Codes are
' assigned by array position, so the order of points and links decides which code lands where.
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

Public Class bordsteinRundung
    Inherits SATemplate

    Const seiteDefault As Integer = 0
    Const bordhoeheDefault As Double = 0.3
    Const radiusDefault As Double = 0.03
    Const auftrittshoeheDefault As Double = 0.03
    Const bordbreiteDefault As Double = 0.15
    Const dickeUnterbetonDefault As Double = 0.2
    Const breiteRueckenstuetzeDefault As Double = 0.1
    Const versatzRueckenstuetzeDefault As Double = 0.09
    Const abtreppungRueckenstuetzeDefault As Double = 0.03
    ''' <summary>
    ''' This value is a rise per unit run; with the default run d + btr = 0.15 + 0.1 = 0.25 it gives
    ''' a drop of 0.00625.
    ''' </summary>
    Const vorgabequerneigungDefault As Double = -0.025

    Const ueberhoehungsneigungVerwendenDefault As Integer = 0

#Region "Input Parameters"

    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)

        MyBase.GetInputParametersImplement(corridorState)

        With corridorState.ParamsDouble

            ' Side goes to the long collection even though it sits inside the With on doubles,
            ' because the With only supplies the target for calls that start with a dot.
            corridorState.ParamsLong.Add("Side", seiteDefault)

            .Add("bordhoehe", bordhoeheDefault)
            .Add("radius", radiusDefault)
            .Add("auftrittshoehe", auftrittshoeheDefault)
            .Add("bordbreite", bordbreiteDefault)
            .Add("dickeUnterbeton", dickeUnterbetonDefault)
            .Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
            .Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
            .Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
            .Add("vorgabequerneigung", vorgabequerneigungDefault)

            corridorState.ParamsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
        End With
        With corridorState.ParamsString

            ' Registers l1..l9 and p1..p9; DrawImplement reads them into zero-based arrays, so lN
            ' and pN end up at index N-1.
            For i As Byte = 0 To 8 Step 1
                ' Only l2 has a real default, and DrawImplement applies it to all five links of
                ' the rounded edge.
                If i = 1 Then
                    .Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")
                Else
                    .Add("l" & (i + 1).ToString, "NONE")
                End If
                .Add("p" & (i + 1).ToString, "NONE")
            Next

            ' s1 codes the curb shape and s2 codes the shape for the base and back support.
            .Add("s1", "Bordstein")
            .Add("s2", "Unterbeton")
        End With
    End Sub

#End Region

#Region "Draw"

    ''' <summary>
    ''' Each read is wrapped in Try/Catch with the matching constant as fallback, so a missing entry
    ''' yields the default instead of stopping the draw.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)

        With corridorState.ParamsLong
            Dim side As Long
            Try
                side = .Value("Side")
            Catch
                side = seiteDefault
            End Try

            ' vorzeichen multiplies every x coordinate: Side 1 mirrors the section into negative
            ' x, and any other value draws toward positive x.
            Dim vorzeichen As SByte = 1
            If side = 1 Then
                vorzeichen = -1
            Else
                vorzeichen = 1
            End If

            ' b holds bordhoehe and spans from the top at y = h down to the bottom at y = h - b; h
            ' holds auftrittshoehe, the height of the top above the origin; d holds bordbreite,
            ' the horizontal width.
            Dim h As Double
            Dim r As Double

            Dim b As Double
            Dim d As Double
            Dim dt As Double
            Dim btr As Double
            Dim vr As Double
            Dim ar As Double

            Dim qn As Double

            Dim ueberhoehungsneigungVerwenden As Long

            With corridorState.ParamsDouble
                Try
                    b = .Value("bordhoehe")
                Catch
                    b = bordhoeheDefault
                End Try
                Try
                    r = .Value("radius")
                Catch
                    r = radiusDefault
                End Try
                Try
                    h = .Value("auftrittshoehe")
                Catch
                    h = auftrittshoeheDefault
                End Try
                Try
                    d = .Value("bordbreite")
                Catch
                    d = bordbreiteDefault
                End Try
                Try
                    dt = .Value("dickeUnterbeton")
                Catch
                    dt = dickeUnterbetonDefault
                End Try
                Try
                    btr = .Value("breiteRueckenstuetze")
                Catch
                    btr = breiteRueckenstuetzeDefault
                End Try
                Try
                    vr = .Value("versatzRueckenstuetze")
                Catch
                    vr = versatzRueckenstuetzeDefault
                End Try
                Try
                    ar = .Value("abtreppungRueckenstuetze")
                Catch
                    ar = abtreppungRueckenstuetzeDefault
                End Try

                Try
                    qn = .Value("vorgabequerneigung")
                Catch
                    qn = vorgabequerneigungDefault
                End Try

                ' The flag is a Long, so it is read from ParamsLong even though it sits inside the
                ' block on doubles.
                Try
                    ueberhoehungsneigungVerwenden = corridorState.ParamsLong.Value("ueberhoehungsneigungVerwenden")
                Catch
                    ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
                End Try

                ' qn is replaced by the value Utilities.GetSlope returns for this side, flag and
                ' default slope; only the underside of the base uses it.
                qn = Utilities.GetSlope(side, ueberhoehungsneigungVerwenden, corridorState, qn)

            End With

            Dim codeL(8) As String
            Dim codeP(8) As String
            With corridorState.ParamsString
                ' get the codes from the input parameters
                For i As Byte = 0 To 8 Step 1
                    ' get the default, if there is none
                    Try
                        ' Index i reads key i+1, so codeL(1) comes from l2 and falls back to the
                        ' same default as in registration.
                        codeL(i) = .Value("l" & (i + 1).ToString)
                    Catch
                        If i = 1 Then
                            codeL(i) = "OK_Bordstein,Planung"
                        Else
                            codeL(i) = "NONE"
                        End If
                    End Try
                    Try
                        codeP(i) = .Value("p" & (i + 1).ToString)
                    Catch
                        codeP(i) = "NONE"
                    End Try
                Next
            End With

            ' draw the subassembly geometry
            ' the subassembly will be drawn as seen below.
            ' drawing direction is anti-clockwise looking at the paper

            '13\                       / 1
            '  |\                     / *|
            '  | \                 . / 0 |
            '  |  \               /|/\ \ | 
            ' 6|*  \0           / 5  | \|2 
            '  |    \         /     | / 3*
            '  |     \8     / 7    | /   
            '12|      \    /      | |    
            '  |       \  /       | |    
            '11|        \/11     10| \   
            '  |                  |  \  
            '  |                  |   \ 
            '9 |                  |    \
            '  |__________________|     \
            '                          8 \

            If b = 0 Then b = bordhoeheDefault
            ' A zero dimension falls back to its default and a negative one is made positive, so
            ' signs never flip the geometry; only vorzeichen does that.
            If b < 0 Then b = -b
            If d = 0 Then d = bordbreiteDefault
            If d < 0 Then d = -d
            If r = 0 Then r = radiusDefault
            If r < 0 Then r = -r
            ' The radius stays 0.001 below both width and height so the arc fits on the front top
            ' corner; for example r = 0.5 with d = 0.15 and b = 0.3 becomes 0.149.
            If r >= d Then r = d - 0.001
            If r >= b Then r = b - 0.001
            If h = 0 Then h = auftrittshoeheDefault
            If h < 0 Then h = -h
            ' Keeping h below b puts the origin strictly between the curb top and bottom.
            If h >= b Then h = b - 0.001
            If dt = 0 Then dt = dickeUnterbetonDefault
            If dt < 0 Then dt = -dt
            If btr = 0 Then btr = breiteRueckenstuetzeDefault
            If btr < 0 Then btr = -btr
            If vr = 0 Then vr = versatzRueckenstuetzeDefault
            If vr < 0 Then vr = -vr
            If vr >= b Then vr = b - 0.001
            If ar = 0 Then ar = abtreppungRueckenstuetzeDefault
            If ar < 0 Then ar = -ar
            ' This keeps p(11) above the curb bottom; with b = 0.3 and vr = 0.09, ar is capped at
            ' 0.209.
            If ar >= (b - vr) Then ar = b - vr - 0.001

            Dim pts As Autodesk.Civil.DatabaseServices.PointCollection = corridorState.Points

            Dim dx As Double = 0
            Dim dy As Double = 0

            Dim p(12) As Autodesk.Civil.DatabaseServices.Point
            ' p(0) is the top of a quarter circle whose center is at (vorzeichen*r, h - r), at 90
            ' degrees.
            dx = vorzeichen * r
            dy = h
            p(0) = pts.Add(dx, dy, "")
            Utilities.AddCodeToPoint(pts, p(0).Index, codeP(0))
            For i As Byte = 1 To 4 Step 1
                ' Angles run (i+5)*18 degrees, from 108 to 162; with r = h = 0.03 and i = 1, cos
                ' is -0.309 and sin is 0.951, giving (0.0207, 0.0285).
                dx = vorzeichen * (r + Math.Cos((i + 5) * Math.PI / 10) * r)
                dy = h - r + Math.Sin((i + 5) * Math.PI / 10) * r
                p(i) = pts.Add(dx, dy, "")
            Next
            dx = 0
            dy = h - r
            ' p(5) closes the arc at 180 degrees on the front face x = 0, so the whole arc is six
            ' points.
            p(5) = pts.Add(dx, dy, "")
            dy = h - b
            p(6) = pts.Add(dx, dy, "")
            dx = vorzeichen * d
            p(7) = pts.Add(dx, dy, "")
            dy = h
            p(8) = pts.Add(dx, dy, "")

            dx = 0
            ' p(9) lies dt below the curb's front bottom corner and starts the base outline.
            dy = h - b - dt
            p(9) = pts.Add(dx, dy, "")

            dx = vorzeichen * (d + btr)
            ' The run d + btr is multiplied by qn; with the defaults and qn = -0.025, dy becomes
            ' 0.03 - 0.3 - 0.2 - 0.00625 = -0.47625.
            dy = dy + qn * (d + btr)
            p(10) = pts.Add(dx, dy, "")

            ' p(11) and p(12) form the stepped top of the back support: with the defaults they sit
            ' at -0.09 and -0.06.
            dy = h - vr - ar
            p(11) = pts.Add(dx, dy, "")

            dx = vorzeichen * d
            dy = h - vr
            p(12) = pts.Add(dx, dy, "")

            ' p1 codes p(0), and p2..p9 code p(5)..p(12); the inner arc points p(1)..p(4) get no
            ' code.
            For i As Integer = 1 To 8 Step 1
                Utilities.AddCodeToPoint(pts, p(i + 4).Index, codeP(i))
            Next

            Dim lks As LinkCollection = corridorState.Links
            Dim ppts(1) As Autodesk.Civil.DatabaseServices.Point
            Dim lO(8) As Link
            Dim lU(5) As Link

            ' The curb loop runs top edge, arc, front face, bottom and back face, ending at p(8)
            ' where it started.
            ppts(0) = p(8)
            ppts(1) = p(0)
            lO(0) = lks.Add(ppts, "")
            Utilities.AddCodeToLink(lks, lO(0).Index, codeL(0))

            ' All five arc segments share codeL(1), the l2 code.
            For i As Byte = 1 To 5 Step 1
                ppts(0) = p(i - 1)
                ppts(1) = p(i)
                lO(i) = lks.Add(ppts, "")
                Utilities.AddCodeToLink(lks, lO(i).Index, codeL(1))
            Next

            ppts(0) = p(5)
            ppts(1) = p(6)
            lO(6) = lks.Add(ppts, "")
            ppts(0) = p(6)
            ppts(1) = p(7)
            lO(7) = lks.Add(ppts, "")
            ppts(0) = p(7)
            ppts(1) = p(8)
            lO(8) = lks.Add(ppts, "")

            ' The front face, bottom and back face take l3, l4 and l5.
            For i As Byte = 6 To 8 Step 1
                Utilities.AddCodeToLink(lks, lO(i).Index, codeL(i - 4))
            Next

            ppts(0) = p(6)
            ppts(1) = p(9)
            lU(0) = lks.Add(ppts, "")
            ppts(0) = p(9)
            ppts(1) = p(10)
            lU(1) = lks.Add(ppts, "")
            ppts(0) = p(10)
            ppts(1) = p(11)
            lU(2) = lks.Add(ppts, "")
            ppts(0) = p(11)
            ppts(1) = p(12)
            lU(3) = lks.Add(ppts, "")
            ' The base links from p(6) to p(12) take l6..l9.
            For i As Byte = 0 To 3 Step 1
                Utilities.AddCodeToLink(lks, lU(i).Index, codeL(i + 5))
            Next

            ' These two uncoded links reuse the curb's back face and bottom in reverse, closing
            ' the base loop against the curb.
            ppts(0) = p(12)
            ppts(1) = p(7)
            lU(4) = lks.Add(ppts, "")
            ppts(0) = p(7)
            ppts(1) = p(6)
            lU(5) = lks.Add(ppts, "")

            Dim shps As ShapeCollection = corridorState.Shapes
            ' Each link array becomes one shape, named by the s1 or s2 string.
            shps.Add(lO, corridorState.ParamsString.Value("s1"))
            shps.Add(lU, corridorState.ParamsString.Value("s2"))

            ' The same defaults as in GetInputParametersImplement are added again to the long,
            ' double and string collections after the geometry is drawn.
            .Add("Side", seiteDefault)
            With corridorState.ParamsDouble
                .Add("bordhoehe", bordhoeheDefault)
                .Add("radius", radiusDefault)
                .Add("auftrittshoehe", auftrittshoeheDefault)
                .Add("bordbreite", bordbreiteDefault)
                .Add("dickeUnterbeton", dickeUnterbetonDefault)
                .Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
                .Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
                .Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
                .Add("vorgabequerneigung", vorgabequerneigungDefault)
            End With
            .Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

            With corridorState.ParamsString
                For i As Byte = 0 To 8 Step 1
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
        End With
    End Sub

#End Region

End Class
