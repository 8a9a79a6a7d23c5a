Namespace Geometry
Public Class Point

    Public ReadOnly Property X As Double
    Public ReadOnly Property Y As Double

    Public Sub New(x As Double, y As Double)
        _X = x
        _Y = y
    End Sub

    ''' <summary>
    ''' Exact coordinate comparison with no tolerance. Distinct in DetectInFeature relies on this
    ''' together with GetHashCode.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return X = obj.x AndAlso Y = obj.y
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Equal points give equal hashes, and (a,b) and (b,a) also collide.
        Return X.GetHashCode() Xor Y.GetHashCode()
    End Function

    Public Overrides Function ToString() As String
        Return X.ToString & " - " & Y.ToString
    End Function

    Friend Function Clone() As Point
        Return New Point(X, Y)
    End Function

    'procit2D()
    ' Reprise du code mais avec les Point
    Friend Function GetDistanceTo(segment As Segment) As Double

        ' I (dans segment1)
        Dim projectionParameter As Double = (((X - segment.StartPoint.X) * (segment.EndPoint.X - segment.StartPoint.X)) + ((Y - segment.StartPoint.Y) * (segment.EndPoint.Y - segment.StartPoint.Y))) / (((segment.EndPoint.X - segment.StartPoint.X) * (segment.EndPoint.X - segment.StartPoint.X)) + ((segment.EndPoint.Y - segment.StartPoint.Y) * (segment.EndPoint.Y - segment.StartPoint.Y)))

        ' projectionParameter places the foot of this point on the segment, 0 at StartPoint
        ' and 1 at EndPoint. Point (1,1) on (0,0)-(2,0) gives 0.5, foot (1,0), distance 1. Point
        ' (3,1) gives 1.5, which is clamped to EndPoint, distance √2. A zero-length segment gives
        ' 0/0 = NaN, reaches the last branch and returns NaN.
        If projectionParameter <= 0 Then
            ' Le projeté du Point sur segment1 est au-delà de startPoint de segement1
            Return Me.GetDistanceTo(segment.StartPoint)

        ElseIf projectionParameter >= 1 Then
            ' Le projeté du Point sur segment1 est au-delà de EndPoint de segement1
            Return Me.GetDistanceTo(segment.EndPoint)

        Else
            ' Le projeté du Point sur segment1 se trouve entre les deux extrémités de segement1
            ' Coordonnées du projeté
            Dim xP As Double = segment.StartPoint.X + projectionParameter * (segment.EndPoint.X - segment.StartPoint.X)
            Dim yP As Double = segment.StartPoint.Y + projectionParameter * (segment.EndPoint.Y - segment.StartPoint.Y)
            ' Retour de la distance entre le point courant et son projeté
            Return Math.Sqrt((X - xP) ^ 2 + (Y - yP) ^ 2)
        End If

    End Function

    'dist2p()
    Friend Function GetDistanceTo(point2 As Point) As Double
        Dim deltaX As Double = point2.X - Me.X
        Dim deltaY As Double = point2.Y - Me.Y
        Return Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
    End Function

End Class
End Namespace
