Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports C3DChnStockSubassemblies
Imports Xunit

' The host's state is shared: the working database, and DaylightWithExternalFile's file cache.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the host's part for one call: a new working database with a baseline alignment, and a
''' corridor state at station 50 with the subassembly's origin at offset 0, elevation 100.
''' </summary>
Friend Class Host
    Friend ReadOnly Database As New Database()
    Friend ReadOnly State As CorridorState

    Friend Sub New(Optional mode As CorridorMode = CorridorMode.Corridor)
        HostApplicationServices.WorkingDatabase = Database
        State = New CorridorState With {.Mode = mode, .CurrentStation = 50, .CurrentElevation = 100,
                                        .CurrentAlignmentId = Database.Add(New Alignment())}
    End Sub

    ''' <summary>
    ''' A ground of (offset, elevation) pairs, mapped to the surface target.
    ''' </summary>
    Friend Sub Ground(target As String, ParamArray offsetElevation As Double())
        State.ParamsSurface.Add(target, Database.Add(New Surface(Pairs(offsetElevation))))
    End Sub

    Friend Sub Profile(target As String, ParamArray stationElevation As Double())
        State.ParamsProfile.Add(target, Database.Add(New Profile(State.CurrentAlignmentId, Pairs(stationElevation))))
    End Sub

    ''' <summary>
    ''' Calls the subassembly as the host does, with the inputs set after their defaults.
    ''' </summary>
    Friend Function Draw(subassembly As SATemplate, Optional setInputs As Action(Of CorridorState) = Nothing) As CorridorState
        subassembly.GetInputParameters(State)
        subassembly.GetOutputParameters(State)
        If setInputs IsNot Nothing Then setInputs(State)
        subassembly.Draw(State)
        Return State
    End Function

    Friend Function Points() As (Double, Double)()
        Return State.Points.Select(Function(p) (Math.Round(p.Offset, 3), Math.Round(p.Elevation, 3))).ToArray()
    End Function

    ''' <summary>
    ''' The first drawn point that carries the code.
    ''' </summary>
    Friend Function PointWith(code As String) As (Double, Double)
        Dim point As Point = State.Points.First(Function(p) p.Codes.Contains(code))
        Return (Math.Round(point.Offset, 3), Math.Round(point.Elevation, 3))
    End Function

    Friend Function LinksWith(code As String) As ((Double, Double), (Double, Double))()
        Return State.Links.Where(Function(l) l.Codes.Contains(code)).
            Select(Function(l) ((Math.Round(l.Points(0).Offset, 3), Math.Round(l.Points(0).Elevation, 3)),
                                (Math.Round(l.Points(1).Offset, 3), Math.Round(l.Points(1).Elevation, 3)))).ToArray()
    End Function

    Friend Function Messages() As String()
        Return State.Errors.Select(Function(e) e.Message).ToArray()
    End Function

    Private Shared Function Pairs(values As Double()) As Point2d()
        Return Enumerable.Range(0, values.Length \ 2).Select(Function(i) New Point2d(values(2 * i), values(2 * i + 1))).ToArray()
    End Function
End Class
