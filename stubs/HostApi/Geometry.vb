' Plain stand-in for the host CAD program's managed API, not the program itself: exact plane
' geometry of points, vectors, infinite lines and circular arcs.
Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point2d
        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
    End Structure

    Public Structure Vector2d
        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
    End Structure

    ''' <summary>
    ''' An infinite line through a point, with a unit direction.
    ''' </summary>
    Public Class Line2d
        Private ReadOnly origin As Point2d

        Public Sub New(startPoint As Point2d, endPoint As Point2d)
            Me.New(startPoint, New Vector2d(endPoint.X - startPoint.X, endPoint.Y - startPoint.Y))
        End Sub

        Public Sub New(point As Point2d, direction As Vector2d)
            Dim length As Double = Math.Sqrt(direction.X * direction.X + direction.Y * direction.Y)
            origin = point
            Me.Direction = New Vector2d(direction.X / length, direction.Y / length)
        End Sub

        Public ReadOnly Property Direction As Vector2d

        ''' <summary>
        ''' The one point both lines pass through, or Nothing when they are parallel.
        ''' </summary>
        Public Function IntersectWith(other As Line2d) As Point2d()
            Dim cross As Double = Direction.X * other.Direction.Y - Direction.Y * other.Direction.X
            If Math.Abs(cross) < 0.000000000001 Then
                Return Nothing
            End If
            Dim t As Double = ((other.origin.X - origin.X) * other.Direction.Y - (other.origin.Y - origin.Y) * other.Direction.X) / cross
            Return {New Point2d(origin.X + t * Direction.X, origin.Y + t * Direction.Y)}
        End Function
    End Class

    Public Class CircularArc2d
        ''' <summary>
        ''' The arc runs from startAngle to endAngle, measured from refVec and turned clockwise when
        ''' isClockWise.
        ''' </summary>
        Public Sub New(center As Point2d, radius As Double, startAngle As Double, endAngle As Double, refVec As Vector2d, isClockWise As Boolean)
            Dim length As Double = Math.Sqrt(refVec.X * refVec.X + refVec.Y * refVec.Y)
            Dim angle As Double = If(isClockWise, -endAngle, endAngle)
            Dim x As Double = refVec.X / length
            Dim y As Double = refVec.Y / length
            EndPoint = New Point2d(center.X + radius * (x * Math.Cos(angle) - y * Math.Sin(angle)),
                                   center.Y + radius * (x * Math.Sin(angle) + y * Math.Cos(angle)))
        End Sub

        Public ReadOnly Property EndPoint As Point2d
    End Class

End Namespace
