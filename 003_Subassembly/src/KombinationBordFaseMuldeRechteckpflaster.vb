' Builds a corridor cross-section from four parts: a curb with a chamfered face, a trough of
' paving stones, and a concrete bed with a stepped back support. These are drawn as points, links
' and shapes in the CorridorState. GetInputParametersImplement and GetOutputParametersImplement
' register the parameters with their defaults. DrawImplement reads the parameters back, using the
' same defaults as fallbacks, and clamps them. It then works in a fixed order: trough top points,
' the offset stone bottoms, a horizontal shift that puts the innermost stone's bottom corner at
' offset zero, then curb and support points, links and shapes. Links and shapes refer to points
' and links through computed array slots, so the slot layout in ptvla and lnkLa must stay in step
' across every stage.
Imports System
Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.DatabaseServices

''' <summary>
''' Overrides the SATemplate hooks for parameter registration and drawing; the constants below serve
''' both as registered defaults and as the fallbacks DrawImplement uses when a value is missing or
''' zero.
''' </summary>
Public Class KombinationBordFaseMuldeRechteckpflaster
    Inherits SATemplate

#Region "defaults"
    Const seiteDefault As Integer = 0
    Const bordhoeheDefault As Double = 0.3 'Höhe des Bordsteins über Kranz
    Const hoeheDerFaseDefault As Double = 0.12 'Abstand vom Kranz zwischen Fase und Bord
    Const auftrittshoeheDefault As Double = 0.12 'Abstand der Fase zur OKF
    Const bordbreiteDefault As Double = 0.15 'Breite des Bordsteins am Kranz
    Const breiteFaseDefault As Double = 0.03  'Breite der Fase
    ''' <summary>
    ''' DrawImplement mirrors a negative count first, then replaces anything below 2 with this
    ''' default.
    ''' </summary>
    Const anzahlPflastersteineDefault As Integer = 5 'bei Mulde (mit unterem Kranzpunkt)
    Const pflastersteinhoeheDefault As Double = 0.1
    ''' <summary>
    ''' Zero draws a flat row of stones; any other value draws a circular arc or, for a deep trough,
    ''' a parabola.
    ''' </summary>
    Const muldentiefeDefault As Double = 0.03
    Const pflastersteinbreiteDefault As Double = 0.1
    ''' <summary>
    ''' Only the starting value of the gesamtbreite output; DrawImplement overwrites it with the
    ''' measured width.
    ''' </summary>
    Const gesamtbreiteDefault As Double = 0.5336958971900989
    Const dickeUnterbetonDefault As Double = 0.2 'Betonhoehe unter Bordstein und Pflaster
    Const breiteRueckenstuetzeDefault As Double = 0.1
    Const versatzRueckenstuetzeDefault As Double = 0.11 'zwischen Vorderkante und Hinterkante Bordstein
    Const abtreppungRueckenstuetzeDefault As Double = 0.03
    ''' <summary>
    ''' Slope per unit of offset; it tilts only the far bottom corner of the bed.
    ''' </summary>
    Const vorgabequerneigungDefault As Double = -0.025
    Const ueberhoehungsneigungVerwendenDefault As Integer = 0
#End Region

#Region "parameters"
    ''' <summary>
    ''' Each name here must match the key DrawImplement reads, since a mismatch only makes the read
    ''' fall back to the constant silently.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetInputParametersImplement(corridorState)
        Dim ParamsLong As ParamLongCollection = corridorState.ParamsLong
        Dim ParamsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        'through which side should we go? 0=left   1=right
        ParamsLong.Add("Side", seiteDefault)

        ParamsDouble.Add("bordhoehe", bordhoeheDefault)

        ParamsDouble.Add("hoeheDerFase", hoeheDerFaseDefault)  'Abstand vom Kranz zwischen Fase und Bord
        ParamsDouble.Add("auftrittshoehe", auftrittshoeheDefault)  'Abstand der Fase zur OKF
        ParamsDouble.Add("bordbreite", bordbreiteDefault) 'Breite des Bordsteins am Kranz
        ParamsDouble.Add("breiteFase", breiteFaseDefault) 'Breite der Fase


        ParamsLong.Add("anzahlPflastersteine", anzahlPflastersteineDefault) 'bei Mulde (mit unterem Kranzpunkt)
        ParamsDouble.Add("pflastersteinhoehe", pflastersteinhoeheDefault)
        ParamsDouble.Add("muldentiefe", muldentiefeDefault)
        ParamsDouble.Add("pflastersteinbreite", pflastersteinbreiteDefault)

        ParamsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault) 'Betonhoehe unter Bordstein und Pflaster und Rückenstütze
        ParamsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        ParamsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault) 'zwischen Vorderkante und Hinterkante Bordstein
        ParamsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        ParamsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
        ParamsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)

        Dim ParamsString As ParamStringCollection = corridorState.ParamsString
        ' Creates link-code slots l1 to l10; only l2 and l6 carry codes by default, and
        ' DrawImplement repeats the same defaults in its fallback and again at its end.
        For i As Byte = 0 To 9
            Select Case i
                Case 1
                    ParamsString.Add("l" & (i + 1).ToString, "OK_Bordstein,Planung")
                Case 5
                    ParamsString.Add("l" & (i + 1).ToString, "OK_Pflastermulde,Planung")
                Case Else
                    ParamsString.Add("l" & (i + 1).ToString, "NONE")
            End Select
        Next i

        'pointgroups
        For i As Byte = 0 To 10
            ' Point-code slots p1 to p11, one for each curb, support and bed point that receives a
            ' code.
            ParamsString.Add("p" & (i + 1).ToString, "NONE")
        Next i

        'output codes
        ParamsString.Add("s1", "Bordstein")
        ParamsString.Add("s2", "Unterbeton")
        ParamsString.Add("s3", "Pflastermulde")
    End Sub

    ''' <summary>
    ''' Declares gesamtbreite as an output so the corridor exposes the width DrawImplement measures;
    ''' the value given here is replaced on each draw.
    ''' </summary>
    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetOutputParametersImplement(corridorState)
        Dim ParamsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim oP As Autodesk.Civil.Runtime.IParam
        'total width needed:
        oP = ParamsDouble.Add("gesamtbreite", gesamtbreiteDefault)
        oP.DisplayName = "2621"
        If Not oP Is Nothing Then oP.Access = Autodesk.Civil.Runtime.ParamAccessType.Output
    End Sub

    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)
        Dim oP As ParamDouble
        Dim ParamsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        'total width needed:
        oP = ParamsDouble.Add("gesamtbreite", 2.0)
        oP.DisplayName = "2621"
    End Sub
#End Region

#Region "draw"
    ''' <summary>
    ''' Reads and clamps every parameter, then fills ptvla with 3n+12 slots for n stones: 0..n
    ''' trough top, n+1..3n stone bottoms in pairs, 3n+1..3n+5 curb, 3n+6..3n+11 bed and support.
    ''' Links are kept in lnkLa so the three shapes can be assembled from them afterwards.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)
        'get all the parameters for easier reading
        Dim ParamsLong As ParamLongCollection = corridorState.ParamsLong
        Dim ParamsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim ParamsString As ParamStringCollection = corridorState.ParamsString

        Dim Side As Long
        ' Every read is wrapped in Try so a missing or unreadable parameter falls back to its
        ' constant instead of aborting the draw.
        Try : Side = ParamsLong.Value("Side")
        Catch : Side = seiteDefault
        End Try

        'set the multiplier for left and right
        Dim Direction As SByte = 1
        ' Only Side = 1 mirrors the section; any other value, including 0, keeps offsets positive,
        ' and every horizontal step below is multiplied by Direction.
        If Side = 1 Then
            Direction = -1
        Else
            Direction = 1
        End If

        'get the parameter values

        'Mass des Bordsteins bestehend aus Bord+Fase+Auftritt
        Dim bordhoehe As Double 'Höhe des Bordsteins über Kranz
        Try : bordhoehe = ParamsDouble.Value("bordhoehe")
        Catch : bordhoehe = bordhoeheDefault
        End Try

        Dim hoeheDerFase As Double 'Abstand vom Kranz zwischen Fase und Bord
        Try : hoeheDerFase = ParamsDouble.Value("hoeheDerFase")
        Catch : hoeheDerFase = hoeheDerFaseDefault
        End Try

        Dim auftrittshoehe As Double  'Abstand der Fase zur OKF
        Try : auftrittshoehe = ParamsDouble.Value("auftrittshoehe")
        Catch : auftrittshoehe = auftrittshoeheDefault
        End Try

        Dim bordbreite As Double 'Breite des Bordsteins am Kranz
        Try : bordbreite = ParamsDouble.Value("bordbreite")
        Catch : bordbreite = bordbreiteDefault
        End Try

        Dim breiteFase As Double  'Breite der Fase
        Try : breiteFase = ParamsDouble.Value("breiteFase")
        Catch : breiteFase = breiteFaseDefault
        End Try

        'Pflastermulde
        Dim anzahlPflastersteine As Long 'bei Mulde (mit unterem Kranzpunkt)
        Try : anzahlPflastersteine = ParamsLong.Value("anzahlPflastersteine")
        Catch : anzahlPflastersteine = anzahlPflastersteineDefault
        End Try

        Dim pflastersteinhoehe As Double 'Höhe eines Pflastersteins
        Try : pflastersteinhoehe = ParamsDouble.Value("pflastersteinhoehe")
        Catch : pflastersteinhoehe = pflastersteinhoeheDefault
        End Try

        Dim muldentiefe As Double 'tiefster Punkt der Mulde
        Try : muldentiefe = ParamsDouble.Value("muldentiefe")
        Catch : muldentiefe = muldentiefeDefault
        End Try

        Dim pflastersteinbreite As Double 'ohne Fugenbreite
        Try : pflastersteinbreite = ParamsDouble.Value("pflastersteinbreite")
        Catch : pflastersteinbreite = pflastersteinbreiteDefault
        End Try

        Dim dickeUnterbeton As Double 'Betonhoehe unter Bordstein und Pflaster und Rückenstütze
        Try : dickeUnterbeton = ParamsDouble.Value("dickeUnterbeton")
        Catch : dickeUnterbeton = dickeUnterbetonDefault
        End Try

        'Rückenstütze
        Dim breiteRueckenstuetze As Double
        Try : breiteRueckenstuetze = ParamsDouble.Value("breiteRueckenstuetze")
        Catch : breiteRueckenstuetze = breiteRueckenstuetzeDefault
        End Try

        Dim versatzRueckenstuetze As Double 'Abstand zwischen Rückenstützenvorderkante und Innenkante Bordstein auf gleicher Höhe
        Try : versatzRueckenstuetze = ParamsDouble.Value("versatzRueckenstuetze")
        Catch : versatzRueckenstuetze = versatzRueckenstuetzeDefault
        End Try

        Dim abtreppungRueckenstuetze As Double 'Stufe zwischen Unter- und Oberkante
        Try : abtreppungRueckenstuetze = ParamsDouble.Value("abtreppungRueckenstuetze")
        Catch : abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        End Try

        'slope of the pavement if the superelevation slopes is not taken
        Dim vorgabequerneigung As Double
        Try : vorgabequerneigung = ParamsDouble.Value("vorgabequerneigung")
        Catch : vorgabequerneigung = vorgabequerneigungDefault 'e.g. -0.025 ist 2,5% Gefälle
        End Try

        'slope of the pavement in case the superelevation slopes is taken
        Dim ueberhoehungsneigungVerwenden As Long
        Try : ueberhoehungsneigungVerwenden = ParamsLong.Value("ueberhoehungsneigungVerwenden")
        Catch : ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
        End Try

        'gets the vorgabequerneigung from the superelevation slopes:
        vorgabequerneigung = Utilities.GetSlope(Side, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)

        'array for the pointcodes of edge and shape codes
        Dim linkcodes(9) As String
        ' linkcodes holds l1..l10 at indexes 0..9 and pointgroups holds p1..p11 at 0..10, so a
        ' code's parameter name is its index plus one.
        Dim pointgroups(10) As String
        For k As Byte = 0 To 9
            Try
                linkcodes(k) = ParamsString.Value("l" & (k + 1).ToString)
            Catch
                ' Fallbacks repeat the registered defaults, so a missing l2 or l6 still codes the
                ' chamfer and the stone-top links.
                Select Case k
                    Case 1
                        linkcodes(k) = "OK_Bordstein,Planung"
                    Case 5
                        linkcodes(k) = "OK_Pflastermulde,Planung"
                    Case Else
                        linkcodes(k) = "NONE"
                End Select
            End Try
        Next k
        For k As Byte = 0 To 10
            Try
                pointgroups(k) = ParamsString.Value("p" & (k + 1).ToString)
            Catch
                pointgroups(k) = "NONE"
            End Try
        Next k

        'make sure nothing snafu in the paramvalues
        If bordhoehe = 0.0 Then bordhoehe = bordhoeheDefault
        ' Each value is sanitised in order: zero becomes the default, a negative is mirrored, and
        ' sizes that must fit inside the curb are capped 1/1000 below it, e.g. hoeheDerFase 0.35
        ' with bordhoehe 0.3 becomes 0.299. The caps run after the sign flips because they compare
        ' magnitudes.
        If bordhoehe < 0.0 Then bordhoehe = -bordhoehe
        If hoeheDerFase = 0.0 Then hoeheDerFase = hoeheDerFaseDefault
        If hoeheDerFase < 0.0 Then hoeheDerFase = -hoeheDerFase
        If hoeheDerFase >= bordhoehe Then hoeheDerFase = bordhoehe - 1 / 1000
        If auftrittshoehe = 0.0 Then auftrittshoehe = auftrittshoeheDefault
        If auftrittshoehe < 0.0 Then auftrittshoehe = -auftrittshoehe
        If auftrittshoehe >= bordhoehe Then auftrittshoehe = bordhoehe - 1 / 1000
        If bordbreite = 0.0 Then bordbreite = bordbreiteDefault
        If bordbreite < 0.0 Then bordbreite = -bordbreite
        If breiteFase = 0.0 Then breiteFase = breiteFaseDefault
        If breiteFase < 0.0 Then breiteFase = -breiteFase
        If breiteFase >= bordbreite Then breiteFase = bordbreite - 1 / 1000
        ' Flipping first means -3 gives 3 stones, while 0, 1 and -1 all end up as 5.
        If anzahlPflastersteine < 0 Then anzahlPflastersteine = -anzahlPflastersteine
        If anzahlPflastersteine < 2 Then anzahlPflastersteine = anzahlPflastersteineDefault
        If pflastersteinhoehe = 0.0 Then pflastersteinhoehe = pflastersteinhoeheDefault
        If pflastersteinhoehe < 0.0 Then pflastersteinhoehe = -pflastersteinhoehe
        ' muldentiefe is the only size allowed to stay zero, because zero selects the flat layout
        ' below.
        If muldentiefe < 0.0 Then muldentiefe = -muldentiefe
        If pflastersteinbreite = 0.0 Then pflastersteinbreite = pflastersteinbreiteDefault
        If pflastersteinbreite < 0.0 Then pflastersteinbreite = -pflastersteinbreite
        If dickeUnterbeton = 0.0 Then dickeUnterbeton = dickeUnterbetonDefault
        If dickeUnterbeton < 0.0 Then dickeUnterbeton = -dickeUnterbeton
        If breiteRueckenstuetze = 0.0 Then breiteRueckenstuetze = breiteRueckenstuetzeDefault
        If breiteRueckenstuetze < 0.0 Then breiteRueckenstuetze = -breiteRueckenstuetze
        If versatzRueckenstuetze = 0.0 Then versatzRueckenstuetze = versatzRueckenstuetzeDefault
        If versatzRueckenstuetze < 0.0 Then versatzRueckenstuetze = -versatzRueckenstuetze
        If versatzRueckenstuetze >= bordhoehe Then versatzRueckenstuetze = bordhoehe - 1 / 1000
        If abtreppungRueckenstuetze = 0.0 Then abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
        If abtreppungRueckenstuetze < 0.0 Then abtreppungRueckenstuetze = -abtreppungRueckenstuetze
        ' Keeps the support's step inside the height left under the curb top; with defaults the
        ' limit is 0.3 - 0.11 - 0.001 = 0.189.
        If abtreppungRueckenstuetze >= bordhoehe - versatzRueckenstuetze Then abtreppungRueckenstuetze = bordhoehe - versatzRueckenstuetze - 1 / 1000

        'draws it
        Dim pts As PointCollection = corridorState.Points

        'lets go
        Dim x As Double = Direction * anzahlPflastersteine * pflastersteinbreite 'Offset
        Dim h As Double = 0.0 'Höhe
        ' Sized exactly to the highest slot used, 3n+11, so five stones give 27 entries.
        Dim ptvla As Point() = New Point(3 * anzahlPflastersteine + 11) {} 'pointvaluearray
        Dim i As Long
        ' First guess for the bisection below; the flat layout does not use it.
        Dim rc As Double = anzahlPflastersteine * pflastersteinbreite / 2 'Sehne der Pflastermulde
        Dim pb As Double 'Schrittweite zwischen den Punkten der Mulde
        Dim rs As Double
        Dim phi As Double 'Winkel
        Dim rp As Double 'radius des Kreisbogens
        Dim yc As Double 'Höhe des Kreismittelpunkts

        Select Case muldentiefe
            Case 0
                ' Tops lie on h = 0 at steps of one stone width from the outer edge inward, e.g.
                ' 0.5, 0.4 ... 0.0 for five 0.1 stones.
                pb = pflastersteinbreite
                For i = 0 To anzahlPflastersteine
                    ptvla(i) = pts.Add(x, h, "")
                    x = x - Direction * pb
                Next i

            Case Else 'Mulde ist ein Kreisbogen
                ' The chord rc is searched between 0 and the straight width of all stones.
                Dim rcMax As Double = anzahlPflastersteine * pflastersteinbreite
                Dim rcMin As Double = 0
                'find rc
                Dim i2 As Byte
                ' Each pass halves the bracket between rcMin and rcMax, which starts
                ' as 0 to anzahlPflastersteine·pflastersteinbreite. After 20 passes it is that
                ' width over 2^20, e.g. 0.5 / 1048576 ≈ 0.00000048 with the defaults.
                For i2 = 1 To 20
                    ' Compares two diameters. rc^2/(4t)+t is the diameter of the circle with chord
                    ' rc and sag t. atan(2t/rc) is half of that arc's half-angle θ, so
                    ' pflastersteinbreite/sin(θ/n) is the diameter at which each of the n equal
                    ' sub-chords is one stone wide. A positive result means the circle is too
                    ' small, so rc grows; rc ends where the stones fit the arc edge to edge.
                    If -rc ^ 2 / (4 * muldentiefe) - muldentiefe + pflastersteinbreite / Math.Sin(2 / anzahlPflastersteine * Math.Atan(2 * muldentiefe / rc)) > 0 Then
                        rcMin = rc
                        rc = (rcMax + rc) / 2
                    Else
                        rcMax = rc
                        rc = (rcMin + rc) / 2
                    End If
                Next i2
                ' Centre height: the radius (rc/2)^2/(2t) + t/2 minus the sag t, which puts the
                ' arc's lowest point at -t. With defaults rc ends just under 0.5, giving yc of
                ' about 1.0.
                yc = (rc / 2) ^ 2 / (2 * muldentiefe) - muldentiefe / 2
                ' A centre at or above the chord means rc/2 >= muldentiefe and the arc is at most
                ' a semicircle; a trough deeper than half its chord goes to the parabola branch.
                If yc >= 0 Then
                    rs = rc / 2
                    rp = yc + muldentiefe
                    ' phi starts at the outer end point, where cos(phi)*rp = rc/2 puts x at rc.
                    ' Each of the n steps of pb covers an equal share of the arc, and the last
                    ' step lands at offset 0 and height 0 again.
                    phi = Math.Acos(rc / 2 / rp)
                    pb = 2 * (Math.PI / 2 - phi) / anzahlPflastersteine
                    x = Direction * rc
                    ptvla(0) = pts.Add(x, h, "")
                    For i = 1 To anzahlPflastersteine 'Kreisbogen
                        phi = phi + pb
                        x = Direction * (rs + Math.Cos(phi) * rp)
                        h = yc - Math.Sin(phi) * rp
                        ptvla(i) = pts.Add(x, h, "")
                    Next i
                Else
                    ' Parabola through the outer edge and offset 0 at height 0, lowest at
                    ' -muldentiefe mid-width, with a fixed horizontal step of one stone width.
                    pb = pflastersteinbreite
                    For i = 0 To anzahlPflastersteine
                        ptvla(i) = pts.Add(x, h, "")
                        x = x - Direction * pb
                        ' h is computed for the already stepped x, so it belongs to the next slot;
                        ' slot 0 keeps the initial 0.
                        h = 4 * muldentiefe / (anzahlPflastersteine * pflastersteinbreite) ^ 2 * (x - Direction * (anzahlPflastersteine * pflastersteinbreite) / 2) ^ 2 - muldentiefe
                    Next i
                End If
        End Select

        ' Each stone's bottom corners are its top corners moved pflastersteinhoehe along the
        ' segment normal. Deltax and Deltay carry Direction so the normal points downward on both
        ' sides. For a flat 0.1 stone, Deltax = -0.1 and Deltay = 0, so the corners drop straight
        ' by 0.1.
        For i = 1 To anzahlPflastersteine
            'Versatz der Pflastersteine senkrecht zur Tangente um pflastersteinhoehe
            Dim Deltax As Double = Direction * (ptvla(i).Offset - ptvla(i - 1).Offset)
            Dim Deltay As Double = Direction * (ptvla(i - 1).Elevation - ptvla(i).Elevation)
            x = ptvla(i - 1).Offset + (pflastersteinhoehe / Math.Sqrt(Deltay ^ 2 + Deltax ^ 2)) * Deltay
            h = ptvla(i - 1).Elevation + (pflastersteinhoehe / Math.Sqrt(Deltay ^ 2 + Deltax ^ 2)) * Deltax
            ' Stone i's bottom slots are 2i+n-1 under its outer top and 2i+n under its inner top;
            ' neighbours do not share bottom corners, so on a curve each stone keeps its own
            ' rectangle.
            ptvla(2 * i + anzahlPflastersteine - 1) = pts.Add(x, h, "")
            x = ptvla(i).Offset + (pflastersteinhoehe / Math.Sqrt(Deltay ^ 2 + Deltax ^ 2)) * Deltay
            h = ptvla(i).Elevation + (pflastersteinhoehe / Math.Sqrt(Deltay ^ 2 + Deltax ^ 2)) * Deltax
            ptvla(2 * i + anzahlPflastersteine) = pts.Add(x, h, "")
        Next i

        ' Shifts the whole trough so slot 3n, the innermost bottom corner, sits at offset 0. The
        ' reference is read on every pass and slot 3n is the last one changed, so the shift stays
        ' constant throughout.
        For i = 0 To 3 * anzahlPflastersteine
            ptvla(i).Offset = ptvla(i).Offset - ptvla(3 * anzahlPflastersteine).Offset
        Next i

        'unterer Punkt Pflaster, Kranz
        x = ptvla(anzahlPflastersteine + 1).Offset
        ' Curb points hang off slot n+1, the bottom corner under the trough's outer edge, so the
        ' curb follows wherever the trough ends; with defaults this point is at 0.12 - 0.12 = 0.
        h = auftrittshoehe - hoeheDerFase
        ptvla(3 * anzahlPflastersteine + 1) = pts.Add(x, h, "")
        'unterer Punkt Bord
        x = ptvla(anzahlPflastersteine + 1).Offset + Direction * breiteFase
        h = auftrittshoehe
        ptvla(3 * anzahlPflastersteine + 2) = pts.Add(x, h, "")
        Dim q As Byte
        For q = 1 To 2
            ' Codes run against slot order: 3n+1 takes p2 and 3n+2 takes p1.
            Utilities.AddCodeToPoint(pts, ptvla(3 * anzahlPflastersteine + q).Index, pointgroups(2 - q))
        Next q
        'oberer Punkt Bord
        x = ptvla(anzahlPflastersteine + 1).Offset + Direction * bordbreite
        ptvla(3 * anzahlPflastersteine + 3) = pts.Add(x, h, "")
        ' The back edge drops the full bordhoehe, e.g. 0.12 - 0.3 = -0.18 with defaults, and slot
        ' 3n+5 returns to the front at that depth.
        h = h - bordhoehe
        ptvla(3 * anzahlPflastersteine + 4) = pts.Add(x, h, "")
        'oberer Punkt Pflaster, Kranz
        x = ptvla(anzahlPflastersteine + 1).Offset
        ptvla(3 * anzahlPflastersteine + 5) = pts.Add(x, h, "")
        For q = 0 To 2
            ' 3n+3 takes p5, 3n+4 takes p4 and 3n+5 takes p3.
            Utilities.AddCodeToPoint(pts, ptvla(3 * anzahlPflastersteine + 3 + q).Index, pointgroups(4 - q))
        Next q
        'Punkte der Rückenstütze und des Unterbetons
        h = 0.0
        ptvla(3 * anzahlPflastersteine + 6) = pts.Add(x, h, "")
        ' Absolute offset 0, the same offset slot 3n was shifted to.
        x = 0.0
        ptvla(3 * anzahlPflastersteine + 7) = pts.Add(x, h, "")
        ' The bed bottom lies dickeUnterbeton below the curb's lowest point: 0.12 - 0.3 - 0.2 =
        ' -0.38 with defaults.
        h = auftrittshoehe - bordhoehe - dickeUnterbeton
        ptvla(3 * anzahlPflastersteine + 8) = pts.Add(x, h, "")
        x = ptvla(3 * anzahlPflastersteine + 3).Offset + Direction * breiteRueckenstuetze
        ' Only this corner is sloped, by the cross slope times its absolute offset. With five flat
        ' 0.1 stones, x = 0.5 + 0.15 + 0.1 = 0.75; if the slope stays -0.025, h becomes -0.38 -
        ' 0.01875 = -0.39875.
        h = h + vorgabequerneigung * Math.Abs(x)
        ptvla(3 * anzahlPflastersteine + 9) = pts.Add(x, h, "")
        ' Support heights are measured down from the tread height: this outer corner sits at 0.12
        ' - 0.11 - 0.03 = -0.02, and the curb-side top at 0.12 - 0.11 = 0.01.
        h = auftrittshoehe - versatzRueckenstuetze - abtreppungRueckenstuetze
        ptvla(3 * anzahlPflastersteine + 10) = pts.Add(x, h, "")
        'oberer Punkt der Rückenstütze
        x = ptvla(3 * anzahlPflastersteine + 3).Offset
        h = auftrittshoehe - versatzRueckenstuetze
        ptvla(3 * anzahlPflastersteine + 11) = pts.Add(x, h, "")

        For q = 0 To 5
            ' The six bed and support points take p6..p11 in slot order, so each point code is
            ' used once and the trough points get none.
            Utilities.AddCodeToPoint(pts, ptvla(3 * anzahlPflastersteine + 6 + q).Index, pointgroups(5 + q))
        Next q

        'Set the output parameter value
        Dim gesamtbreite As Double = Math.Abs(ptvla(3 * anzahlPflastersteine + 1).Offset)
        Dim oParam As ParamDouble = ParamsDouble.Add("gesamtbreite", gesamtbreite)
        If Not oParam Is Nothing Then
            oParam.Access = Autodesk.Civil.Runtime.ParamAccessType.Output
            oParam.DisplayName = "2621"
        End If

        'verbindungslinien:
        Dim lnks As LinkCollection = corridorState.Links
        ' Reused for every link, so both entries are overwritten before each Add.
        Dim ptLa(1) As Point 'pointarray for linkcreation
        ' Slots: 0..n-1 stone tops, n..2n-1 stone bottoms, 2n..4n-1 stone sides (two per stone),
        ' 4n..4n+4 curb outline, 4n+5..4n+12 the remaining bed and support edges.
        Dim lnkLa(4 * anzahlPflastersteine + 12) As Link
        Dim j As Long
        'Pflastersteine:
        For j = 1 To anzahlPflastersteine
            ptLa(0) = ptvla(j - 1)
            ptLa(1) = ptvla(j)
            lnkLa(j - 1) = lnks.Add(ptLa, "")
            ' Only the top of each stone is coded, with l6; its sides and bottom get no code here.
            Utilities.AddCodeToLink(lnks, lnkLa(j - 1).Index, linkcodes(5))

            ptLa(0) = ptvla(j)
            ptLa(1) = ptvla(2 * j + anzahlPflastersteine)
            lnkLa(2 * j + 2 * anzahlPflastersteine - 1) = lnks.Add(ptLa, "")

            ptLa(0) = ptvla(2 * j + anzahlPflastersteine)
            ptLa(1) = ptvla(2 * j + anzahlPflastersteine - 1)
            lnkLa(j - 1 + anzahlPflastersteine) = lnks.Add(ptLa, "")

            ptLa(0) = ptvla(2 * j + anzahlPflastersteine - 1)
            ptLa(1) = ptvla(j - 1)
            lnkLa(2 * j + 2 * anzahlPflastersteine - 2) = lnks.Add(ptLa, "")
        Next j

        'Bordstein:
        ptLa(0) = ptvla(3 * anzahlPflastersteine + 5)
        ptLa(1) = ptvla(3 * anzahlPflastersteine + 1)
        ' The five curb links form the loop 3n+5, 3n+1, 3n+2, 3n+3, 3n+4 and back, so their
        ' consecutive slots can be handed to the s1 shape as they are.
        lnkLa(4 * anzahlPflastersteine) = lnks.Add(ptLa, "")
        ptLa(0) = ptvla(3 * anzahlPflastersteine + 1)
        ptLa(1) = ptvla(3 * anzahlPflastersteine + 2)
        lnkLa(4 * anzahlPflastersteine + 1) = lnks.Add(ptLa, "")
        ptLa(0) = ptvla(3 * anzahlPflastersteine + 2)
        ptLa(1) = ptvla(3 * anzahlPflastersteine + 3)
        lnkLa(4 * anzahlPflastersteine + 2) = lnks.Add(ptLa, "")
        For q = 0 To 2
            ' Reverse mapping again: the lower front face gets l3, the chamfer l2 and the top l1.
            Utilities.AddCodeToLink(lnks, lnkLa(4 * anzahlPflastersteine + q).Index, linkcodes(2 - q))
        Next q

        ptLa(0) = ptvla(3 * anzahlPflastersteine + 3)
        ptLa(1) = ptvla(3 * anzahlPflastersteine + 4)
        lnkLa(4 * anzahlPflastersteine + 3) = lnks.Add(ptLa, "")
        ptLa(0) = ptvla(3 * anzahlPflastersteine + 4)
        ptLa(1) = ptvla(3 * anzahlPflastersteine + 5)
        lnkLa(4 * anzahlPflastersteine + 4) = lnks.Add(ptLa, "")
        For q = 0 To 1
            ' The back face gets l5 and the bottom l4.
            Utilities.AddCodeToLink(lnks, lnkLa(4 * anzahlPflastersteine + 3 + q).Index, linkcodes(4 - q))
        Next q

        ptLa(0) = ptvla(3 * anzahlPflastersteine + 5)
        ptLa(1) = ptvla(3 * anzahlPflastersteine + 6)
        lnkLa(4 * anzahlPflastersteine + 5) = lnks.Add(ptLa, "")
        ptLa(0) = ptvla(3 * anzahlPflastersteine + 6)
        ptLa(1) = ptvla(0)
        ' Runs from the curb front to the trough's outer top, is coded l6 like the stone tops, and
        ' is the third link of the bed outline.
        lnkLa(4 * anzahlPflastersteine + 6) = lnks.Add(ptLa, "")
        Utilities.AddCodeToLink(lnks, lnkLa(4 * anzahlPflastersteine + 6).Index, linkcodes(5))

        'Unterbeton und Rückenstütze:
        ptLa(0) = ptvla(anzahlPflastersteine)
        ' Links 4n+7..4n+11 chain from the trough's inner top through the origin, bed bottom and
        ' support corners; they take l6..l10 in order, so l6 is applied here a third time.
        ptLa(1) = ptvla(3 * anzahlPflastersteine + 7)
        lnkLa(4 * anzahlPflastersteine + 7) = lnks.Add(ptLa, "")
        For i = 1 To 4
            ptLa(0) = ptvla(3 * anzahlPflastersteine + 6 + i)
            ptLa(1) = ptvla(3 * anzahlPflastersteine + 7 + i)
            lnkLa(4 * anzahlPflastersteine + 7 + i) = lnks.Add(ptLa, "")
        Next i
        For q = 0 To 4
            Utilities.AddCodeToLink(lnks, lnkLa(4 * anzahlPflastersteine + 7 + q).Index, linkcodes(5 + q))
        Next q

        ptLa(0) = ptvla(3 * anzahlPflastersteine + 11)
        ptLa(1) = ptvla(3 * anzahlPflastersteine + 4)
        ' Joins the support top to the curb's back corner, closing the bed outline; it gets no
        ' code.
        lnkLa(4 * anzahlPflastersteine + 12) = lnks.Add(ptLa, "")

        'Pflastersteine
        Dim shps As ShapeCollection = corridorState.Shapes
        Dim lnkSa(3) As Link 'für code3
        For j = 1 To anzahlPflastersteine
            lnkSa(0) = lnkLa(j - 1)
            lnkSa(1) = lnkLa(2 * j + 2 * anzahlPflastersteine - 1)
            lnkSa(2) = lnkLa(j + anzahlPflastersteine - 1)
            lnkSa(3) = lnkLa(2 * j + 2 * anzahlPflastersteine - 2)
            ' Each stone shape lists top, inner side, bottom and outer side, a closed four-link
            ' loop.
            shps.Add(lnkSa, ParamsString.Value("s3"))
        Next j

        'Bordstein
        Dim lnkSa5(4) As Link 'für code1
        For q = 0 To 4
            lnkSa5(q) = lnkLa(4 * anzahlPflastersteine + q)
        Next q
        shps.Add(lnkSa5, ParamsString.Value("s1"))

        'Unterbeton und Rückenstütze
        Dim lnkSa7(3 * anzahlPflastersteine + 8) As Link 'für code 2
        For q = 0 To 2
            lnkSa7(q) = lnkLa(4 * anzahlPflastersteine + 4 + q)
        Next q
        For j = 1 To anzahlPflastersteine
            ' 2*(n-1) + 2j equals 2j+2n-2, the outer-side slot, so the outline goes down each
            ' stone, along its bottom and back up to the top point it shares with the next stone.
            lnkSa7(3 * j) = lnkLa(2 * j + 2 * (anzahlPflastersteine - 1))
            lnkSa7(3 * j + 1) = lnkLa(j + anzahlPflastersteine - 1)
            lnkSa7(3 * j + 2) = lnkLa(2 * j + 2 * anzahlPflastersteine - 1)
        Next j
        For j = 1 To 6
            lnkSa7(3 * anzahlPflastersteine + j + 2) = lnkLa(4 * anzahlPflastersteine + j + 6)
        Next j
        shps.Add(lnkSa7, ParamsString.Value("s2"))

        ' Calls Add again for every input with its default, repeating the registration done in
        ' GetInputParametersImplement.
        ParamsLong.Add("Side", seiteDefault)
        ParamsDouble.Add("bordhoehe", bordhoeheDefault)
        ParamsDouble.Add("hoeheDerFase", hoeheDerFaseDefault)
        ParamsDouble.Add("auftrittshoehe", auftrittshoeheDefault)
        ParamsDouble.Add("bordbreite", bordbreiteDefault)
        ParamsDouble.Add("breiteFase", breiteFaseDefault)
        ParamsLong.Add("anzahlPflastersteine", anzahlPflastersteineDefault)
        ParamsDouble.Add("pflastersteinhoehe", pflastersteinhoeheDefault)
        ParamsDouble.Add("muldentiefe", muldentiefeDefault)
        ParamsDouble.Add("pflastersteinbreite", pflastersteinbreiteDefault)
        ParamsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
        ParamsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
        ParamsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
        ParamsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
        ParamsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
        ParamsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
        ParamsString = corridorState.ParamsString
        For k As Byte = 0 To 9
            Select Case k
                Case 1
                    ParamsString.Add("l" & (k + 1).ToString, "OK_Bordstein,Planung")
                Case 5
                    ParamsString.Add("l" & (k + 1).ToString, "OK_Pflastermulde,Planung")
                Case Else
                    ParamsString.Add("l" & (k + 1).ToString, "NONE")
            End Select
        Next k
        For k As Byte = 0 To 10
            ParamsString.Add("p" & (k + 1).ToString, "NONE")
        Next k
        ParamsString.Add("s1", "Bordstein")
        ParamsString.Add("s2", "Unterbeton")
        ParamsString.Add("s3", "Pflastermulde")
    End Sub
#End Region

End Class
