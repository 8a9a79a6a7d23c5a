Imports System.Threading
Imports GeometriesZALDABEX.Geometry
Imports Xunit

Public Class GeometryChecksTests

    Private Shared Function Pts(ParamArray xy As Double()) As List(Of Point)
        Dim points As New List(Of Point)
        For i = 0 To xy.Length - 1 Step 2
            points.Add(New Point(xy(i), xy(i + 1)))
        Next
        Return points
    End Function

    <Fact>
    Public Sub VertexDistance_PolygonClosesRingAndPolylineDoesNot()
        ' Edges 10, 1, 10 and the closing edge 1: too short below 2, too long above 9.
        Dim polygon As New Polygon(New List(Of List(Of Point)) From {Pts(0, 0, 10, 0, 10, 1, 0, 1)})
        Dim errors = VerifyVertexDistance.GetErrors(polygon, 2, 9)
        Assert.Equal(4, errors.Count)
        Assert.Equal(VerifyVertexDistance.VertexDistanceErrorType.Maximum, errors(0).ErrorType)
        Assert.Equal(VerifyVertexDistance.VertexDistanceErrorType.Minimum, errors(1).ErrorType)
        Assert.Equal(New Point(10, 0), errors(1).Point)

        Dim polyline As New Polyline(New List(Of List(Of Point)) From {Pts(0, 0, 10, 0, 10, 1, 0, 1)})
        Assert.Equal(3, VerifyVertexDistance.GetErrors(polyline, 2, 9).Count)
        ' A length equal to a limit passes.
        Assert.Empty(VerifyVertexDistance.GetErrors(New Polyline(New List(Of List(Of Point)) From {Pts(0, 0, 5, 0)}), 5, 5))
    End Sub

    <Fact>
    Public Sub ProximiteInter_ReportsCloseVerticesButNotContact()
        Dim a As Multipart = New Polyline(New List(Of List(Of Point)) From {Pts(0, 0, 10, 0)})
        Dim b As Multipart = New Polyline(New List(Of List(Of Point)) From {Pts(0, 0.5, 10, 0.5)})
        Dim touching As Multipart = New Polyline(New List(Of List(Of Point)) From {Pts(10, 0, 20, 0)})
        Dim far As Multipart = New Polyline(New List(Of List(Of Point)) From {Pts(100, 100, 110, 100)})
        Dim steps = 0
        Dim errors = ProximiteInterGeometrie.GetErrorPoints(New List(Of Multipart) From {a, b, touching, far}, 1, CancellationToken.None, Sub() Interlocked.Increment(steps))
        Assert.Equal(4, steps)
        ' a's and b's four endpoints are 0.5 apart; (10,0) touches the third line and is still
        ' reported, because b is close to it; the far line gives nothing.
        Assert.Contains(New Point(0, 0.5), errors)
        Assert.Contains(New Point(10, 0), errors)
        Assert.DoesNotContain(New Point(20, 0), errors)
        Assert.DoesNotContain(New Point(100, 100), errors)
    End Sub

    <Fact>
    Public Sub ProximiteIntra_FindsNarrowNeckAndHonoursCancellation()
        ' A U shape whose two arms come within 0.2 of each other at the top.
        Dim polygon As Multipart = New Polygon(New List(Of List(Of Point)) From {Pts(0, 0, 10, 0, 10, 10, 5.1, 10, 5.1, 2, 4.9, 2, 4.9, 10, 0, 10)})
        Dim errors = ProximiteIntraGeometrie.GetErrorPoints(polygon, 0.5, Function(p) 1.0, CancellationToken.None)
        Assert.Contains(New Point(4.9, 10), errors)
        Assert.Contains(New Point(5.1, 10), errors)
        Assert.DoesNotContain(New Point(0, 0), errors)

        Dim cancelled As New CancellationTokenSource()
        cancelled.Cancel()
        Assert.ThrowsAny(Of OperationCanceledException)(Sub() ProximiteIntraGeometrie.GetErrorPoints(polygon, 0.5, Function(p) 1.0, cancelled.Token))
    End Sub

    <Fact>
    Public Sub ProximiteIntra_VertexVisitedTwiceKeepsTheSegmentAfterIt()
        ' The line and the ring come back to (10,0) and go on to (0,10); the vertex (5.2,5.2) of
        ' two later segments lies 0.28 from that segment.
        Dim points = Pts(0, 0, 10, 0, 10, 10, 10, 0, 0, 10, 5.2, 5.2, 5.2, 20)
        Dim line As Multipart = New Polyline(New List(Of List(Of Point)) From {points})
        Assert.Equal({New Point(5.2, 5.2)}, ProximiteIntraGeometrie.GetErrorPoints(line, 0.5, Function(p) 1.0, CancellationToken.None))
        Dim ring As Multipart = New Polygon(New List(Of List(Of Point)) From {points})
        Assert.Equal({New Point(5.2, 5.2)}, ProximiteIntraGeometrie.GetErrorPoints(ring, 0.5, Function(p) 1.0, CancellationToken.None))
    End Sub

End Class
