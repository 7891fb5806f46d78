Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.Runtime

''' <summary>
''' Base of every subassembly. Civil 3D calls the four public methods; each hands the active
''' document's corridor state to the overridable ...Implement method of the same name.
''' </summary>
Public Class SATemplate

    Public Sub GetLogicalNames()
        GetLogicalNamesImplement(CivilApplication.ActiveDocument.CorridorState)
    End Sub

    Public Sub GetInputParameters()
        GetInputParametersImplement(CivilApplication.ActiveDocument.CorridorState)
    End Sub

    Public Sub GetOutputParameters()
        GetOutputParametersImplement(CivilApplication.ActiveDocument.CorridorState)
    End Sub

    Public Sub Draw()
        DrawImplement(CivilApplication.ActiveDocument.CorridorState)
    End Sub

    Protected Overridable Sub GetLogicalNamesImplement(ByVal corridorState As CorridorState)
    End Sub

    Protected Overridable Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
    End Sub

    Protected Overridable Sub GetOutputParametersImplement(ByVal corridorState As CorridorState)
    End Sub

    Protected Overridable Sub DrawImplement(ByVal corridorState As CorridorState)
    End Sub

End Class
