' A straight segment between two points. It provides the segment's direction in degrees and a test
' for whether two segments share an endpoint.
Imports System.Math

Namespace Geometry
Public Class Segment

    Public ReadOnly Property StartPoint As Point
    Public ReadOnly Property EndPoint As Point

    ''' <summary>
    ''' Atan2 receives the X difference first, so the angle is measured from the +Y axis toward +X,
    ''' pointing from EndPoint to StartPoint, in the range -180 to 180. For example, Start (1,0) and
    ''' End (0,0) give 90.
    ''' </summary>
    Public Function GetAngle() As Double
        Dim deltaX = StartPoint.X - EndPoint.X
        Dim deltaY = StartPoint.Y - EndPoint.Y
        Return Atan2(deltaX, deltaY) * (180 / PI)
    End Function

    Public Sub New(startPoint As Point, endPoint As Point)
        _StartPoint = startPoint
        _EndPoint = endPoint
    End Sub

    ''' <summary>
    ''' Compares coordinates exactly, without a tolerance. It is true when either endpoint of this
    ''' segment equals either endpoint of segment2.
    ''' </summary>
    Public Function IsAdjacentTo(segment2 As Segment) As Boolean
        Return {Me.StartPoint, Me.EndPoint}.Any(Function(pt) (pt.X = segment2.StartPoint.X AndAlso pt.Y = segment2.StartPoint.Y) OrElse (pt.X = segment2.EndPoint.X AndAlso pt.Y = segment2.EndPoint.Y))
    End Function

End Class
End Namespace
