' Builds a Civil 3D corridor subassembly cross-section from three parts: a row of sloped gutter
' stones running out from the axis, a curb with a chamfered top edge, and a concrete bedding with
' a stepped back support that wraps around both. GetInputParametersImplement registers every
' numeric and string parameter with its default. DrawImplement reads those parameters back, using
' the same defaults whenever a read throws, and corrects out-of-range values before it builds any
' geometry. It then adds all points into one array whose slots depend on the stone count n, joins
' them into links in a second indexed array, and groups index ranges of those links into three
' shapes. At the end it adds every parameter again with its default value.
Imports System.Math
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
''' <summary>
''' Both overrides work only through corridorState and share no fields. They share the parameter
''' keys and the default constants below.
''' </summary>
Public Class KombinationBordFaseRinnstein
    Inherits SATemplate

#Region " Private Constants - for default values "
    ' Default values. These values are used by the flex-grid input tool and a user can optionally change the values.
    Private Const seiteDefault As Integer = 0
    Private Const bordhoeheDefault As Double = 0.3
    Private Const hoeheDerFaseDefault As Double = 0.12
    Private Const auftrittshoeheDefault As Double = 0.12
    Private Const bordbreiteDefault As Double = 0.15
    Private Const breiteFaseDefault As Double = 0.03
    Private Const anzahlRinnsteineDefault As Integer = 3
    Private Const rinnsteinhoeheDefault As Double = 0.1
    Private Const rinnsteinbreiteDefault As Double = 0.1
    ''' <summary>
    ''' DrawImplement multiplies this value directly with horizontal offsets after passing it
    ''' through Utilities.GetSlope, so the default 0 lays the gutter stones level.
    ''' </summary>
    Private Const querneigungRinnsteinDefault As Integer = 0 'In Prozent
    ''' <summary>
    ''' Passed as the flag argument of Utilities.GetSlope when the gutter slope is resolved.
    ''' </summary>
    Private Const rsUeberhoehungsneigungVerwendenDefault As Integer = 0
    Private Const dickeUnterbetonDefault As Double = 0.2
    Private Const breiteRueckenstuetzeDefault As Double = 0.1
    Private Const versatzRueckenstuetzeDefault As Double = 0.11
    Private Const abtreppungRueckenstuetzeDefault As Double = 0.03
    ''' <summary>
    ''' Used as rise per unit of offset for the bedding bottom: -0.025 lowers the outer bottom
    ''' corner by 0.025 for each unit of absolute offset.
    ''' </summary>
    Private Const vorgabequerneigungDefault As Double = -0.025
    ''' <summary>
    ''' Passed as the flag argument of Utilities.GetSlope when the bedding slope is resolved.
    ''' </summary>
    Private Const ueberhoehungsneigungVerwendenDefault As Integer = 0
#End Region
#Region " Get Input Parameters "
    ' Defines input parameters for the subassembly. Default values are used with the flex-grid input parameters tool
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        ' The base registration runs first. Each key added here must match the string
        ' DrawImplement reads, for example rinnsteinHoehe, which is spelled differently from the
        ' constant rinnsteinhoeheDefault.
        MyBase.GetInputParametersImplement(corridorState)
        Dim oParamsLong As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim oParamsDouble As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        oParamsLong.Add("Side", seiteDefault)
        oParamsDouble.Add("bordhoehe", bordhoeheDefault)
        oParamsDouble.Add("hoeheDerFase", hoeheDerFaseDefault)
        oParamsDouble.Add("auftrittshoehe", auftrittshoeheDefault)
        oParamsDouble.Add("bordbreite", bordbreiteDefault)
        oParamsDouble.Add("breiteFase", breiteFaseDefault)
        oParamsLong.Add("anzahlRinnsteine", anzahlRinnsteineDefault)
        oParamsDouble.Add("rinnsteinHoehe", rinnsteinhoeheDefault)
        oParamsDouble.Add("rinnsteinBreite", rinnsteinbreiteDefault)
        oParamsDouble.Add("querneigungRinnstein", querneigungRinnsteinDefault)
        oParamsLong.Add("rsUeberhoehungsneigungVerwenden", rsUeberhoehungsneigungVerwendenDefault)
        oParamsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
        oParamsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        oParamsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        oParamsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        oParamsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
        oParamsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
        With corridorState.ParamsString
            ' Registers l1..l13 and p1..p13 in one loop: index i becomes suffix i+1, so Case 1
            ' sets l2 and Case 5 sets l6. Every point code starts as NONE.
            For i As Byte = 0 To 12
                Select Case i
                    Case 1 : .Add("l" & (i + 1).ToString(), "OK_Bordstein,Planung")
                    Case 5 : .Add("l" & (i + 1).ToString(), "OK_Rinnstein,Planung")
                    Case Else : .Add("l" & (i + 1).ToString(), "NONE")
                End Select
                .Add("p" & (i + 1).ToString(), "NONE")
            Next i
            ' Shape codes: s1 is used for the curb, s2 for the concrete bedding and s3 for each
            ' gutter stone, as DrawImplement applies them.
            .Add("s1", "Bordstein")
            .Add("s2", "Unterbeton")
            .Add("s3", "Rinnstein")
        End With
    End Sub

    ' Defines the shape and links for the subassembly
    Protected Overrides Sub DrawImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        Dim l0 As LinkCollection 'Links for straight edges
        Dim p0 As PointCollection 'Points for straight edges
        Dim s0 As ShapeCollection 'Shapes of straight edges
        Dim oParamsLong As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim oParamsDouble As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim oParamsString As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString

        'Variables for all subassemblies
        Dim seite As Long
        Dim hoeheDerFase, auftrittshoehe, bordhoehe, bordbreite, breiteFase As Double 'Breite der Fase muss kleiner als Bordbreite sein
        Dim anzahlRinnsteine As Long
        'Variables for RS-subassemblie
        Dim rinnsteinbreite, rinnsteinhoehe, querneigungRinnstein As Double
        ' Declared as Object; it is converted with CLng only when handed to Utilities.GetSlope.
        Dim rsUeberhoehungsneigungVerwenden As Object
        Dim rechteckBeginReferenzlinie As Double
        'Variables for US
        Dim dickeUnterbeton As Double
        'Variables for Rückenstütze
        Dim breiteRueckenstuetze As Double
        Dim versatzRueckenstuetze, abtreppungRueckenstuetze As Double
        'Vorgabequerneigung
        Dim vorgabequerneigung As Double
        Dim ueberhoehungsneigungVerwenden As Long

        'ParamsLong / ParamsDouble===========================================================
        Try : seite = oParamsLong.Value("Side") : Catch : seite = seiteDefault : End Try
        ' Only Side = 1 mirrors the section, with a factor of -1. Any other value, including 0 or
        ' 2, builds towards positive offsets. Every horizontal step below is multiplied by this
        ' factor.
        Dim seitenfaktor As SByte = 1
        If seite = 1 Then
            seitenfaktor = -1
        Else
            seitenfaktor = 1
        End If

        ' Each read is wrapped so that a failing lookup yields the constant default instead of
        ' aborting the draw.
        Try : bordhoehe = oParamsDouble.Value("bordhoehe") : Catch : bordhoehe = bordhoeheDefault : End Try
        Try : hoeheDerFase = oParamsDouble.Value("hoeheDerFase") : Catch : hoeheDerFase = hoeheDerFaseDefault : End Try
        Try : auftrittshoehe = oParamsDouble.Value("auftrittshoehe") : Catch : auftrittshoehe = auftrittshoeheDefault : End Try
        Try : bordbreite = oParamsDouble.Value("bordbreite") : Catch : bordbreite = bordbreiteDefault : End Try
        Try : breiteFase = oParamsDouble.Value("breiteFase") : Catch : breiteFase = breiteFaseDefault : End Try

        Try : anzahlRinnsteine = oParamsLong.Value("anzahlRinnsteine") : Catch : anzahlRinnsteine = anzahlRinnsteineDefault : End Try
        Try : rinnsteinhoehe = oParamsDouble.Value("rinnsteinHoehe") : Catch : rinnsteinhoehe = rinnsteinhoeheDefault : End Try
        Try : rinnsteinbreite = oParamsDouble.Value("rinnsteinBreite") : Catch : rinnsteinbreite = rinnsteinbreiteDefault : End Try
        Try : querneigungRinnstein = oParamsDouble.Value("querneigungRinnstein") : Catch : querneigungRinnstein = querneigungRinnsteinDefault : End Try
        Try : rsUeberhoehungsneigungVerwenden = oParamsLong.Value("rsUeberhoehungsneigungVerwenden") : Catch : rsUeberhoehungsneigungVerwenden = rsUeberhoehungsneigungVerwendenDefault : End Try
        ' The gutter slope is replaced by whatever Utilities.GetSlope returns for this side and
        ' flag. The checks further down never correct it, so its sign and size go straight into
        ' the geometry.
        querneigungRinnstein = Utilities.GetSlope(seite, CLng(rsUeberhoehungsneigungVerwenden), corridorState, querneigungRinnstein)

        Try : dickeUnterbeton = oParamsDouble.Value("dickeUnterbeton") : Catch : dickeUnterbeton = dickeUnterbetonDefault : End Try

        Try : breiteRueckenstuetze = oParamsDouble.Value("breiteRueckenstuetze") : Catch : breiteRueckenstuetze = breiteRueckenstuetzeDefault : End Try
        Try : versatzRueckenstuetze = oParamsDouble.Value("versatzRueckenstuetze") : Catch : versatzRueckenstuetze = versatzRueckenstuetzeDefault : End Try
        Try : abtreppungRueckenstuetze = oParamsDouble.Value("abtreppungRueckenstuetze") : Catch : abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault : End Try

        Try : vorgabequerneigung = oParamsDouble.Value("vorgabequerneigung") : Catch : vorgabequerneigung = vorgabequerneigungDefault : End Try
        Try : ueberhoehungsneigungVerwenden = oParamsLong.Value("ueberhoehungsneigungVerwenden") : Catch : ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault : End Try
        ' The bedding slope is resolved the same way, and it is likewise left unchecked
        ' afterwards.
        vorgabequerneigung = Utilities.GetSlope(seite, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)

        'ParamsString========================================================================
        Dim links(12), pnts(12) As String
        With oParamsString
            For i As Byte = 0 To 12
                ' Falls back per key to the defaults that GetInputParametersImplement registers,
                ' so links(1) and links(5) get the two OK_ codes and every other entry gets NONE.
                Try : links(i) = .Value("l" & (i + 1).ToString())
                Catch
                    Select Case i
                        Case 1 : links(i) = "OK_Bordstein,Planung"
                        Case 5 : links(i) = "OK_Rinnstein,Planung"
                        Case Else : links(i) = "NONE"
                    End Select
                End Try
                Try : pnts(i) = .Value("p" & (i + 1).ToString())
                Catch
                    pnts(i) = "NONE"
                End Try
            Next i
        End With

        'Zahlencheck================================================
        If bordhoehe = 0 Then : bordhoehe = bordhoeheDefault : End If
        ' For most dimensions a zero is replaced by the default first and a negative value is then
        ' flipped to its magnitude. So -0.25 becomes 0.25, while 0 becomes 0.3.
        If bordhoehe < 0 Then : bordhoehe = -bordhoehe : End If
        If hoeheDerFase = 0 Then : hoeheDerFase = hoeheDerFaseDefault : End If
        If hoeheDerFase < 0 Then : hoeheDerFase = -hoeheDerFase : End If
        ' Keeps the chamfer height strictly below the curb height: with bordhoehe 0.3, an input of
        ' 0.4 becomes 0.299.
        If hoeheDerFase >= bordhoehe Then : hoeheDerFase = bordhoehe - 0.001 : End If
        If auftrittshoehe = 0 Then : auftrittshoehe = auftrittshoeheDefault : End If
        If auftrittshoehe < 0 Then : auftrittshoehe = -auftrittshoehe : End If
        ' The step height is also held below the curb height, which keeps the chamfer start and
        ' the curb top above its bottom.
        If auftrittshoehe >= bordhoehe Then : auftrittshoehe = bordhoehe - 0.001 : End If
        If bordbreite = 0 Then : bordbreite = bordbreiteDefault : End If
        If bordbreite < 0 Then : bordbreite = -bordbreite : End If
        If breiteFase = 0 Then : breiteFase = breiteFaseDefault : End If
        If breiteFase < 0 Then : breiteFase = -breiteFase : End If
        ' The chamfer width stays below the curb width: 0.2 against a width of 0.15 becomes 0.149.
        If breiteFase >= bordbreite Then : breiteFase = bordbreite - 0.001 : End If

        ' Here the sign is flipped before the zero test, so -2 gives 2 stones. The count sizes
        ' both arrays and every loop, so it ends up at least 1.
        If anzahlRinnsteine < 0 Then : anzahlRinnsteine = -anzahlRinnsteine : End If
        If anzahlRinnsteine = 0 Then : anzahlRinnsteine = anzahlRinnsteineDefault : End If
        ' The bedding thickness is corrected before the gutter height, because the gutter height
        ' cap depends on it.
        If dickeUnterbeton = 0 Then : dickeUnterbeton = dickeUnterbetonDefault : End If
        If dickeUnterbeton < 0 Then : dickeUnterbeton = -dickeUnterbeton : End If
        If rinnsteinhoehe = 0 Then : rinnsteinhoehe = rinnsteinhoeheDefault : End If
        If rinnsteinhoehe < 0 Then : rinnsteinhoehe = -rinnsteinhoehe : End If
        ' Caps the gutter height at curb height plus bedding thickness minus step height. The
        ' defaults allow at most 0.3 + 0.2 - 0.12 = 0.38.
        If rinnsteinhoehe > bordhoehe + dickeUnterbeton - auftrittshoehe Then : rinnsteinhoehe = bordhoehe + dickeUnterbeton - auftrittshoehe : End If
        If rinnsteinbreite = 0 Then : rinnsteinbreite = rinnsteinbreiteDefault : End If
        If rinnsteinbreite < 0 Then : rinnsteinbreite = -rinnsteinbreite : End If

        If breiteRueckenstuetze = 0 Then : breiteRueckenstuetze = breiteRueckenstuetzeDefault : End If
        If breiteRueckenstuetze < 0 Then : breiteRueckenstuetze = -breiteRueckenstuetze : End If
        If versatzRueckenstuetze = 0 Then : versatzRueckenstuetze = versatzRueckenstuetzeDefault : End If
        If versatzRueckenstuetze < 0 Then : versatzRueckenstuetze = -versatzRueckenstuetze : End If
        ' The back support offset stays below the curb height.
        If versatzRueckenstuetze >= bordhoehe Then : versatzRueckenstuetze = bordhoehe - 0.001 : End If
        If abtreppungRueckenstuetze = 0 Then : abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault : End If
        If abtreppungRueckenstuetze < 0 Then : abtreppungRueckenstuetze = -abtreppungRueckenstuetze : End If
        ' The step must fit into what the offset leaves of the curb height: with defaults it is
        ' capped at 0.3 - 0.11 - 0.001 = 0.189.
        If abtreppungRueckenstuetze >= bordhoehe - versatzRueckenstuetze Then : abtreppungRueckenstuetze = bordhoehe - versatzRueckenstuetze - 0.001 : End If

        'Für die Bordsteinoberseite braucht man zwei Punkte:
        p0 = corridorState.Points
        Dim rx As Double = 0, ry As Double = 0
        'Momentaner Punktestand
        'Hauptachse: 1 Punkt und Anzahl Punkte links Rinnstein + Bordstein
        'Fase: 1 Punkt
        'Rinnstein: 2 Punkte pro Rinnstein
        'Unterbeton: 2 Punkte
        'Rückenstütze: 3 Punkte
        'Rest: 7 Punkte, welche immer dieselben sind.
        Dim allePunkte As Point()
        ' Holds 2n+13 points. Slots 0 to 2n+1 are the stone corners, even slots on the top line
        ' and odd slots on the bottom line. Slot 2n+2 is the origin, and slots 2n+3 to 2n+12 are
        ' the curb, bedding and back support points. With n = 3 the array has 19 entries.
        ReDim allePunkte(2 * anzahlRinnsteine + 12)
        ' The origin is added to the point collection first, even though it sits at slot 2n+2 of
        ' the array.
        allePunkte(2 + 2 * anzahlRinnsteine) = p0.Add(rx, ry, "")

        'Rechts von der Mittelachse
        If querneigungRinnstein < 0 Then
            ' For a falling slope, the first top corner is shifted off the origin by
            ' |q|*h/sqrt(1+q²) horizontally. This makes the start edge from point 0 to point 1
            ' perpendicular to the sloped top. For a rising slope the same shift is applied to the
            ' bottom line further down.
            rx = seitenfaktor * Abs(querneigungRinnstein) * rinnsteinhoehe / Sqrt(1 + querneigungRinnstein ^ 2)
            ' seitenfaktor enters twice, once inside rx and once here. The resulting elevation
            ' sign therefore depends only on the slope, so a positive slope rises away from the
            ' axis on either side.
            ry = querneigungRinnstein * seitenfaktor * rx
        End If
        allePunkte(0) = p0.Add(rx, ry, "")
        Utilities.AddCodeToPoint(p0, allePunkte(0).Index, pnts(6))
        ' Turns the width measured along the slope into its horizontal projection: at slope 0.05,
        ' a width of 0.1 becomes 0.1/sqrt(1.0025) ≈ 0.0999.
        rinnsteinbreite = rinnsteinbreite / Sqrt(1 + querneigungRinnstein ^ 2) 'frisst die Querneigung dieser Rinnsteine?
        ' Top corners 2, 4, …, 2n each step one projected width outward and stay on y = q*s*x.
        ' With q = 0, width 0.1 and n = 3, they land at offsets 0.1, 0.2 and 0.3, all at elevation
        ' 0.
        For i As Long = 1 To anzahlRinnsteine
            rx += seitenfaktor * rinnsteinbreite
            ry = querneigungRinnstein * seitenfaktor * rx
            allePunkte(2 * i) = p0.Add(rx, ry, "")
        Next i
        ' The outermost top corner receives p6, from pnts(5).
        Utilities.AddCodeToPoint(p0, allePunkte(2 * anzahlRinnsteine).Index, pnts(5))

        'Links von der Mittelachse
        If querneigungRinnstein > 0 Then
            rx = seitenfaktor * Abs(querneigungRinnstein) * rinnsteinhoehe / Sqrt(1 + querneigungRinnstein ^ 2)
            ry = querneigungRinnstein * seitenfaktor * rx
        Else
            rx = 0
        End If
        ' The bottom line is the top line lowered vertically by h*sqrt(1+q²), which leaves a
        ' perpendicular distance of h between them. In the q = 0, h = 0.1 example the bottom
        ' corners sit at -0.1.
        rechteckBeginReferenzlinie = -rinnsteinhoehe * Sqrt(1 + querneigungRinnstein ^ 2)
        ' Overwrites the elevation from the rising-slope branch, so only that branch's rx
        ' survives.
        ry = querneigungRinnstein * seitenfaktor * rx + rechteckBeginReferenzlinie
        allePunkte(1) = p0.Add(rx, ry, "")
        Utilities.AddCodeToPoint(p0, allePunkte(1).Index, pnts(7))
        ' Bottom corners 3, 5, …, 2n+1 advance by the same width as the top corners. Each joint
        ' from 2i to 2i+1 is therefore parallel to the start edge.
        For i As Long = 1 To anzahlRinnsteine
            rx += seitenfaktor * rinnsteinbreite
            ry = querneigungRinnstein * seitenfaktor * rx + rechteckBeginReferenzlinie
            allePunkte(2 * i + 1) = p0.Add(rx, ry, "")
        Next i
        Utilities.AddCodeToPoint(p0, allePunkte(2 * anzahlRinnsteine + 1).Index, pnts(8))

        'Bordkante
        If querneigungRinnstein > 0 Then
            ' The curb foot is placed at whichever last stone corner reaches further out: the
            ' bottom one for a rising slope, the top one otherwise. In the example it lies at
            ' offset 0.3.
            rx = allePunkte(2 * anzahlRinnsteine + 1).Offset
        Else
            rx = allePunkte(2 * anzahlRinnsteine).Offset
        End If
        ' Puts the foot back onto the top slope line. Abs(rx) gives the same result as q*s*x on a
        ' mirrored side.
        ry = querneigungRinnstein * Abs(rx)
        allePunkte(2 * anzahlRinnsteine + 3) = p0.Add(rx, ry, "")
        'Nullpunkt : Obere Kante Bordstein
        ry = allePunkte(2 * anzahlRinnsteine + 3).Elevation + auftrittshoehe - hoeheDerFase
        ' The chamfer start sits at foot elevation plus step height minus chamfer height. The
        ' default 0.12 and 0.12 cancel, so it lies at the foot elevation, 0 in the example.
        allePunkte(2 * anzahlRinnsteine + 4) = p0.Add(rx, ry, "")
        'Punkt unten nach Fase
        rx = allePunkte(2 * anzahlRinnsteine + 3).Offset + seitenfaktor * breiteFase
        ' The curb top is foot elevation plus step height, and the chamfer end lies breiteFase
        ' further out: offset 0.33, elevation 0.12 with defaults.
        ry = allePunkte(2 * anzahlRinnsteine + 3).Elevation + auftrittshoehe
        allePunkte(2 * anzahlRinnsteine + 5) = p0.Add(rx, ry, "")

        ' Codes are assigned in reverse: the chamfer start gets p2 (pnts(1)) and the chamfer end
        ' gets p1 (pnts(0)).
        For i As Byte = 0 To 1
            Utilities.AddCodeToPoint(p0, allePunkte(2 * anzahlRinnsteine + 4 + i).Index, pnts(1 - i))
        Next i

        'Punkt auf Bordbreite:
        rx = allePunkte(2 * anzahlRinnsteine + 3).Offset + seitenfaktor * bordbreite
        ' Reuses the curb top elevation still held in ry, which puts the back top corner at offset
        ' 0.45, elevation 0.12 in the example.
        allePunkte(2 * anzahlRinnsteine + 6) = p0.Add(rx, ry, "")
        'Punkt auf Bordhöhe:
        ry -= bordhoehe
        ' ry now holds the curb bottom, 0.12 - 0.3 = -0.18 in the example. The next point goes
        ' back to the foot offset at this same elevation.
        allePunkte(2 * anzahlRinnsteine + 7) = p0.Add(rx, ry, "")
        'Punkt unten schräg:
        rx = allePunkte(2 * anzahlRinnsteine + 3).Offset
        allePunkte(2 * anzahlRinnsteine + 8) = p0.Add(rx, ry, "")
        ' The back top, back bottom and front bottom corners get p5, p4 and p3, in that order.
        For i As Byte = 0 To 2
            Utilities.AddCodeToPoint(p0, allePunkte(2 * anzahlRinnsteine + 6 + i).Index, pnts(4 - i))
        Next i

        'Punkte Unterbeton
        'Punkt weiter unten:
        rx = 0
        ' The bedding's inner bottom corner lies at offset 0, straight under the origin,
        ' dickeUnterbeton below the curb bottom: -0.38 in the example.
        ry -= dickeUnterbeton
        allePunkte(2 * anzahlRinnsteine + 9) = p0.Add(rx, ry, "")
        'Punkt auf Bordbreite mit Querneigung
        rx = allePunkte(2 * anzahlRinnsteine + 6).Offset + seitenfaktor * breiteRueckenstuetze
        ' Applies the bedding slope to the absolute offset. At offset 0.55 with -0.025, the outer
        ' bottom corner drops to -0.38 - 0.01375 = -0.39375.
        ry += vorgabequerneigung * Abs(rx)
        allePunkte(2 * anzahlRinnsteine + 10) = p0.Add(rx, ry, "")
        'Rückenstütze
        'Punkt schräg unten:
        ry = allePunkte(2 * anzahlRinnsteine + 6).Elevation - versatzRueckenstuetze - abtreppungRueckenstuetze
        ' The outer step corner lies versatz plus abtreppung below the curb top: 0.12 - 0.11 -
        ' 0.03 = -0.02.
        allePunkte(2 * anzahlRinnsteine + 11) = p0.Add(rx, ry, "")
        'Punkt unten
        rx = allePunkte(2 * anzahlRinnsteine + 6).Offset
        ' The inner step corner, against the curb's back face, lies only versatz below the curb
        ' top (0.01 in the example). The drop between the two step corners therefore equals
        ' abtreppung.
        ry = allePunkte(2 * anzahlRinnsteine + 3).Elevation + auftrittshoehe - versatzRueckenstuetze
        allePunkte(2 * anzahlRinnsteine + 12) = p0.Add(rx, ry, "")
        ' The four bedding and back support points take p10 to p13.
        For i As Byte = 0 To 3
            Utilities.AddCodeToPoint(p0, allePunkte(2 * anzahlRinnsteine + 9 + i).Index, pnts(9 + i))
        Next i
        'Zu verbindende Punkte...

        'Verbinden von Punkten für Rinnstein ......
        '=========================================================================================
        'Der Form halber zuerst einer Seite alles hinzufügen...
        l0 = corridorState.Links
        ' One two-element buffer is refilled before every link is added.
        Dim punkteRinnstein(1) As Point
        ' Holds 3n+17 links, filled in a fixed order because the shape code below addresses them
        ' by index. Slots 0..n-1 are the stone tops, n..2n-1 the stone bottoms, 2n the start edge,
        ' 2n+1..3n-1 the inner joints, 3n the outer edge, 3n+1..3n+5 the curb outline and
        ' 3n+5..3n+16 the bedding outline.
        Dim alleLinks(3 * anzahlRinnsteine + 16) As Link
        With l0
            'Die Anzahl Punkte ist anzahlRinnsteine+1. Die Seite hat keine Unterteilung in Anzahl Punkten, Bei der anderen Seite ist es diejenige von links + 2.
            'Ausserdem gibt es links noch: Mittelachse, Bordkante, Unterbeton, 6, Rückenstütze, 3
            For i As Long = 1 To anzahlRinnsteine
                ' Top segments run from corner 2i back to 2i-2, and all of them carry l6.
                punkteRinnstein(0) = allePunkte(2 * i)
                punkteRinnstein(1) = allePunkte(2 * i - 2)
                alleLinks(i - 1) = .Add(punkteRinnstein, "")
                Utilities.AddCodeToLink(l0, alleLinks(i - 1).Index, links(5)) 'Punkte von Punkte i-1 bis Punkt i

            Next i
            For i As Long = 1 To anzahlRinnsteine
                ' Bottom segments run outward from corner 2i-1 to 2i+1, and all of them carry l8.
                punkteRinnstein(0) = allePunkte(2 * i - 1)
                punkteRinnstein(1) = allePunkte(2 * i + 1)
                alleLinks(i + anzahlRinnsteine - 1) = .Add(punkteRinnstein, "")
                Utilities.AddCodeToLink(l0, alleLinks(i + anzahlRinnsteine - 1).Index, links(7)) 'Punkte von Punkte i-1 bis Punkt i
            Next i
            'Setzt eine Verbindung zur Mittelachse:
            punkteRinnstein(0) = allePunkte(0)
            punkteRinnstein(1) = allePunkte(1)
            ' The start edge at the axis carries l7.
            alleLinks(2 * anzahlRinnsteine) = .Add(punkteRinnstein, "")
            Utilities.AddCodeToLink(l0, alleLinks(2 * anzahlRinnsteine).Index, links(6))
            'Achse von Rinnstein mit Punkten anfangend bei 0
            For i As Long = 1 To anzahlRinnsteine - 1
                punkteRinnstein(0) = allePunkte(2 * i)
                punkteRinnstein(1) = allePunkte(2 * i + 1)
                alleLinks(2 * anzahlRinnsteine + i) = .Add(punkteRinnstein, "")
            Next i
            'Verbindung zur Fase:
            punkteRinnstein(0) = allePunkte(2 * anzahlRinnsteine)
            punkteRinnstein(1) = allePunkte(2 * anzahlRinnsteine + 1)
            ' The outer edge of the last stone carries l9.
            alleLinks(3 * anzahlRinnsteine) = .Add(punkteRinnstein, "")
            Utilities.AddCodeToLink(l0, alleLinks(3 * anzahlRinnsteine).Index, links(8))
            'Verbindung zum Bord
            punkteRinnstein(0) = allePunkte(2 * anzahlRinnsteine + 8)
            punkteRinnstein(1) = allePunkte(2 * anzahlRinnsteine + 4)
            ' The curb front face, running from its bottom front corner up to the chamfer start.
            alleLinks(3 * anzahlRinnsteine + 1) = .Add(punkteRinnstein, "")
            'Verbindung Fase nach unten
            punkteRinnstein(0) = allePunkte(2 * anzahlRinnsteine + 4)
            punkteRinnstein(1) = allePunkte(2 * anzahlRinnsteine + 5)
            alleLinks(3 * anzahlRinnsteine + 2) = .Add(punkteRinnstein, "")
            'Verbindung Bordbreite
            punkteRinnstein(0) = allePunkte(2 * anzahlRinnsteine + 5)
            punkteRinnstein(1) = allePunkte(2 * anzahlRinnsteine + 6)
            alleLinks(3 * anzahlRinnsteine + 3) = .Add(punkteRinnstein, "")
            ' The front face, chamfer and top get l3, l2 and l1, so the default OK_Bordstein code
            ' in l2 lands on the chamfer link.
            For i As Byte = 1 To 3
                Utilities.AddCodeToLink(l0, alleLinks(3 * anzahlRinnsteine + i).Index, links(3 - i))
            Next i
            'Bordbreite nach unten
            punkteRinnstein(0) = allePunkte(2 * anzahlRinnsteine + 6)
            punkteRinnstein(1) = allePunkte(2 * anzahlRinnsteine + 7)
            alleLinks(3 * anzahlRinnsteine + 4) = .Add(punkteRinnstein, "")
            punkteRinnstein(0) = allePunkte(2 * anzahlRinnsteine + 7)
            punkteRinnstein(1) = allePunkte(2 * anzahlRinnsteine + 8)
            alleLinks(3 * anzahlRinnsteine + 5) = .Add(punkteRinnstein, "")
            ' The back face gets l5 and the curb bottom gets l4.
            For i As Byte = 0 To 1
                Utilities.AddCodeToLink(l0, alleLinks(3 * anzahlRinnsteine + 4 + i).Index, links(4 - i))
            Next i
            'Verbindung von unterer Kante Fase zur Rückenstütze oben
            punkteRinnstein(0) = allePunkte(2 * anzahlRinnsteine + 8)
            punkteRinnstein(1) = allePunkte(2 * anzahlRinnsteine + 3)
            ' Runs down from the curb's bottom front corner to the foot point on the top slope
            ' line. This continues the bedding loop, which starts with the curb bottom.
            alleLinks(3 * anzahlRinnsteine + 6) = .Add(punkteRinnstein, "")
            'Rückenstütze hoch zur Abtreppung
            punkteRinnstein(0) = allePunkte(2 * anzahlRinnsteine + 3)
            punkteRinnstein(1) = allePunkte(2 * anzahlRinnsteine)
            ' Continues from the foot point to the outermost top stone corner.
            alleLinks(3 * anzahlRinnsteine + 7) = .Add(punkteRinnstein, "")
            'Parallele Seite: Oberkante Rinnstein
            punkteRinnstein(0) = allePunkte(2 * anzahlRinnsteine)
            punkteRinnstein(1) = allePunkte(2 * anzahlRinnsteine + 1)
            ' Joins the same two corners as the outer edge link 3n, as a separate link belonging
            ' to the bedding loop.
            alleLinks(3 * anzahlRinnsteine + 8) = .Add(punkteRinnstein, "")
            punkteRinnstein(0) = allePunkte(2 * anzahlRinnsteine + 1)
            punkteRinnstein(1) = allePunkte(1)
            ' Runs along the bottom line beneath all stones, straight from the last bottom corner
            ' to the first.
            alleLinks(3 * anzahlRinnsteine + 9) = .Add(punkteRinnstein, "")
            punkteRinnstein(0) = allePunkte(1)
            punkteRinnstein(1) = allePunkte(0)
            ' The start edge again, in the opposite direction, as part of the bedding loop.
            alleLinks(3 * anzahlRinnsteine + 10) = .Add(punkteRinnstein, "")
            punkteRinnstein(0) = allePunkte(0)
            punkteRinnstein(1) = allePunkte(2 * anzahlRinnsteine + 2)
            ' Reaches the origin. For a zero or rising slope, point 0 lies at the origin, so this
            ' link has zero length.
            alleLinks(3 * anzahlRinnsteine + 11) = .Add(punkteRinnstein, "")
            punkteRinnstein(0) = allePunkte(2 * anzahlRinnsteine + 2)
            punkteRinnstein(1) = allePunkte(2 * anzahlRinnsteine + 9)
            ' Runs down the axis from the origin to the bedding's inner bottom corner.
            alleLinks(3 * anzahlRinnsteine + 12) = .Add(punkteRinnstein, "")
            'Unterbeton nach oben
            For i As Byte = 1 To 3
                ' Adds the outer bottom edge, the outer step face and the step itself as links
                ' 3n+13 to 3n+15.
                punkteRinnstein(0) = allePunkte(2 * anzahlRinnsteine + i + 8)
                punkteRinnstein(1) = allePunkte(2 * anzahlRinnsteine + i + 9)
                alleLinks(3 * anzahlRinnsteine + i + 12) = .Add(punkteRinnstein, "")
            Next i
            'Unterbeton hinten Oberkante:
            For i As Byte = 0 To 3
                ' Codes l10 to l13 go to the axis link and these three links, in that order.
                Utilities.AddCodeToLink(l0, alleLinks(3 * anzahlRinnsteine + 12 + i).Index, links(9 + i))
            Next i
            punkteRinnstein(0) = allePunkte(2 * anzahlRinnsteine + 12)
            punkteRinnstein(1) = allePunkte(2 * anzahlRinnsteine + 7)
            ' Closes the bedding loop back at the curb's back bottom corner.
            alleLinks(3 * anzahlRinnsteine + 16) = .Add(punkteRinnstein, "")
        End With

        s0 = corridorState.Shapes
        'Linie machen ohne Boden:
        Dim rinnsteineLinien(3) As Link
        ' Each stone shape consists of its top, its inner side, its bottom and its outer side. For
        ' stone i the sides are links 2n+i-1 and 2n+i, so stone 1 uses the start edge and stone n
        ' uses the outer edge.
        For i As Long = 1 To anzahlRinnsteine
            rinnsteineLinien(0) = alleLinks(i - 1)
            rinnsteineLinien(1) = alleLinks(i + 2 * anzahlRinnsteine - 1)
            rinnsteineLinien(2) = alleLinks(i + anzahlRinnsteine - 1)
            rinnsteineLinien(3) = alleLinks(i + 2 * anzahlRinnsteine)

            s0.Add(rinnsteineLinien, oParamsString.Value("s3"))
        Next i
        'Linie machen für Bordstein (ohne Fase)
        Dim bordsteinLinien(4) As Link
        For i As Byte = 0 To 4
            ' Links 3n+1 to 3n+5 form the closed curb outline through points 2n+8, 2n+4, 2n+5,
            ' 2n+6, 2n+7 and back.
            bordsteinLinien(i) = alleLinks(3 * anzahlRinnsteine + 1 + i)
        Next i
        s0.Add(bordsteinLinien, oParamsString.Value("s1"))
        Dim unterbetonLinien(11) As Link
        For i As Byte = 0 To 11
            ' The twelve links 3n+5 to 3n+16 form the closed bedding outline. It starts with the
            ' curb bottom, which it shares with the curb shape, and wraps beneath the gutter
            ' stones.
            unterbetonLinien(i) = alleLinks(3 * anzahlRinnsteine + 5 + i)
        Next i
        s0.Add(unterbetonLinien, oParamsString.Value("s2"))

        'CorridorState zurücksetzen
        oParamsLong.Add("Side", seiteDefault)
        ' After drawing, every parameter is added again with the same keys and defaults as in
        ' GetInputParametersImplement, so both blocks have to be changed together.
        oParamsDouble.Add("bordhoehe", bordhoeheDefault)
        oParamsDouble.Add("hoeheDerFase", hoeheDerFaseDefault)
        oParamsDouble.Add("auftrittshoehe", auftrittshoeheDefault)
        oParamsDouble.Add("bordbreite", bordbreiteDefault)
        oParamsDouble.Add("breiteFase", breiteFaseDefault)
        oParamsLong.Add("anzahlRinnsteine", anzahlRinnsteineDefault)
        oParamsDouble.Add("rinnsteinHoehe", rinnsteinhoeheDefault)
        oParamsDouble.Add("rinnsteinBreite", rinnsteinbreiteDefault)
        oParamsDouble.Add("querneigungRinnstein", querneigungRinnsteinDefault)
        oParamsLong.Add("rsUeberhoehungsneigungVerwenden", rsUeberhoehungsneigungVerwendenDefault)
        oParamsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
        oParamsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        oParamsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        oParamsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        oParamsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
        oParamsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
        ' ParamsString is fetched again from corridorState before the string defaults are
        ' re-added.
        oParamsString = corridorState.ParamsString
        With oParamsString
            For i As Byte = 0 To 12
                Select Case i
                    Case 1 : .Add("l" & (i + 1).ToString(), "OK_Bordstein,Planung")
                    Case 5 : .Add("l" & (i + 1).ToString(), "OK_Rinnstein,Planung")
                    Case Else : .Add("l" & (i + 1).ToString(), "NONE")
                End Select
                .Add("p" & (i + 1).ToString(), "NONE")
            Next i
            .Add("s1", "Bordstein")
            .Add("s2", "Unterbeton")
            .Add("s3", "Rinnstein")
        End With
    End Sub
#End Region
End Class 'KombinationBordFaseRinnstein : SATemplate
