Imports System.Threading
Imports GeometriesZALDABEX.Geometry

Namespace ZALDABEX
''' <summary>
''' Finds the vertices where a border turns sharper than a minimum angle: the angle between the
''' two edges meeting at the vertex, from 0 (a spike folding back) to 180 degrees (straight on).
''' Polygon rings close on themselves, so every vertex is measured; a polyline's end vertices are
''' not.
''' </summary>
Public Class AngleInterne

    ''' <summary>The vertex (MiddlePoint) between the edges from StartPoint and to EndPoint, and its angle in degrees.</summary>
    Public Structure AngleError
        Sub New(startPoint As Point, middlePoint As Point, endPoint As Point, angle As Double)
            Me.StartPoint = startPoint
            Me.MiddlePoint = middlePoint
            Me.EndPoint = endPoint
            Me.Angle = angle
        End Sub

        Public StartPoint As Point
        Public MiddlePoint As Point
        Public EndPoint As Point
        Public Angle As Double
    End Structure

    ''' <summary>
    ''' Types other than Polygon and Polyline throw NotSupportedException. An angle equal to the
    ''' minimum passes; vertices repeating the previous one are skipped (no edge, no angle).
    ''' </summary>
    Public Shared Function GetErrors(geometry As Multipart, minAngle As Double, cancellationToken As CancellationToken) As List(Of AngleError)
        Dim closed As Boolean
        If TypeOf geometry Is Polygon Then
            closed = True
        ElseIf TypeOf geometry Is Polyline Then
            closed = False
        Else
            Throw New NotSupportedException()
        End If

        Dim errors As New List(Of AngleError)
        For Each part In geometry.Parts
            cancellationToken.ThrowIfCancellationRequested()
            Dim points As New List(Of Point)
            For Each p In part.Points
                If points.Count = 0 OrElse Not p.Equals(points.Last()) Then points.Add(p)
            Next
            If closed AndAlso points.Count > 1 AndAlso points.First().Equals(points.Last()) Then points.RemoveAt(points.Count - 1)
            If points.Count < 3 Then Continue For

            Dim first = If(closed, 0, 1)
            Dim last = If(closed, points.Count - 1, points.Count - 2)
            For index = first To last
                Dim previous = points((index - 1 + points.Count) Mod points.Count)
                Dim vertex = points(index)
                Dim [next] = points((index + 1) Mod points.Count)
                Dim angle = GetAngle(previous, vertex, [next])
                If angle < minAngle Then errors.Add(New AngleError(previous, vertex, [next], angle))
            Next
        Next
        Return errors
    End Function

    ''' <summary>Angle at vertex between the directions to previous and to next, in degrees (0 to 180).</summary>
    Private Shared Function GetAngle(previous As Point, vertex As Point, [next] As Point) As Double
        Dim ax = previous.X - vertex.X, ay = previous.Y - vertex.Y
        Dim bx = [next].X - vertex.X, by = [next].Y - vertex.Y
        Return Math.Abs(Math.Atan2(ax * by - ay * bx, ax * bx + ay * by)) * 180 / Math.PI
    End Function

End Class
End Namespace
