Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Xunit

' Every test draws into the one active document, so tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the host's part as Civil 3D does: a fresh corridor state, the three registering calls,
''' the user's values ("name=value", or "SegmentType=slope" for a superelevation cross slope of
''' the alignment, set as the example host sets them), then Draw.
''' </summary>
Public Module Corridor

    Public Function Draw(ByVal subassembly As SATemplate, ByVal ParamArray settings() As String) As CorridorState
        Dim state As New CorridorState()
        CivilApplication.ActiveDocument.CorridorState = state
        subassembly.GetLogicalNames()
        subassembly.GetInputParameters()
        subassembly.GetOutputParameters()
        For Each setting As String In settings
            If Not SubassemblyHost.Program.Set(state, setting) Then Throw New ArgumentException("unknown parameter " & setting)
        Next
        subassembly.Draw()
        Return state
    End Function

    ''' <summary>The straight distance between two points.</summary>
    Public Function Distance(ByVal a As Point, ByVal b As Point) As Double
        Return Math.Sqrt((a.Offset - b.Offset) ^ 2 + (a.Elevation - b.Elevation) ^ 2)
    End Function

    ''' <summary>The distance of a point from (offset, elevation).</summary>
    Public Function Distance(ByVal offset As Double, ByVal elevation As Double, ByVal point As Point) As Double
        Return Math.Sqrt((point.Offset - offset) ^ 2 + (point.Elevation - elevation) ^ 2)
    End Function

    ''' <summary>The indices of a shape's links, in order.</summary>
    Public Function LinkIndices(ByVal shape As Shape) As Integer()
        Return shape.Links.Select(Function(link) link.Index).ToArray()
    End Function

    ''' <summary>Checks a point's offset and elevation to a tenth of a millimetre.</summary>
    Public Sub AssertPoint(ByVal expectedOffset As Double, ByVal expectedElevation As Double, ByVal point As Point)
        Assert.Equal(expectedOffset, point.Offset, 4)
        Assert.Equal(expectedElevation, point.Elevation, 4)
    End Sub

End Module
