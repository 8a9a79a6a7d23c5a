' A closed ring in which the last point links back to the first. Its segments are built once, when
' the ring is constructed.
Namespace Geometry
Public Class PolygonPart
    Inherits Part

    Private _segments As List(Of Segment)
    Public Overrides ReadOnly Property Segments As List(Of Segment)
        Get
            Return _segments
        End Get
    End Property

    Public Overrides Function Clone() As Part
        Return New PolygonPart(Points.Select(Function(p) p.Clone()).ToList())
    End Function

    Public Sub New(points As List(Of Point))
        MyBase.New(points)

        ' The index wraps with Mod, so points A, B and C give the segments AB, BC and CA. A single
        ' point gives one segment of zero length.
        Me._segments = points.Select(Function(p, i) New Segment(p, points((i + 1) Mod points.Count))).ToList
    End Sub

End Class
End Namespace
