' Finds vertices that lie closer than a threshold to another geometry without touching it. Each
' geometry is checked against all the others in turn. The pairs for one geometry run in parallel,
' envelope distances rule out distant pairs, and every vertex is measured against every segment of
' the other geometry. Cancellation is checked inside the innermost loop.
Imports System.Collections.Concurrent
Imports System.Threading
Imports GeometriesZALDABEX.Geometry

Public Class ProximiteInterGeometrie

    ''' <summary>
    ''' Runs the geometries one after another, and the callback fires once each geometry has
    ''' finished. Duplicates are removed only within one geometry's results, so the same coordinates
    ''' can appear again when they come from another geometry.
    ''' </summary>
    Public Shared Function GetErrorPoints(geometries As List(Of Multipart),
                                          distance As Double,
                                          cancellationToken As CancellationToken,
                                          Optional onProgressStepCallback As Action = Nothing) As List(Of Point)
        Dim features As New List(Of Point)
        For Each geom In geometries
            features.AddRange(DetectInFeature(geom, geometries, distance, cancellationToken))
            ' Avancée barre de progres
            If onProgressStepCallback Is Nothing Then

            Else
                onProgressStepCallback.Invoke()
            End If
        Next
        Return features
    End Function

    Private Shared Function DetectInFeature(geometry As Multipart,
                                            geometries As List(Of Multipart),
                                            minDistance As Double,
                                            cancellationToken As CancellationToken) As List(Of Point)
        Dim features As New ConcurrentBag(Of Point)
        ' The same token both stops Parallel.ForEach from starting new iterations and is checked
        ' inside each one, so a cancellation surfaces as an exception and no list is returned.
        Dim options = New ParallelOptions() With {.MaxDegreeOfParallelism = Environment.ProcessorCount, .CancellationToken = cancellationToken}
        Parallel.ForEach(geometries, options,
                             Sub(geometry2)

                                 ' Multipart does not override Equals, so this skips the very same
                                 ' object, not another geometry with the same shape.
                                 If geometry.Equals(geometry2) Then Return

                                 ' Gain de temps, si les enveloppes ne se touchent pas, inutile d'aller plus loin
                                 If geometry.Envelope.DistanceTo(geometry2.Envelope) > minDistance Then
                                     Return
                                 End If

                                 For Each seg In geometry.Parts.SelectMany(Function(geomPart) geomPart.Segments)

                                     For Each seg2 In geometry2.Parts.SelectMany(Function(geomPart) geomPart.Segments)

                                         Dim distance As Double

                                         cancellationToken.ThrowIfCancellationRequested()

                                         ' A point counts when its distance is strictly between
                                         ' 0.001 and minDistance, so a vertex that touches or lies
                                         ' on the other geometry is ignored. With minDistance 2,
                                         ' vertex (1,1) against segment (0,0)-(2,0) is at distance
                                         ' 1 and is added.
                                         distance = seg.StartPoint.GetDistanceTo(seg2)
                                         If distance > 0.001 AndAlso distance < minDistance Then
                                             features.Add(seg.StartPoint)
                                         End If


                                         distance = seg.EndPoint.GetDistanceTo(seg2)
                                         If distance > 0.001 AndAlso distance < minDistance Then
                                             features.Add(seg.EndPoint)
                                         End If

                                     Next
                                 Next
                             End Sub)

        ' Each vertex is the end of one segment and the start of the next, and it can be near many
        ' segments, so it enters the bag several times. Distinct merges these copies by their
        ' coordinates, using Point.Equals and GetHashCode.
        Return features.Distinct.ToList

    End Function

End Class
