' Base for one connected run of points. It keeps the caller's point list and computes the envelope
' once, at construction. Subclasses decide how points become segments, which gives closed rings or
' open lines, and provide deep clones.
Namespace Geometry
Public MustInherit Class Part

    Public ReadOnly Property Points As List(Of Point)

    Public MustOverride ReadOnly Property Segments As List(Of Segment)

    Public MustOverride Function Clone() As Part

    Public ReadOnly Property PointCount As Integer
        Get
            Return Points.Count
        End Get
    End Property

    Public ReadOnly Property SegmentCount As Integer
        Get
            Return Segments.Count
        End Get
    End Property

    ''' <summary>
    ''' The default property lets a part be indexed directly, so part(i) returns its i-th segment.
    ''' Each read goes through Segments, so in a polyline part it rebuilds the list.
    ''' </summary>
    Default Public ReadOnly Property Segment(index As Integer) As Segment
        Get
            Return Segments(index)
        End Get
    End Property

    Public ReadOnly Property Envelope As Envelope

    ''' <summary>
    ''' The list is stored by reference, so InsertPoint and RemovePoint change the caller's list
    ''' too. Building the Envelope throws if the list is empty.
    ''' </summary>
    Friend Sub New(points As List(Of Point))
        _Points = points
        _Envelope = New Envelope(points)
    End Sub

    Public Sub InsertPoint(pointIndex As Integer, point As Point)
        Points.Insert(pointIndex, point)
    End Sub

    Public Sub RemovePoint(pointIndex As Integer)
        Points.RemoveAt(pointIndex)
    End Sub

End Class
End Namespace
