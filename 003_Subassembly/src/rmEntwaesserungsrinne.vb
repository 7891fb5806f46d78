' Builds a corridor cross section of a channel block with a semicircular trough cut into its top,
' a cover slab over the trough, and a bed that wraps the block's sides and bottom with optional
' stepped supports. GetInputParametersImplement registers each parameter with its default.
' DrawImplement reads the parameters back, falling back to the same defaults per key, and clamps
' them into consistent geometry. It then adds 21 points, 25 links and three shapes in that order,
' because links refer to points and shapes refer to links. When Side is 1, every offset is
' mirrored through a factor of -1.
Imports Subassembly.Utilities

Public Class rmEntwaesserungsrinne

    Inherits SATemplate

    ' default parameter values
    Const seiteDefault As Integer = 0
    ''' <summary>
    ''' Each default is used in three places: registration in GetInputParametersImplement, the Catch
    ''' fallbacks in DrawImplement, and the re-add block at the end of DrawImplement. A parameter
    ''' entered as zero is also replaced by its default during clamping, so a change here reaches
    ''' all of these paths.
    ''' </summary>
    Const rinnenhoeheDefault As Double = 0.3
    Const rinnentiefeDefault As Double = 0.25
    Const hoeheAbdeckungDefault As Double = 0.05
    Const rinnenbreiteAussenDefault As Double = 0.2
    Const rinnenbreiteInnenDefault As Double = 0.16
    ''' <summary>
    ''' For both support flags, 0 draws the support on that side and any other value leaves that
    ''' side's bed flush with the block.
    ''' </summary>
    Const rueckenstuetzeVorderseiteDefault As Integer = 0
    Const rueckenstuetzeAussenseiteDefault As Integer = 0
    Const dickeUnterbetonDefault As Double = 0.2
    Const breiteRueckenstuetzeDefault As Double = 0.1
    Const versatzRueckenstuetzeDefault As Double = 0.11
    Const abtreppungRueckenstuetzeDefault As Double = 0.03
    ''' <summary>
    ''' Fallback slope passed into GetSlope. The resulting value is multiplied by the bed's bottom
    ''' width to tilt its underside.
    ''' </summary>
    Const vorgabequerneigungDefault As Double = -0.025
    Const ueberhoehungsneigungVerwendenDefault As Integer = 0

    ''' <summary>
    ''' Calls the base first, then adds every key that DrawImplement reads. Key names must match the
    ''' strings used in DrawImplement exactly, or the Catch fallbacks silently take over.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetInputParametersImplement(corridorState)

        With corridorState
            .ParamsLong.Add("Side", seiteDefault)
            .ParamsDouble.Add("rinnenhoehe", rinnenhoeheDefault)
            .ParamsDouble.Add("rinnentiefe", rinnentiefeDefault)
            .ParamsDouble.Add("hoeheAbdeckung", hoeheAbdeckungDefault)
            .ParamsDouble.Add("rinnenbreiteAussen", rinnenbreiteAussenDefault)
            .ParamsDouble.Add("rinnenbreiteInnen", rinnenbreiteInnenDefault)
            .ParamsLong.Add("rueckenstuetzeVorderseite", rueckenstuetzeVorderseiteDefault)
            .ParamsLong.Add("rueckenstuetzeAussenseite", rueckenstuetzeAussenseiteDefault)
            .ParamsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
            .ParamsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
            .ParamsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
            .ParamsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
            .ParamsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
            .ParamsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
            With .ParamsString
                ' Registers l1 to l9. Only l1 gets a non-NONE value, which lists two codes
                ' separated by a comma.
                For i As Byte = 0 To 8
                    If i = 0 Then
                        .Add("l" & (i + 1).ToString(), "OK_Rinne,Planung")
                    Else
                        .Add("l" & (i + 1).ToString(), "NONE")
                    End If
                Next i
                ' Registers p1 to p10, one per coded point p(0) to p(9) in DrawImplement.
                For i As Byte = 0 To 9
                    .Add("p" & (i + 1).ToString(), "NONE")
                Next i
                ' Shape names: s1 names the block, s2 the bed and s3 the cover, matching the order
                ' of shapeCollection.Add calls in DrawImplement.
                .Add("s1", "Bordstein")
                .Add("s2", "Unterbeton")
                .Add("s3", "Abdeckung")
            End With
        End With
    End Sub

    ''' <summary>
    ''' Works in fixed stages: read parameters, correct them, place points, join them with links,
    ''' close links into shapes, then re-add the defaults. Point and link indices are hard-wired
    ''' across stages, so renumbering one array means revisiting every later loop.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)

        Dim linkCollection As Autodesk.Civil.DatabaseServices.LinkCollection
        Dim pointCollection As Autodesk.Civil.DatabaseServices.PointCollection
        Dim shapeCollection As Autodesk.Civil.DatabaseServices.ShapeCollection

        Dim side As Long
        Dim sideFactor As SByte
        Dim rueckenstuetzeVorderseite As Long
        Dim rueckenstuetzeAussenseite As Long
        Dim ueberhoehungsneigungVerwenden As Long
        Dim rinnenhoehe As Double
        Dim rinnentiefe As Double
        Dim hoeheAbdeckung As Double
        Dim rinnenbreiteAussen As Double
        Dim rinnenbreiteInnen As Double
        Dim dickeUnterbeton As Double
        Dim breiteRueckenstuetze As Double
        Dim versatzRueckenstuetze As Double
        Dim abtreppungRueckenstuetze As Double
        Dim vorgabequerneigung As Double

        With corridorState

            With .ParamsLong
                Try
                    ' A lookup that throws, such as a missing key, is caught and replaced by the
                    ' matching default. Every parameter read below follows this pattern.
                    side = .Value("Side")
                Catch
                    side = seiteDefault
                End Try
                Try
                    rueckenstuetzeVorderseite = .Value("rueckenstuetzeVorderseite")
                Catch
                    rueckenstuetzeVorderseite = rueckenstuetzeVorderseiteDefault
                End Try
                Try
                    rueckenstuetzeAussenseite = .Value("rueckenstuetzeAussenseite")
                Catch
                    rueckenstuetzeAussenseite = rueckenstuetzeAussenseiteDefault
                End Try
                Try
                    ueberhoehungsneigungVerwenden = .Value("ueberhoehungsneigungVerwenden")
                Catch
                    ueberhoehungsneigungVerwenden = ueberhoehungsneigungVerwendenDefault
                End Try
            End With

            sideFactor = 1
            ' Only the value 1 mirrors the section to negative offsets. Every other Side value,
            ' including unexpected ones, draws to positive offsets.
            If side = 1 Then
                sideFactor = -1
            Else
                sideFactor = 1
            End If

            With .ParamsDouble
                Try
                    rinnenhoehe = .Value("rinnenhoehe")
                Catch
                    rinnenhoehe = rinnenhoeheDefault
                End Try
                Try
                    rinnentiefe = .Value("rinnentiefe")
                Catch
                    rinnentiefe = rinnentiefeDefault
                End Try
                Try
                    hoeheAbdeckung = .Value("hoeheAbdeckung")
                Catch
                    hoeheAbdeckung = hoeheAbdeckungDefault
                End Try
                Try
                    rinnenbreiteAussen = .Value("rinnenbreiteAussen")
                Catch
                    rinnenbreiteAussen = rinnenbreiteAussenDefault
                End Try
                Try
                    rinnenbreiteInnen = .Value("rinnenbreiteInnen")
                Catch
                    rinnenbreiteInnen = rinnenbreiteInnenDefault
                End Try
                Try
                    dickeUnterbeton = .Value("dickeUnterbeton")
                Catch
                    dickeUnterbeton = dickeUnterbetonDefault
                End Try
                Try
                    breiteRueckenstuetze = .Value("breiteRueckenstuetze")
                Catch
                    breiteRueckenstuetze = breiteRueckenstuetzeDefault
                End Try
                Try
                    versatzRueckenstuetze = .Value("versatzRueckenstuetze")
                Catch
                    versatzRueckenstuetze = versatzRueckenstuetzeDefault
                End Try
                Try
                    abtreppungRueckenstuetze = .Value("abtreppungRueckenstuetze")
                Catch
                    abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
                End Try
                Try
                    vorgabequerneigung = .Value("vorgabequerneigung")
                Catch
                    vorgabequerneigung = vorgabequerneigungDefault
                End Try
            End With

            ' The slope from the parameter or its default is only an input here. Whatever GetSlope
            ' returns is the slope used for the bed's bottom at p(7).
            vorgabequerneigung = GetSlope(side, ueberhoehungsneigungVerwenden, corridorState, vorgabequerneigung)

            ' Sized 9 and 10 to match l1 to l9 and p1 to p10. The index is one less than the key's
            ' number.
            Dim lCodes(8) As String
            Dim pCodes(9) As String

            With .ParamsString

                For i As Byte = 0 To 8
                    Try
                        ' The fallback values repeat the registration defaults, so l1 keeps its
                        ' two codes even when the key cannot be read.
                        lCodes(i) = .Value("l" & (i + 1).ToString)
                    Catch
                        If i = 0 Then
                            lCodes(i) = "OK_Rinne,Planung"
                        Else
                            lCodes(i) = "NONE"
                        End If
                    End Try
                Next i

                For i As Byte = 0 To 9
                    Try
                        pCodes(i) = .Value("p" & (i + 1).ToString)
                    Catch
                        pCodes(i) = "NONE"
                    End Try
                Next i

                ' Zero is treated as not set and negatives are flipped. A dimension therefore can
                ' never be zero or negative, and entering 0 gives the default.
                If rinnenhoehe = 0 Then rinnenhoehe = rinnenhoeheDefault
                If rinnenhoehe < 0 Then rinnenhoehe = -rinnenhoehe

                If rinnenbreiteAussen = 0 Then rinnenbreiteAussen = rinnenbreiteAussenDefault
                If rinnenbreiteAussen < 0 Then rinnenbreiteAussen = -rinnenbreiteAussen

                If rinnenbreiteInnen = 0 Then rinnenbreiteInnen = rinnenbreiteInnenDefault
                If rinnenbreiteInnen < 0 Then rinnenbreiteInnen = -rinnenbreiteInnen
                ' Keeps each side wall of the trough at least 0.001 wide. For example, outer 0.2
                ' with inner 0.25 clamps the inner width to 0.198, giving a wall of (0.2 - 0.198)
                ' / 2 = 0.001.
                If rinnenbreiteInnen > rinnenbreiteAussen - 0.002 Then rinnenbreiteInnen = rinnenbreiteAussen - 0.002

                If rinnentiefe = 0 Then rinnentiefe = rinnentiefeDefault
                If rinnentiefe < 0 Then rinnentiefe = -rinnentiefe
                If hoeheAbdeckung = 0 Then hoeheAbdeckung = hoeheAbdeckungDefault
                If hoeheAbdeckung < 0 Then hoeheAbdeckung = -hoeheAbdeckung
                ' The limit reduces to rinnentiefe - rinnenbreiteInnen / 2 - 0.001, which is the
                ' top of the semicircle minus 0.001. With defaults: 0.25 - 0.08 - 0.001 = 0.169,
                ' so the cover height 0.05 stays. Where that top is not 0.001 below the channel top,
                ' the cover stays and the trough is lowered below.
                If hoeheAbdeckung > rinnenhoehe - (rinnenhoehe - rinnentiefe) - rinnenbreiteInnen * 0.5 - 0.001 AndAlso rinnentiefe > rinnenbreiteInnen * 0.5 + 0.001 Then hoeheAbdeckung = rinnenhoehe - (rinnenhoehe - rinnentiefe) - rinnenbreiteInnen * 0.5 - 0.001

                ' Keeps the trough bottom, which sits at -rinnentiefe, at least 0.001 above the
                ' block bottom at -rinnenhoehe.
                If rinnentiefe > rinnenhoehe - 0.001 Then rinnentiefe = rinnenhoehe - 0.001
                ' If the arc top would reach the cover, the trough is lowered and the height
                ' follows where the trough would reach the bottom. Example: rinnenhoehe 0.12 sets
                ' rinnentiefe to 0.119. Then 0.119 - 0.081 = 0.038 < 0.05, so rinnentiefe becomes
                ' 0.131 and rinnenhoehe 0.132.
                If rinnentiefe - rinnenbreiteInnen * 0.5 - 0.001 < hoeheAbdeckung Then
                    rinnentiefe = hoeheAbdeckung + rinnenbreiteInnen * 0.5 + 0.001
                    rinnenhoehe = Math.Max(rinnenhoehe, rinnentiefe + 0.001)
                End If

                ' korrektur der Eingabeparameter

                If dickeUnterbeton = 0 Then dickeUnterbeton = dickeUnterbetonDefault
                ' Same zero and negative handling for the bed and support dimensions.
                If dickeUnterbeton < 0 Then dickeUnterbeton = -dickeUnterbeton
                If breiteRueckenstuetze = 0 Then breiteRueckenstuetze = breiteRueckenstuetzeDefault
                If breiteRueckenstuetze < 0 Then breiteRueckenstuetze = -breiteRueckenstuetze
                If versatzRueckenstuetze = 0 Then versatzRueckenstuetze = versatzRueckenstuetzeDefault
                If versatzRueckenstuetze < 0 Then versatzRueckenstuetze = -versatzRueckenstuetze
                ' Keeps the support tops p(4) and p(9) no lower than the block bottom.
                If versatzRueckenstuetze > rinnenhoehe Then versatzRueckenstuetze = rinnenhoehe
                If abtreppungRueckenstuetze = 0 Then abtreppungRueckenstuetze = abtreppungRueckenstuetzeDefault
                If abtreppungRueckenstuetze < 0 Then abtreppungRueckenstuetze = -abtreppungRueckenstuetze
                ' Caps the step so p(5) and p(8) also stay at or above -rinnenhoehe. With
                ' defaults, 0.11 + 0.03 = 0.14, well within 0.3.
                If abtreppungRueckenstuetze > rinnenhoehe - versatzRueckenstuetze Then abtreppungRueckenstuetze = rinnenhoehe - versatzRueckenstuetze

            End With

            '                                       *********************************************************************
            '                                       *                                                                   *
            '                                       *               PUNKTDEFINITIONEN SEITE LINKS / AUSSEN              *
            '                                       *                                                                   *
            '                                       *     01/00/0C					                                    *
            '                                       *     -----------------------------------------------------         *
            '                                       *     04/00/0E					                                    *
            '                                       *     -----------------------------------------------------         *
            '                                       *     05/00/0F                                                      *
            '                                       *     ---------------                                               *
            '                                       *                    --06/00/10                                     *
            '                                       *                    --------                                       *
            '                                       *                            --07/00/11                             *
            '                                       *                            --------                               *
            '                                       *                                    --08/00/12                     *
            '                                       *		             09/00/13--------                               *
            '                                       *-----------------------------------                               *
            '                                       *     02/00/0A					                                *
            '                                       *     ---------------------------------------- 	                *
            '                                       *     10/00/14					                                    *
            '                                       *     03/00/0B					                                    *
            '                                       *                                                                   *
            '                                       *********************************************************************
            '                                       *            seseseses  sese  lolololol  sese  lslslslslsls        *
            '                                       *             c=0        c=0              c=0                     *
            '                                       *********************************************************************

            pointCollection = .Points

            With pointCollection

                Dim offset As Double
                Dim elevation As Double

                ' The origin is the block's top corner on the offset-0 side. All other points are
                ' placed relative to it.
                offset = 0
                elevation = 0

                Dim p(20) As Autodesk.Civil.DatabaseServices.Point

                ' punkte seite links oben
                p(0) = .Add(offset, elevation, "")

                ' punkte 1. strich
                elevation = -rinnenhoehe
                ' p(0) to p(3) are the block's outer rectangle corners: top and bottom at offset
                ' 0, then bottom and top at the outer width.
                p(1) = .Add(offset, elevation, "")

                offset = sideFactor * rinnenbreiteAussen
                p(2) = .Add(offset, elevation, "")

                ' punkte 2. strich
                elevation = 0
                p(3) = .Add(offset, elevation, "")

                ' punkte 3. strich
                offset = 0
                ' p(4) is where the bed meets the block at offset 0. p(5) lies
                ' abtreppungRueckenstuetze lower, and p(6) is the bed's bottom corner below p(5).
                elevation = -versatzRueckenstuetze
                p(4) = .Add(offset, elevation, "")
                elevation -= abtreppungRueckenstuetze
                ' With the support drawn, p(5) moves outward by breiteRueckenstuetze away from the
                ' block, so link p(4) to p(5) becomes a sloped step. Without it, p(5) sits
                ' straight below p(4).
                If rueckenstuetzeVorderseite = 0 Then
                    offset = -sideFactor * breiteRueckenstuetze
                End If
                p(5) = .Add(offset, elevation, "")

                ' punkte 4. strich
                elevation = -rinnenhoehe - dickeUnterbeton
                p(6) = .Add(offset, elevation, "")

                ' punkte anderer teil 3. strich
                offset = p(3).Offset
                elevation = -versatzRueckenstuetze
                p(9) = .Add(offset, elevation, "")
                elevation -= abtreppungRueckenstuetze
                If rueckenstuetzeAussenseite = 0 Then
                    offset += sideFactor * breiteRueckenstuetze
                End If
                p(8) = .Add(offset, elevation, "")

                ' punkte anderer teil 4. strich
                elevation = p(6).Elevation + Math.Abs(p(8).Offset - p(5).Offset) * vorgabequerneigung
                p(7) = .Add(offset, elevation, "")

                ' punkt 10
                offset = 0
                ' p(10) and p(11) lie on the cover's underside at -hoeheAbdeckung. p(11) is where
                ' the trough's near wall starts.
                elevation = -hoeheAbdeckung
                p(10) = .Add(offset, elevation, "")

                ' punkt 11
                offset = sideFactor * (rinnenbreiteAussen - rinnenbreiteInnen) * 0.5
                p(11) = .Add(offset, elevation, "")

                ' punkte halbkreis
                Dim offset0 = sideFactor * rinnenbreiteAussen * 0.5
                Dim elevation0 = -rinnentiefe + rinnenbreiteInnen * 0.5

                ' Seven points at 30-degree steps run from the near rim through the bottom to the
                ' far rim. With defaults, the centre is (0.1, -0.17): i = 0 gives (0.02, -0.17), i
                ' = 3 gives (0.1, -0.25), and i = 6 gives (0.18, -0.17).
                For i As Byte = 0 To 6
                    offset = offset0 - sideFactor * Math.Cos(i * Math.PI / 6) * rinnenbreiteInnen * 0.5
                    elevation = elevation0 - Math.Sin(i * Math.PI / 6) * rinnenbreiteInnen * 0.5
                    p(12 + i) = .Add(offset, elevation, "")
                Next i

                ' punkt 20
                elevation = -hoeheAbdeckung
                ' Reuses the offset of the last arc point p(18), so the far trough wall rises
                ' vertically to the cover underside.
                p(19) = .Add(offset, elevation, "")

                ' punkt 21
                offset = sideFactor * rinnenbreiteAussen
                ' p(20) closes the cover underside at the outer width. The cover's thickness comes
                ' only from hoeheAbdeckung.
                p(20) = .Add(offset, elevation, "")


                ' punkt-codes eintragen
                For i As Byte = 0 To 9
                    AddCodeToPoint(pointCollection, p(i).Index, pCodes(i))
                Next

                ' temp is reused for every link as its start and end point. links holds all 25
                ' links so that shapes can pick contiguous ranges.
                linkCollection = corridorState.Links
                Dim temp(1) As Autodesk.Civil.DatabaseServices.Point
                Dim links(24) As Autodesk.Civil.DatabaseServices.Link

                ' verbindungen eintragen seite oben
                temp(0) = p(3)
                temp(1) = p(0)
                links(0) = linkCollection.Add(temp, "")

                temp(0) = p(0)
                temp(1) = p(10)
                links(1) = linkCollection.Add(temp, "")

                ' l1 marks the top edge and l2 the near side. l3 is left for the block bottom
                ' further down.
                For i As Integer = 0 To 1
                    AddCodeToLink(linkCollection, links(i).Index, lCodes(i))
                Next i

                temp(0) = p(10)
                temp(1) = p(20)
                links(2) = linkCollection.Add(temp, "")

                temp(0) = p(20)
                temp(1) = p(3)
                links(3) = linkCollection.Add(temp, "")
                ' The far cover side takes l4. Link 2, the cover underside, gets no code.
                AddCodeToLink(linkCollection, links(3).Index, lCodes(3))

                ' Links 4 to 13 chain p(10) through p(20): near wall, the six arc segments and far
                ' wall, following the underside of the cover across the trough.
                For i As Byte = 10 To 19
                    temp(0) = p(i)
                    temp(1) = p(i + 1)
                    links(i - 6) = linkCollection.Add(temp, "")
                Next i

                temp(0) = p(20)
                temp(1) = p(2)
                links(14) = linkCollection.Add(temp, "")

                ' verbindungen eintragen seite unten
                temp(0) = p(2)
                temp(1) = p(1)
                links(15) = linkCollection.Add(temp, "")

                temp(0) = p(1)
                temp(1) = p(10)
                links(16) = linkCollection.Add(temp, "")

                ' Maps links 14, 15 and 16 to l4, l3 and l2. The block's far and near sides share
                ' codes with the cover sides above them, and l3 marks the block bottom.
                For i As Byte = 0 To 2
                    AddCodeToLink(linkCollection, links(i + 14).Index, lCodes(3 - i))
                Next i

                ' verbindungen eintragen seite hinten
                temp(0) = p(4)
                temp(1) = p(5)
                links(17) = linkCollection.Add(temp, "")

                temp(0) = p(5)
                temp(1) = p(6)
                links(18) = linkCollection.Add(temp, "")

                temp(0) = p(6)
                temp(1) = p(7)
                links(19) = linkCollection.Add(temp, "")

                temp(0) = p(7)
                temp(1) = p(8)
                links(20) = linkCollection.Add(temp, "")

                temp(0) = p(8)
                temp(1) = p(9)
                links(21) = linkCollection.Add(temp, "")

                For i As Byte = 4 To 8
                    AddCodeToLink(linkCollection, links(i + 13).Index, lCodes(i))
                Next i

                ' Links 22 to 24 close the bed along the block's far side, bottom and near side.
                ' They repeat the geometry of p(2) to p(1) already used by link 15, and they get
                ' no codes.
                temp(0) = p(9)
                temp(1) = p(2)
                links(22) = linkCollection.Add(temp, "")

                temp(0) = p(2)
                temp(1) = p(1)
                links(23) = linkCollection.Add(temp, "")

                temp(0) = p(1)
                temp(1) = p(4)
                links(24) = linkCollection.Add(temp, "")

                'shapes einfuegen
                shapeCollection = corridorState.Shapes

                ' shape1 abdeckung
                Dim link(3) As Autodesk.Civil.DatabaseServices.Link
                ' The cover shape uses links 0 to 3, which form a closed rectangle.
                For i As Integer = 0 To 3
                    link(i) = links(i)
                Next i

                shapeCollection.Add(link, corridorState.ParamsString.Value("s3"))

                ' shape2 bordstein
                link = New Autodesk.Civil.DatabaseServices.Link(12) {}
                ' The block shape uses links 4 to 16, closing p(10) through the trough, down the
                ' far side, along the bottom and back up to p(10).
                For i As Integer = 0 To 12
                    link(i) = links(i + 4)
                Next i

                shapeCollection.Add(link, corridorState.ParamsString.Value("s1"))

                ' shape3 unterbeton

                link = New Autodesk.Civil.DatabaseServices.Link(7) {}
                ' The bed shape uses links 17 to 24, looping p(4) through p(9), then p(2), p(1)
                ' and back to p(4).
                For i As Integer = 0 To 7
                    link(i) = links(i + 17)
                Next i

                shapeCollection.Add(link, corridorState.ParamsString.Value("s2"))

            End With

        End With

        'set parameter defaults
        With corridorState

            ' Repeats the registration list from GetInputParametersImplement key for key. Any
            ' parameter added or renamed must be changed in this block, in the registration list,
            ' and in the reads above.
            .ParamsLong.Add("Side", seiteDefault)
            .ParamsDouble.Add("rinnenhoehe", rinnenhoeheDefault)
            .ParamsDouble.Add("rinnentiefe", rinnentiefeDefault)
            .ParamsDouble.Add("hoeheAbdeckung", hoeheAbdeckungDefault)
            .ParamsDouble.Add("rinnenbreiteAussen", rinnenbreiteAussenDefault)
            .ParamsDouble.Add("rinnenbreiteInnen", rinnenbreiteInnenDefault)
            .ParamsLong.Add("rueckenstuetzeVorderseite", rueckenstuetzeVorderseiteDefault)
            .ParamsLong.Add("rueckenstuetzeAussenseite", rueckenstuetzeAussenseiteDefault)
            .ParamsDouble.Add("dickeUnterbeton", dickeUnterbetonDefault)
            .ParamsDouble.Add("breiteRueckenstuetze", breiteRueckenstuetzeDefault)
            .ParamsDouble.Add("versatzRueckenstuetze", versatzRueckenstuetzeDefault)
            .ParamsDouble.Add("abtreppungRueckenstuetze", abtreppungRueckenstuetzeDefault)
            .ParamsDouble.Add("vorgabequerneigung", vorgabequerneigungDefault)
            .ParamsLong.Add("ueberhoehungsneigungVerwenden", ueberhoehungsneigungVerwendenDefault)
            With .ParamsString
                For i As Byte = 0 To 8
                    If i = 0 Then
                        .Add("l" & (i + 1).ToString(), "OK_Rinne,Planung")
                    Else
                        .Add("l" & (i + 1).ToString(), "NONE")
                    End If
                Next i
                For i As Byte = 0 To 9
                    .Add("p" & (i + 1).ToString(), "NONE")
                Next i
                .Add("s1", "Bordstein")
                .Add("s2", "Unterbeton")
                .Add("s3", "Abdeckung")
            End With
        End With

    End Sub
End Class
