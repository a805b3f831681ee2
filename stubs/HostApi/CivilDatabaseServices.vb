' Plain stand-in for the host CAD program's managed API, not the program itself: alignments that run
' parallel to each other, profiles and ground surfaces given as points, linear between them and
' level beyond the ends. A surface is the same at every station.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.Civil.DatabaseServices

    Public Enum AlignmentSide
        Both
        Left
        Right
    End Enum

    Public Class Alignment
        Inherits DBObject

        ''' <summary>
        ''' Host side: the lateral position of this alignment, the same at every station.
        ''' </summary>
        Public Property Offset As Double

        Public Sub DistanceToAlignment(station As Double, otherAlignment As Alignment, side As AlignmentSide, ByRef distance As Double, ByRef stationOnOther As Double)
            distance = otherAlignment.Offset - Offset
            stationOnOther = station
        End Sub
    End Class

    Public Class Profile
        Inherits DBObject

        Private ReadOnly points As Point2d()

        ''' <summary>
        ''' Host side: a profile of (station, elevation) points on an alignment.
        ''' </summary>
        Public Sub New(alignmentId As ObjectId, points As Point2d())
            Me.AlignmentId = alignmentId
            Me.points = points.OrderBy(Function(p) p.X).ToArray()
        End Sub

        Public ReadOnly Property AlignmentId As ObjectId

        Public Function ElevationAt(station As Double) As Double
            Return PolylineY(points, station)
        End Function

        Friend Shared Function PolylineY(points As Point2d(), x As Double) As Double
            If x <= points(0).X Then Return points(0).Y
            For i As Integer = 1 To points.Length - 1
                If x <= points(i).X Then
                    Dim a As Point2d = points(i - 1)
                    Dim b As Point2d = points(i)
                    Return a.Y + (b.Y - a.Y) * (x - a.X) / (b.X - a.X)
                End If
            Next
            Return points(points.Length - 1).Y
        End Function
    End Class

    Public Class Surface
        Inherits DBObject

        Private ReadOnly points As Point2d()

        ''' <summary>
        ''' Host side: a ground of (offset, elevation) points across the section.
        ''' </summary>
        Public Sub New(points As Point2d())
            Me.points = points.OrderBy(Function(p) p.X).ToArray()
        End Sub

        Public Function ElevationAt(offset As Double) As Double
            Return Profile.PolylineY(points, offset)
        End Function

        ''' <summary>
        ''' The first point, at or past (x, y), where the line that runs toward larger offsets when
        ''' toRight (smaller ones otherwise) and rises slope per unit of horizontal travel meets the
        ''' ground; Nothing when it never does. Between two ground points, and beyond the last one,
        ''' the height above the ground is linear in the distance travelled.
        ''' </summary>
        Friend Function FirstCrossing(x As Double, y As Double, toRight As Boolean, slope As Double) As Point2d?
            Dim sign As Double = If(toRight, 1.0, -1.0)
            Dim distances As New List(Of Double) From {0.0}
            distances.AddRange(points.Select(Function(p) sign * (p.X - x)).Where(Function(d) d > 0.0).OrderBy(Function(d) d))
            Dim heightAt = Function(d As Double) y + slope * d - ElevationAt(x + sign * d)
            For i As Integer = 0 To distances.Count - 1
                Dim start As Double = distances(i)
                Dim startHeight As Double = heightAt(start)
                If startHeight = 0.0 Then Return New Point2d(x + sign * start, y + slope * start)
                Dim crossing As Double
                If i < distances.Count - 1 Then
                    Dim endHeight As Double = heightAt(distances(i + 1))
                    If Math.Sign(endHeight) = Math.Sign(startHeight) Then Continue For
                    crossing = start + startHeight / (startHeight - endHeight) * (distances(i + 1) - start)
                Else
                    ' Past the last ground point the ground is level, so only the line's own
                    ' slope changes its height.
                    If Math.Sign(slope) <> -Math.Sign(startHeight) Then Return Nothing
                    crossing = start - startHeight / slope
                End If
                Return New Point2d(x + sign * crossing, y + slope * crossing)
            Next
            Return Nothing
        End Function
    End Class

End Namespace
