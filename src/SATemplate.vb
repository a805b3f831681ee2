''' <summary>
''' Base class of the subassemblies. The host calls the four public methods, each with the corridor
''' state of the call, and each runs the matching Implement method that a subassembly overrides.
''' </summary>
Public MustInherit Class SATemplate

    Public Sub GetLogicalNames(ByVal corridorState As CorridorState)
        GetLogicalNamesImplement(corridorState)
    End Sub

    Public Sub GetInputParameters(ByVal corridorState As CorridorState)
        GetInputParametersImplement(corridorState)
    End Sub

    Public Sub GetOutputParameters(ByVal corridorState As CorridorState)
        GetOutputParametersImplement(corridorState)
    End Sub

    Public Sub Draw(ByVal corridorState As CorridorState)
        DrawImplement(corridorState)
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
