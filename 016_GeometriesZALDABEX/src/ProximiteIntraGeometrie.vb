Imports System.Collections.Concurrent
Imports System.Threading

Public Class ProximiteIntraGeometrie

    ''' <summary>
    ''' Each segment's endpoints are measured against every non-adjacent segment of the same group
    ''' only. Groups come from GetSegmentsByMultipart, so separate outer parts are never compared
    ''' with each other. The order of the result is not fixed because the work runs in parallel.
    ''' </summary>
    Public Shared Function GetErrorPoints(multipart As Geometry.Multipart, minDistance As Double, partAreaCallback As Func(Of Geometry.Polygon, Double), cancellationToken As CancellationToken) As List(Of Geometry.Point)
        ' Parallel iterations enqueue at the same time, so a concurrent queue is used.
        Dim errorPointsQueue As New ConcurrentQueue(Of Geometry.Point)

        Dim segmentsByMultipart As List(Of List(Of Geometry.Segment)) = GetSegmentsByMultipart(multipart, partAreaCallback)

        Dim options As New ParallelOptions With {
            .CancellationToken = cancellationToken
        }

        For Each segments In segmentsByMultipart

            Parallel.ForEach(segments, options, Sub(segment1)

                                                    For Each segment2 In segments

                                                        ' Checked on every inner pass so a long inner loop
                                                        ' stops soon after cancellation, not only between
                                                        ' outer items.
                                                        cancellationToken.ThrowIfCancellationRequested()

                                                        ' Skipping adjacent segments keeps shared vertices
                                                        ' from being reported.
                                                        If segment1.IsAdjacentTo(segment2) Then Continue For

                                                        Dim distanceStartPoint = segment1.StartPoint.GetDistanceTo(segment2)
                                                        Dim distanceEndPoint = segment1.EndPoint.GetDistanceTo(segment2)

                                                        ' Only segment1's endpoints are measured. The
                                                        ' reverse pair is also visited, so a close approach
                                                        ' is caught from either side.
                                                        Dim minimum = Math.Min(distanceStartPoint, distanceEndPoint)

                                                        If minimum < minDistance Then
                                                            ' * Si la distance minimale est inférieure, c'est que le segment "segment1" est très proche du segment "segment2", on enregistre le point.
                                                            errorPointsQueue.Enqueue(If(distanceStartPoint < distanceEndPoint, segment1.StartPoint, segment1.EndPoint))
                                                        End If

                                                    Next
                                                End Sub)

        Next

        ' The same vertex can be reported by several segment pairs, so duplicates are dropped.
        Return errorPointsQueue.Distinct.ToList()
    End Function

    Private Shared Function GetSegmentsByMultipart(multipart As Geometry.Multipart, partAreaCallback As Func(Of Geometry.Polygon, Double)) As List(Of List(Of Geometry.Segment))
        ' * On regroupe les segments des parties selon un critère :
        ' * Pour une polyligne, chaque partie forme un nouveau groupe.
        ' * Pour un polygone, seule une partie qui n'est pas interne forme un nouveau groupe ; les segments d'une partie interne rejoignent le groupe en cours.

        Dim segmentsByMultipart As New List(Of List(Of Geometry.Segment))
        Dim segments As New List(Of Geometry.Segment)

        For Each part In multipart.Parts
            ' The callback runs only for polygons. A part with area above zero starts a new group,
            ' and any other part joins the current group, including a first part with no group
            ' before it.
            If TypeOf multipart Is Geometry.Polyline OrElse partAreaCallback.Invoke(New Geometry.Polygon({part.Points}.ToList())) > 0 Then
                ' Prevents an empty group when the first part starts a group.
                If segments.Any Then
                    segmentsByMultipart.Add(segments)
                End If
                segments = New List(Of Geometry.Segment)
            End If


            For Each segment In part.Segments
                segments.Add(segment)
            Next
        Next

        If segments.Any Then
            segmentsByMultipart.Add(segments)
        End If

        Return segmentsByMultipart
    End Function

End Class
