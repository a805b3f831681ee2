' Plain stand-in for the host CAD program's managed API, not the program itself: the corridor state
' that the host hands to a subassembly, with its parameters, the points, links and shapes drawn,
' the errors recorded, and the surface tests against the ground surfaces of the working database.
Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.DatabaseServices

Namespace Autodesk.Civil.Runtime

    Public Enum CorridorMode
        Corridor
        Layout
        Assembly
    End Enum

    Public Enum CorridorError As Integer
        NoError
        NoWarning
        ValueShouldNotBeLessThanOrEqualToZero
        ValueShouldNotBeLessThanZero
        LogicalNameNotFound
        InvalidInputSubassembly
        SurfaceSolveFailure
    End Enum

    Public Enum CorridorErrorLevel
        Warning
        [Error]
    End Enum

    ''' <summary>
    ''' Other values, such as the 2 that ChannelChn passes, are kept on the link as given.
    ''' </summary>
    Public Enum CorridorLinkDisplay
        Normal
        DisplayOnly
    End Enum

    Public Enum ParamAccessType
        Input
        Output
    End Enum

    Public Interface IParam
        Property DisplayName As String
        Property Access As ParamAccessType
    End Interface

    Public Class Param(Of T)
        Implements IParam

        Public Sub New(name As String, value As T)
            Me.Name = name
            Me.Value = value
        End Sub

        Public ReadOnly Property Name As String
        Public Property Value As T
        Public Property DisplayName As String Implements IParam.DisplayName
        Public Property Access As ParamAccessType Implements IParam.Access
    End Class

    Public Class ParamCollection(Of T)
        Inherits ReadOnlyCollection(Of Param(Of T))

        Public Sub New()
            MyBase.New(New List(Of Param(Of T)))
        End Sub

        ''' <summary>
        ''' Adds the parameter, or replaces the value of the one with this name.
        ''' </summary>
        Public Function Add(name As String, value As T) As IParam
            Dim param As Param(Of T) = Items.FirstOrDefault(Function(p) p.Name = name)
            If param Is Nothing Then
                param = New Param(Of T)(name, value)
                Items.Add(param)
            Else
                param.Value = value
            End If
            Return param
        End Function

        Public Function Value(name As String) As T
            Dim param As Param(Of T) = Items.FirstOrDefault(Function(p) p.Name = name)
            If param Is Nothing Then
                Throw New KeyNotFoundException("No parameter named " & name & ".")
            End If
            Return param.Value
        End Function
    End Class

    Public Class ParamLongCollection
        Inherits ParamCollection(Of Long)
    End Class

    Public Class ParamDoubleCollection
        Inherits ParamCollection(Of Double)
    End Class

    Public Class ParamStringCollection
        Inherits ParamCollection(Of String)
    End Class

    Public Class ParamSurfaceCollection
        Inherits ParamCollection(Of ObjectId)
    End Class

    Public Class ParamProfileCollection
        Inherits ParamCollection(Of ObjectId)
    End Class

    Public Interface IPoint
        Property Offset As Double
        Property Elevation As Double
    End Interface

    Public Class PointInMem
        Implements IPoint

        Public Property Station As Double
        Public Property Offset As Double Implements IPoint.Offset
        Public Property Elevation As Double Implements IPoint.Elevation
    End Class

    Public Class Point
        Friend Sub New(offset As Double, elevation As Double, code As String)
            Me.Offset = offset
            Me.Elevation = elevation
            If Not String.IsNullOrEmpty(code) Then Codes.Add(code)
        End Sub

        Public ReadOnly Property Offset As Double
        Public ReadOnly Property Elevation As Double
        Public ReadOnly Property Codes As New List(Of String)
    End Class

    Public Class Link
        Friend Sub New(points As Point(), code As String, display As CorridorLinkDisplay)
            Me.Points = {points(0), points(1)}
            Me.Display = display
            If Not String.IsNullOrEmpty(code) Then Codes.Add(code)
        End Sub

        Public ReadOnly Property Points As Point()
        Public ReadOnly Property Display As CorridorLinkDisplay
        Public ReadOnly Property Codes As New List(Of String)
    End Class

    Public Class Shape
        Friend Sub New(links As Link(), code As String)
            Me.Links = links.Where(Function(l) l IsNot Nothing).ToArray()
            Me.Code = code
        End Sub

        Public ReadOnly Property Links As Link()
        Public ReadOnly Property Code As String
    End Class

    Public Class PointCollection
        Inherits ReadOnlyCollection(Of Point)

        Public Sub New()
            MyBase.New(New List(Of Point))
        End Sub

        Public Function Add(offset As Double, elevation As Double, Optional code As String = "") As Point
            Dim point As New Point(offset, elevation, code)
            Items.Add(point)
            Return point
        End Function
    End Class

    Public Class LinkCollection
        Inherits ReadOnlyCollection(Of Link)

        Public Sub New()
            MyBase.New(New List(Of Link))
        End Sub

        Public Function Add(startPoint As Point, endPoint As Point, code As String, Optional display As CorridorLinkDisplay = CorridorLinkDisplay.Normal) As Link
            Return Add({startPoint, endPoint}, code, display)
        End Function

        Public Function Add(points As Point(), Optional code As String = "", Optional display As CorridorLinkDisplay = CorridorLinkDisplay.Normal) As Link
            Dim link As New Link(points, code, display)
            Items.Add(link)
            Return link
        End Function
    End Class

    Public Class ShapeCollection
        Inherits ReadOnlyCollection(Of Shape)

        Public Sub New()
            MyBase.New(New List(Of Shape))
        End Sub

        Public Function Add(links As Link(), code As String) As Shape
            Dim shape As New Shape(links, code)
            Items.Add(shape)
            Return shape
        End Function
    End Class

    Public Class RecordedError
        Public Property [Error] As CorridorError
        Public Property Level As CorridorErrorLevel
        Public Property Message As String
        Public Property Source As String
        Public Property Notify As Boolean
    End Class

    Public Class CorridorState
        Public Property Mode As CorridorMode
        Public Property CurrentStation As Double

        ''' <summary>
        ''' Host side: the baseline alignment and the subassembly's origin at the current station.
        ''' </summary>
        Public Property CurrentAlignmentId As ObjectId
        Public Property CurrentOffset As Double
        Public Property CurrentElevation As Double

        Public ReadOnly Property ParamsLong As New ParamLongCollection
        Public ReadOnly Property ParamsDouble As New ParamDoubleCollection
        Public ReadOnly Property ParamsString As New ParamStringCollection
        Public ReadOnly Property ParamsSurface As New ParamSurfaceCollection
        Public ReadOnly Property ParamsProfile As New ParamProfileCollection
        Public ReadOnly Property Points As New PointCollection
        Public ReadOnly Property Links As New LinkCollection
        Public ReadOnly Property Shapes As New ShapeCollection
        Public ReadOnly Property Errors As New List(Of RecordedError)

        Public Sub RecordError(corridorError As CorridorError, level As CorridorErrorLevel, message As String, source As String, notify As Boolean)
            Errors.Add(New RecordedError With {.Error = corridorError, .Level = level, .Message = message, .Source = source, .Notify = notify})
        End Sub

        ''' <summary>
        ''' Whether the point lies above the ground at its offset.
        ''' </summary>
        Public Function IsAboveSurface(surfaceId As ObjectId, alignmentId As ObjectId, point As PointInMem) As Boolean
            ' This stub ignores alignmentId and the point's station and reads a ground that is the
            ' same at every station; the host instead places the point on the surface through the
            ' alignment at that station before comparing elevations.
            Return point.Elevation > GetSurface(surfaceId).ElevationAt(point.Offset)
        End Function

        Public Function IntersectSurface(surfaceId As ObjectId, alignmentId As ObjectId, from As PointInMem, toRight As Boolean, slope As Double) As IPoint
            ' As in IsAboveSurface, the stub leaves alignmentId and the station out of the search,
            ' whereas the host's surface varies along the alignment; here the station is only
            ' copied onto the result.
            Dim crossing = GetSurface(surfaceId).FirstCrossing(from.Offset, from.Elevation, toRight, slope)
            If crossing Is Nothing Then Return Nothing
            Return New PointInMem With {.Station = from.Station, .Offset = crossing.Value.X, .Elevation = crossing.Value.Y}
        End Function

        Private Shared Function GetSurface(surfaceId As ObjectId) As Surface
            Return CType(HostApplicationServices.WorkingDatabase.TransactionManager.GetObject(surfaceId, OpenMode.ForRead, False), Surface)
        End Function
    End Class

End Namespace
