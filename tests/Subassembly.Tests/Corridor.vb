Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Xunit

' Every test draws into the one active document, so tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the host's part as Civil 3D does: a fresh corridor state, the three registering calls,
''' the user's values ("name=value", or "SegmentType=slope" for a superelevation cross slope of
''' the alignment), then Draw.
''' </summary>
Public Module Corridor

    Public Function Draw(ByVal subassembly As SATemplate, ByVal ParamArray settings() As String) As CorridorState
        Dim state As New CorridorState()
        CivilApplication.ActiveDocument.CorridorState = state
        subassembly.GetLogicalNames()
        subassembly.GetInputParameters()
        subassembly.GetOutputParameters()
        For Each setting As String In settings
            Dim name As String = setting.Split("="c)(0)
            Dim value As String = setting.Substring(name.Length + 1)
            Dim segmentType As SuperelevationCrossSegmentType
            If [Enum].TryParse(name, segmentType) Then
                CType(state.CurrentAlignmentId.GetObject(OpenMode.ForWrite), Alignment).SetCrossSlope(segmentType, Number(value))
            ElseIf state.ParamsLong.Contains(name) Then
                state.ParamsLong.Add(name, CInt(Number(value)))
            ElseIf state.ParamsDouble.Contains(name) Then
                state.ParamsDouble.Add(name, Number(value))
            ElseIf state.ParamsString.Contains(name) Then
                state.ParamsString.Add(name, value)
            Else
                Throw New ArgumentException("unknown parameter " & name)
            End If
        Next
        subassembly.Draw()
        Return state
    End Function

    Private Function Number(ByVal text As String) As Double
        Return Double.Parse(text, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Checks a point's offset and elevation to a tenth of a millimetre.</summary>
    Public Sub AssertPoint(ByVal expectedOffset As Double, ByVal expectedElevation As Double, ByVal point As Point)
        Assert.Equal(expectedOffset, point.Offset, 4)
        Assert.Equal(expectedElevation, point.Elevation, 4)
    End Sub

End Module
