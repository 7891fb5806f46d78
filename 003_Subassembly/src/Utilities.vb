Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

''' <summary>
''' Helpers that all subassemblies share: codes for points and links, and the cross slope.
''' </summary>
Public NotInheritable Class Utilities

    ''' <summary>Adds each of the comma-separated codes to the point with that index; "NONE" or "" adds none.</summary>
    Public Shared Sub AddCodeToPoint(ByVal points As PointCollection, ByVal index As Integer, ByVal code As String)
        AddCodes(points(index).Codes, code)
    End Sub

    ''' <summary>Adds each of the comma-separated codes to the link with that index; "NONE" or "" adds none.</summary>
    Public Shared Sub AddCodeToLink(ByVal links As LinkCollection, ByVal index As Integer, ByVal code As String)
        AddCodes(links(index).Codes, code)
    End Sub

    Private Shared Sub AddCodes(ByVal codes As CodeCollection, ByVal code As String)
        If String.IsNullOrEmpty(code) OrElse code = "NONE" Then Exit Sub
        For Each part As String In code.Split(","c)
            codes.Add(part)
        Next
    End Sub

    ''' <summary>
    ''' The given slope, or with useSuperelevation other than 0 the superelevation cross slope of the
    ''' outer lane on that side (side 1 left) at the current station; where the alignment has no
    ''' such slope the given one stays.
    ''' </summary>
    Public Shared Function GetSlope(ByVal side As Long, ByVal useSuperelevation As Long, ByVal corridorState As CorridorState, ByVal slope As Double) As Double
        If useSuperelevation = 0 Then Return slope
        Dim segmentType As SuperelevationCrossSegmentType = SuperelevationCrossSegmentType.RightOutLane
        If side = 1 Then segmentType = SuperelevationCrossSegmentType.LeftOutLane
        Dim alignment As Alignment = CType(corridorState.CurrentAlignmentId.GetObject(OpenMode.ForRead), Alignment)
        Try
            Return alignment.GetCrossSlopeAtStation(corridorState.CurrentStation, segmentType, True)
        Catch ex As InvalidOperationException
            Return slope
        End Try
    End Function

End Class
