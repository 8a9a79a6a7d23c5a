''' <summary>
''' Checks the spacing between consecutive vertices of each part of a polygon or polyline against a
''' minimum and a maximum distance. For each pair that fails, it reports the pair's first vertex and
''' whether the pair was too close or too far apart. GetErrors chooses the check by geometry type.
''' Polygon parts wrap around from the last vertex back to the first, while polyline parts do not.
''' Errors are returned in part order, then vertex order.
''' </summary>
Public Class VerifyVertexDistance

    ''' <summary>
    ''' Pairs the bound that failed with the first vertex of the offending pair.
    ''' </summary>
    Public Structure VertexDistanceError
        Sub New(errorType As VertexDistanceErrorType, point As Geometry.Point)
            Me.ErrorType = errorType
            Me.Point = point
        End Sub

        Public ErrorType As VertexDistanceErrorType
        Public Point As Geometry.Point
    End Structure

    Public Enum VertexDistanceErrorType
        Minimum
        Maximum
    End Enum

    ''' <summary>
    ''' Any multipart that is neither a Polygon nor a Polyline throws NotSupportedException.
    ''' </summary>
    Public Shared Function GetErrors(geometry As Geometry.Multipart, distanceMin As Double, distanceMax As Double) As List(Of VertexDistanceError)
        If TypeOf geometry Is Geometry.Polygon Then
            Return VerifyVertexDistanceInPolygon(geometry, distanceMin, distanceMax)
        ElseIf TypeOf geometry Is Geometry.Polyline Then
            Return VerifyVertexDistanceInPolyline(geometry, distanceMin, distanceMax)
        Else
            Throw New NotSupportedException()
        End If
    End Function

    Private Shared Function VerifyVertexDistanceInPolygon(polygon As Geometry.Polygon, distanceMin As Double, distanceMax As Double) As List(Of VertexDistanceError)
        Dim errors As New List(Of VertexDistanceError)

        For Each part In polygon.Parts
            For pointIndex = 0 To part.PointCount - 1
                Dim firstPoint = part.Points(pointIndex)

                Dim secondPoint As Geometry.Point

                ' The last vertex is paired with vertex 0 to close the ring. For example, a part
                ' with 4 points checks pairs 0-1, 1-2, 2-3 and 3-0, so it makes 4 distance checks.
                If pointIndex < (part.PointCount - 1) Then
                    secondPoint = part.Points(pointIndex + 1)
                Else
                    secondPoint = part.Points(0)
                End If

                Dim distance = firstPoint.GetDistanceTo(secondPoint)

                ' A distance exactly equal to either bound passes. If distanceMin exceeds
                ' distanceMax, a distance between them is reported only as Minimum.
                If distance < distanceMin Then
                    errors.Add(New VertexDistanceError(VertexDistanceErrorType.Minimum, firstPoint))
                ElseIf distance > distanceMax Then
                    errors.Add(New VertexDistanceError(VertexDistanceErrorType.Maximum, firstPoint))
                End If
            Next
        Next

        Return errors
    End Function

    Private Shared Function VerifyVertexDistanceInPolyline(polyline As Geometry.Polyline, distanceMin As Double, distanceMax As Double) As List(Of VertexDistanceError)
        Dim errors As New List(Of VertexDistanceError)

        For Each part In polyline.Parts
            ' An upper bound of PointCount - 2 gives PointCount - 1 open pairs, and a part with
            ' fewer than 2 points is skipped entirely.
            For pointIndex = 0 To part.PointCount - 2
                Dim firstPoint = part.Points(pointIndex)
                Dim secondPoint = part.Points(pointIndex + 1)

                Dim distance = firstPoint.GetDistanceTo(secondPoint)

                If distance < distanceMin Then
                    errors.Add(New VertexDistanceError(VertexDistanceErrorType.Minimum, firstPoint))
                ElseIf distance > distanceMax Then
                    errors.Add(New VertexDistanceError(VertexDistanceErrorType.Maximum, firstPoint))
                End If
            Next
        Next

        Return errors
    End Function

End Class
