' Builds a corridor cross-section from a row of equal blocks laid along a clamped cross slope,
' plus a base layer beneath them, as points, links and shapes in the corridor state.
' GetInputParametersImplement registers every parameter with its default, and
' GetOutputParametersImplement marks the cross slope as an output. DrawImplement reads the
' parameters back, falling back to the same defaults, then normalizes them, computes the geometry
' and registers the parameters again. The side parameter mirrors every horizontal offset through a
' sign factor. The default code strings appear in three places and must be kept in step: the input
' registration, the link-code fallback and the end of DrawImplement.
Imports System
Imports System.Diagnostics.CodeAnalysis
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

Imports Autodesk.Civil.DynamicObjects
Imports Autodesk.Civil.BaseObjects
Imports Autodesk.Civil.ApplicationServices


''' <summary>
''' Suppresses the analyzer warning for an internal class that is never constructed in code.
''' </summary>
<SuppressMessage("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses")> _
Public Class rmRinnstein
    Inherits Subassembly.SATemplate


    ''' <summary>
    ''' Defaults serve both for registration and as fallbacks when a read fails. Zero heights,
    ''' widths, thicknesses or counts are also replaced by them. Slopes are ratios of z to x, so
    ''' -0.025 falls 0.025 per unit of horizontal distance.
    ''' </summary>
    Const seiteDefault = 0
    Const anzahlRinnsteineDefault = 1
    Const rinnsteinhoeheDefault = 0.1
    Const rinnsteinbreiteDefault = 0.1
    Const querneigungRinnsteinDefault = 0
    Const rsUeberhoehungsneigungVerwendenDefault = 0

    Const dickeUnterbetonDefault = 0.2
    Const vorgabequerneigungDefault = -0.025
    Const ubUeberhoehungsneigungVerwendenDefault = 0

    <SuppressMessage("Microsoft.Design", "CA1026:DefaultParametersShouldNotBeUsed")> _
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetInputParametersImplement(corridorState)

        Dim pLong As ParamLongCollection = corridorState.ParamsLong
        Dim pDbl As ParamDoubleCollection = corridorState.ParamsDouble

        pLong.Add("Side", seiteDefault)
        pLong.Add("anzahlRinnsteine", anzahlRinnsteineDefault)
        pDbl.Add("rinnsteinHoehe", rinnsteinhoeheDefault)
        pDbl.Add("rinnsteinBreite", rinnsteinbreiteDefault)
        pDbl.Add("querneigungRinnstein", querneigungRinnsteinDefault)
        pLong.Add("rsUeberhoehungsneigungVerwenden", rsUeberhoehungsneigungVerwendenDefault)

        pDbl.Add("dickeUnterbeton", dickeUnterbetonDefault)
        pDbl.Add("vorgabequerneigung", vorgabequerneigungDefault)
        pLong.Add("ubUeberhoehungsneigungVerwenden", ubUeberhoehungsneigungVerwendenDefault)

        Dim pString As ParamStringCollection = corridorState.ParamsString

        For i As Byte = 0 To 6
            If i = 0 Then ' Linien
                pString.Add("l" & (i + 1).ToString, "OK_Rinnstein,Planung")
            Else
                pString.Add("l" & (i + 1).ToString, "NONE")
            End If
        Next

        For i As Byte = 0 To 5
            pString.Add("p" & (i + 1).ToString, "NONE") ' Codes für die Punkte
        Next

        ' s1 is applied to every block shape and s2 to the single base shape built in
        ' DrawImplement.
        pString.Add("s1", "Bordstein") ' Codes für die Shapes
        pString.Add("s2", "Unterbeton")
    End Sub

    ''' <summary>
    ''' Adds the cross slope again and marks it as an output parameter. DrawImplement re-adds it
    ''' with the computed slope, so the shown value is the one actually used.
    ''' </summary>
    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetOutputParametersImplement(corridorState)

        Dim pDblRs As IParam
        pDblRs = corridorState.ParamsDouble.Add("querneigungRinnstein", querneigungRinnsteinDefault)
        pDblRs.DisplayName = "2221"
        If Not pDblRs Is Nothing Then
            pDblRs.Access = ParamAccessType.Output
        End If
    End Sub


    ''' <summary>
    ''' For N blocks, four parallel arrays of 2N+6 entries hold the points. Even indices 0 to 2N are
    ''' top corners and odd indices 1 to 2N+1 are bottom corners. 2N+2 is the origin, 2N+3 and 2N+4
    ''' are the base bottom corners, and 2N+5 lies on the top slope line above the outer base
    ''' corner. Links and shapes are built purely from these index positions, so any change to the
    ''' point layout must be mirrored in the link and shape loops.
    ''' </summary>
    <SuppressMessage("Microsoft.Performance", "CA1805")> _
    <SuppressMessage("Microsoft.Performance", "CA1827")> _
    <SuppressMessage("Microsoft.Maintainability", "CA1502")> _
    <SuppressMessage("Microsoft.Maintainability", "CA1505")> _
    <SuppressMessage("Microsoft.Maintainability", "CA1506")> _
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)

        'Parameter holen
        Dim pLong As ParamLongCollection = corridorState.ParamsLong
        Dim pDbl As ParamDoubleCollection = corridorState.ParamsDouble
        Dim pString As ParamStringCollection = corridorState.ParamsString

        ' Einsatzseite ?
        Dim iSide As Long
        ' Each read falls back to its default if the lookup throws, so a missing parameter never
        ' aborts the draw.
        Try
            iSide = pLong.Value("Side")  ' actual side
        Catch
            iSide = seiteDefault
        End Try

        ' Side 1 flips the sign of every horizontal offset, mirroring the section; any other value
        ' builds to the positive side.
        Dim m As SByte = 1
        If (iSide = 1) Then
            m = -1
        Else
            m = 1
        End If

        ' Anzahl Rinnsteine
        Dim anzahlRinnsteine As Long
        Try
            anzahlRinnsteine = pLong.Value("anzahlRinnsteine")
        Catch
            anzahlRinnsteine = anzahlRinnsteineDefault
        End Try

        Dim rinnsteinHoehe As Double
        Try
            rinnsteinHoehe = pDbl.Value("rinnsteinHoehe")
        Catch
            rinnsteinHoehe = rinnsteinhoeheDefault
        End Try

        Dim rinnsteinBreite As Double
        Try
            rinnsteinBreite = pDbl.Value("rinnsteinBreite")
        Catch
            rinnsteinBreite = rinnsteinbreiteDefault
        End Try

        Dim querneigungRinnstein As Double
        Try
            querneigungRinnstein = pDbl.Value("querneigungRinnstein")
        Catch
            querneigungRinnstein = querneigungRinnsteinDefault
        End Try
        Dim rsUeberhoehungsneigungVerwenden As Object
        Try
            rsUeberhoehungsneigungVerwenden = pLong.Value("rsUeberhoehungsneigungVerwenden")
        Catch
            rsUeberhoehungsneigungVerwenden = rsUeberhoehungsneigungVerwendenDefault
        End Try
        ' The block slope is replaced by the value Utilities.GetSlope returns for this side, flag
        ' and corridor state. The flag arrives as Object and is converted with CLng. Clamping
        ' happens later, not here.
        querneigungRinnstein = Utilities.GetSlope(iSide, CLng(rsUeberhoehungsneigungVerwenden), corridorState, querneigungRinnstein)

        Dim dickeUnterbeton As Double
        Try
            dickeUnterbeton = pDbl.Value("dickeUnterbeton")
        Catch
            dickeUnterbeton = dickeUnterbetonDefault
        End Try
        Dim vorgabequerneigung As Double
        Try
            vorgabequerneigung = pDbl.Value("vorgabequerneigung")
        Catch
            vorgabequerneigung = vorgabequerneigungDefault
        End Try
        Dim ubUeberhoehungsneigungVerwenden As Long
        Try
            ubUeberhoehungsneigungVerwenden = pLong.Value("ubUeberhoehungsneigungVerwenden")
        Catch
            ubUeberhoehungsneigungVerwenden = ubUeberhoehungsneigungVerwendenDefault
        End Try
        ' Same substitution for the base bottom slope, which, unlike the block slope, is never
        ' clamped afterwards.
        vorgabequerneigung = Utilities.GetSlope(iSide, ubUeberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)

        'Codes 
        Dim codeLinks(6) As String
        ' The fallbacks repeat the registration defaults: a missing l1 still gets its two codes
        ' and the rest get NONE.
        For i As Byte = 0 To 6
            Try
                codeLinks(i) = pString.Value("l" & (i + 1).ToString)
            Catch
                If i = 0 Then ' Linien
                    codeLinks(i) = "OK_Rinnstein,Planung"
                Else
                    codeLinks(i) = "NONE"
                End If
            End Try
        Next

        'grundlegende Parameter
        If (anzahlRinnsteine < 0) Then anzahlRinnsteine = -anzahlRinnsteine
        ' Zero values take the default and negative ones are mirrored to their magnitude. For the
        ' count the sign flip comes first, so -3 becomes 3 and 0 becomes 1.
        If (anzahlRinnsteine = 0) Then anzahlRinnsteine = anzahlRinnsteineDefault
        If (rinnsteinHoehe = 0) Then rinnsteinHoehe = rinnsteinhoeheDefault
        If (rinnsteinHoehe < 0) Then rinnsteinHoehe = -rinnsteinHoehe
        If (rinnsteinBreite = 0) Then rinnsteinBreite = rinnsteinbreiteDefault
        If (rinnsteinBreite < 0) Then rinnsteinBreite = -rinnsteinBreite

        ' The block slope is limited to plus or minus 0.12, so a GetSlope result of 0.15 is used
        ' as 0.12.
        If (querneigungRinnstein < -0.12) Then querneigungRinnstein = -0.12
        If (querneigungRinnstein > 0.12) Then querneigungRinnstein = 0.12

        If (dickeUnterbeton = 0) Then dickeUnterbeton = dickeUnterbetonDefault
        If (dickeUnterbeton < 0) Then dickeUnterbeton = -dickeUnterbeton

        ' Punkte erzeugen

        Dim pts As Autodesk.Civil.DatabaseServices.PointCollection
        pts = corridorState.Points

        Dim x As Double = 0
        Dim z As Double = 0
        ' VB upper bounds are inclusive, so each array holds 2N+6 entries; with N = 2 that is
        ' indices 0 to 9.
        Dim ptx(2 * anzahlRinnsteine + 5) As Double
        Dim pty(2 * anzahlRinnsteine + 5) As Double
        Dim codePts(2 * anzahlRinnsteine + 5) As String
        Dim points(2 * anzahlRinnsteine + 5) As Autodesk.Civil.DatabaseServices.Point

        ' The origin is stored while x and z are still zero, fixing the insertion point whatever
        ' the slope.
        ptx(2 + 2 * anzahlRinnsteine) = x
        pty(2 + 2 * anzahlRinnsteine) = z
        codePts(2 + 2 * anzahlRinnsteine) = ""

        ' For a falling slope the top inner corner moves outward while the bottom inner corner
        ' stays at x = 0, keeping the inner end perpendicular to the sloped top. With h = 0.1, q =
        ' -0.05 and m = 1: x = 0.05 * 0.1 / 1.00125 ≈ 0.004994 and z ≈ -0.00025.
        If (querneigungRinnstein < 0) Then
            x = m * Math.Abs(querneigungRinnstein) * rinnsteinHoehe / Math.Sqrt(1 + querneigungRinnstein ^ 2)
            z = querneigungRinnstein * m * x
        End If

        ptx(0) = x
        pty(0) = z
        codePts(0) = pString.Value("p1")

        ' The width is measured along the slope, so the horizontal step is divided by √(1+q²). A
        ' width of 0.1 at q = -0.05 steps 0.09988 in x.
        rinnsteinBreite = rinnsteinBreite / Math.Sqrt(1 + querneigungRinnstein ^ 2)

        ' Top corners advance one block per step along z = q*m*x. Only the outermost top corner,
        ' index 2N, gets the p4 code; intermediate joints get none.
        For i As Long = 1 To anzahlRinnsteine
            x += m * rinnsteinBreite
            z = querneigungRinnstein * m * x

            If i < anzahlRinnsteine Then
                ptx(2 * i) = x
                pty(2 * i) = z
                codePts(2 * i) = ""
            Else
                ptx(2 * i) = x
                pty(2 * i) = z
                codePts(2 * i) = pString.Value("p4")
            End If
        Next

        ' For a rising slope it is the bottom inner corner that is pushed outward, again keeping
        ' the inner end perpendicular to the top.
        If (querneigungRinnstein > 0) Then
            x = m * Math.Abs(querneigungRinnstein) * rinnsteinHoehe / Math.Sqrt(1 + querneigungRinnstein ^ 2)
            z = querneigungRinnstein * m * x
        Else
            x = 0
        End If
        ' The bottom line runs parallel to the top, offset vertically by h*√(1+q²) so the
        ' perpendicular thickness equals h. At q = -0.05 and h = 0.1 the offset is -0.100125, and
        ' the inner end from (0, -0.100125) to (0.004994, -0.00025) is 0.1 long.
        Dim p10y As Double = -rinnsteinHoehe * Math.Sqrt(1 + querneigungRinnstein ^ 2)
        z = querneigungRinnstein * m * x + p10y

        ptx(1) = x
        pty(1) = z
        codePts(1) = pString.Value("p2")

        ' Bottom corners use the same horizontal step as the top, so each joint from top index 2i
        ' to bottom index 2i+1 is parallel to the inner end.
        For i As Long = 1 To anzahlRinnsteine
            x += m * rinnsteinBreite
            z = querneigungRinnstein * m * x + p10y

            If i < anzahlRinnsteine Then
                ptx(1 + 2 * i) = x
                pty(1 + 2 * i) = z
                codePts(1 + 2 * i) = ""
            Else
                ptx(1 + 2 * i) = x
                pty(1 + 2 * i) = z
                codePts(1 + 2 * i) = pString.Value("p3")
            End If
        Next

        x = 0
        ' The inner base corner lies at x = 0, one base thickness below the first bottom corner,
        ' even when that corner sits slightly outward.
        z = pty(1) - dickeUnterbeton

        ptx(3 + 2 * anzahlRinnsteine) = x
        pty(3 + 2 * anzahlRinnsteine) = z
        codePts(3 + 2 * anzahlRinnsteine) = pString.Value("p5")

        ' The outer edge follows whichever block corner lies farthest out: the bottom one for a
        ' rising slope, otherwise the top one.
        If (querneigungRinnstein > 0) Then
            x = ptx(1 + 2 * anzahlRinnsteine)
        Else
            x = ptx(2 * anzahlRinnsteine)
        End If
        ' x carries the sign m, so x*m is the distance from the origin. The base bottom changes by
        ' that distance times the base slope: with -0.025 and a distance of 0.2 it drops 0.005.
        z += x * m * vorgabequerneigung

        ptx(4 + 2 * anzahlRinnsteine) = x
        pty(4 + 2 * anzahlRinnsteine) = z
        codePts(4 + 2 * anzahlRinnsteine) = pString.Value("p6")

        ' Point 2N+5 lies on the top slope line above the outer base corner. For a zero or falling
        ' slope it coincides with the outer top corner, so the link to it has zero length.
        z = querneigungRinnstein * m * x

        ptx(5 + 2 * anzahlRinnsteine) = x
        pty(5 + 2 * anzahlRinnsteine) = z
        codePts(5 + 2 * anzahlRinnsteine) = ""

        ' Each point is added uncoded; its code is applied afterwards by index through
        ' Utilities.AddCodeToPoint.
        For i As Long = 0 To (2 * anzahlRinnsteine + 5)
            points(i) = pts.Add(ptx(i), pty(i), "")
            Utilities.AddCodeToPoint(pts, points(i).Index, codePts(i))
        Next

        ' Linien erzeugen
        Dim lk As Autodesk.Civil.DatabaseServices.LinkCollection
        lk = corridorState.Links
        Dim p(1) As Autodesk.Civil.DatabaseServices.Point
        ' Link slots: 0 to N-1 top faces, N to 2N-1 bottom faces, 2N inner end, 2N+1 to 3N-1
        ' joints, 3N outer end, and 3N+1 to 3N+8 the closed base outline; 3N+9 slots in all.
        Dim links(3 * anzahlRinnsteine + 8) As Autodesk.Civil.DatabaseServices.Link

        'Schrägflächen oberer RS
        For i As Long = 1 To anzahlRinnsteine
            ' The top face of block i runs from its outer top corner back to its inner one and
            ' takes code l1.
            p(0) = points(2 * i)
            p(1) = points((2 * i) - 2)
            links(i - 1) = lk.Add(p, "")
            Utilities.AddCodeToLink(lk, links(i - 1).Index, codeLinks(0))
        Next

        'Seitenflächen RS
        For i As Long = 1 To anzahlRinnsteine
            ' The bottom face of block i takes code l3.
            p(0) = points((2 * i) - 1)
            p(1) = points((2 * i) + 1)
            links(i + anzahlRinnsteine - 1) = lk.Add(p, "")
            Utilities.AddCodeToLink(lk, links(i + anzahlRinnsteine - 1).Index, codeLinks(2))
        Next

        'Oberseite oberer RS
        p(0) = points(0)
        ' The inner end of the first block takes code l2.
        p(1) = points(1)
        links(2 * anzahlRinnsteine) = lk.Add(p, "")
        Utilities.AddCodeToLink(lk, links(2 * anzahlRinnsteine).Index, codeLinks(1))

        ' Oberseiten RS
        For i As Long = 1 To (anzahlRinnsteine - 1)
            ' Joints between neighbouring blocks stay uncoded; for N = 1 this loop does not run.
            p(0) = points(2 * i)
            p(1) = points((2 * i) + 1)
            links(2 * anzahlRinnsteine + i) = lk.Add(p, "")
        Next

        'Oberseite unterer RS
        p(0) = points(2 * anzahlRinnsteine)
        ' The outer end of the last block takes code l4.
        p(1) = points((2 * anzahlRinnsteine) + 1)
        links(3 * anzahlRinnsteine) = lk.Add(p, "")
        Utilities.AddCodeToLink(lk, links(3 * anzahlRinnsteine).Index, codeLinks(3))

        ' The base outline runs from the first top corner to the origin, then down, along the
        ' bottom and up the outer side. It returns along the outer block end, one straight link
        ' under all blocks and the inner block end. This fills the wedges that the tilted blocks
        ' leave at both ends.
        p(0) = points(0)
        p(1) = points(2 + 2 * anzahlRinnsteine)
        links(3 * anzahlRinnsteine + 1) = lk.Add(p, "")

        p(0) = points(2 + 2 * anzahlRinnsteine)
        p(1) = points(3 + 2 * anzahlRinnsteine)
        links(3 * anzahlRinnsteine + 2) = lk.Add(p, "")

        p(0) = points(3 + 2 * anzahlRinnsteine)
        p(1) = points(4 + 2 * anzahlRinnsteine)
        links(3 * anzahlRinnsteine + 3) = lk.Add(p, "")

        p(0) = points(4 + 2 * anzahlRinnsteine)
        p(1) = points(5 + 2 * anzahlRinnsteine)
        links(3 * anzahlRinnsteine + 4) = lk.Add(p, "")

        ' Only the base inner side, bottom and outer side get codes, l5, l6 and l7 in that order.
        For i As Byte = 2 To 4
            Utilities.AddCodeToLink(lk, links(3 * anzahlRinnsteine + i).Index, codeLinks(i + 2))
        Next

        ' Links 3N+6 and 3N+8 duplicate the outer and inner block ends, giving the base shape its
        ' own closed ring of links.
        p(0) = points(5 + 2 * anzahlRinnsteine)
        p(1) = points(2 * anzahlRinnsteine)
        links(3 * anzahlRinnsteine + 5) = lk.Add(p, "")

        p(0) = points(2 * anzahlRinnsteine)
        p(1) = points(1 + 2 * anzahlRinnsteine)
        links(3 * anzahlRinnsteine + 6) = lk.Add(p, "")

        p(0) = points(1 + 2 * anzahlRinnsteine)
        p(1) = points(1)
        links(3 * anzahlRinnsteine + 7) = lk.Add(p, "")

        p(0) = points(1)
        p(1) = points(0)
        links(3 * anzahlRinnsteine + 8) = lk.Add(p, "")

        'Flächen erzeugen
        Dim shp As Autodesk.Civil.DatabaseServices.ShapeCollection
        shp = corridorState.Shapes

        'Rinnsteine
        Dim linkshape(3) As Autodesk.Civil.DatabaseServices.Link

        ' Each block shape is closed by its top face, inner edge, bottom face and outer edge. Link
        ' 2N+i-1 is the inner end for i = 1 and the previous joint otherwise; link 2N+i is the
        ' outer end 3N when i = N.
        For i As Long = 1 To anzahlRinnsteine ' Rinnsteine
            linkshape(0) = links(i - 1)
            linkshape(1) = links((i + 2 * anzahlRinnsteine) - 1)
            linkshape(2) = links((i + anzahlRinnsteine) - 1)
            linkshape(3) = links(i + 2 * anzahlRinnsteine)
            shp.Add(linkshape, pString.Value("s1"))
        Next

        ' ReDim without Preserve drops the four block links and makes room for the eight base
        ' links.
        ReDim linkshape(7)

        For i As Long = 0 To 7 ' Unterbeton
            linkshape(i) = links(3 * anzahlRinnsteine + (i + 1))
        Next
        shp.Add(linkshape, pString.Value("s2"))

        ' Parameter für die QSB-Tabellenanzeige im Autodeskfenster "Eigenschaften Komponente"
        'alle Variablen aufgeführt

        pLong.Add("Side", seiteDefault)
        ' Parameters are added again after drawing. All take their defaults except the cross
        ' slope, which carries the computed, clamped value and is marked as output again.
        pLong.Add("anzahlRinnsteine", anzahlRinnsteineDefault)
        pDbl.Add("rinnsteinHoehe", rinnsteinhoeheDefault)
        pDbl.Add("rinnsteinBreite", rinnsteinbreiteDefault)
        Dim pDblRs As ParamDouble
        pDblRs = pDbl.Add("querneigungRinnstein", querneigungRinnstein)
        If Not pDblRs Is Nothing Then
            pDblRs.Access = ParamAccessType.Output
            pDblRs.DisplayName = "2221"
        End If

        pLong.Add("rsUeberhoehungsneigungVerwenden", rsUeberhoehungsneigungVerwendenDefault)

        pDbl.Add("dickeUnterbeton", dickeUnterbetonDefault)
        pDbl.Add("vorgabequerneigung", vorgabequerneigungDefault)
        pLong.Add("ubUeberhoehungsneigungVerwenden", ubUeberhoehungsneigungVerwendenDefault)

        'Codes für alle Einfügepunkte und Infopunkte
        pString = corridorState.ParamsString

        ' The code defaults are added exactly as in GetInputParametersImplement.
        For i As Byte = 0 To 6
            If i = 0 Then ' Linien
                pString.Add("l" & (i + 1).ToString, "OK_Rinnstein,Planung")
            Else
                pString.Add("l" & (i + 1).ToString, "NONE")
            End If
        Next

        For i As Byte = 0 To 5
            pString.Add("p" & (i + 1).ToString, "NONE") ' Codes für die Punkte
        Next

        pString.Add("s1", "Bordstein") ' Codes für die Shapes
        pString.Add("s2", "Unterbeton")
    End Sub

End Class
