Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' Helpers shared by the subassemblies.
''' </summary>
Public NotInheritable Class Utilities

    ''' <summary>
    ''' Values are set explicitly to 0, 1 and 2, so converting to or from Integer gives these
    ''' numbers whatever order the members are listed in.
    ''' </summary>
    Public Enum FillOrCut
        FillSituation = 0
        CutSituation = 1
        UndefinedSituation = 2
    End Enum

    ''' <summary>
    ''' Both helpers pass True for notify and differ only in the level, Error or Warning; the
    ''' message and source reach the corridor state unchanged.
    ''' </summary>
    Public Shared Sub RecordError(ByVal corridorState As CorridorState, ByVal corridorError As CorridorError, ByVal message As String, ByVal source As String)
        corridorState.RecordError(corridorError, CorridorErrorLevel.Error, message, source, True)
    End Sub

    Public Shared Sub RecordWarning(ByVal corridorState As CorridorState, ByVal corridorError As CorridorError, ByVal message As String, ByVal source As String)
        corridorState.RecordError(corridorError, CorridorErrorLevel.Warning, message, source, True)
    End Sub

    ''' <summary>
    ''' The current baseline alignment, and the subassembly's origin at the current station.
    ''' </summary>
    Public Shared Sub GetAlignmentAndOrigin(ByVal corridorState As CorridorState, ByRef alignmentId As ObjectId, ByVal origin As PointInMem)
        ' alignmentId is ByRef so the caller's variable receives the id, while origin is filled in
        ' place and must not be Nothing.
        alignmentId = corridorState.CurrentAlignmentId
        origin.Station = corridorState.CurrentStation
        origin.Offset = corridorState.CurrentOffset
        origin.Elevation = corridorState.CurrentElevation
    End Sub

    Public Shared Function IsProjectUnitsFeet() As Boolean
        ' Reads the host's working database, not any database tied to a corridor state; only Feet
        ' gives True, and any other units give False.
        Return HostApplicationServices.WorkingDatabase.Units = DrawingUnits.Feet
    End Function

End Class
