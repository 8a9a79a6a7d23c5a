' Holds an axis-aligned bounding box and computes the gap between two boxes and the box covering
' both. Multipart merges part boxes with Union, and the proximity search uses DistanceTo to skip
' pairs that are too far apart.
Imports System.Math

Namespace Geometry
Public Class Envelope

    Public ReadOnly Property XMin As Double
    Public ReadOnly Property YMin As Double
    Public ReadOnly Property XMax As Double
    Public ReadOnly Property YMax As Double

    ''' <summary>
    ''' Each bound is a separate scan of the list. An empty list makes Min throw, so every part
    ''' needs at least one point.
    ''' </summary>
    Public Sub New(points As List(Of Point))
        _XMin = points.Min(Function(p) p.X)
        _YMin = points.Min(Function(p) p.Y)
        _XMax = points.Max(Function(p) p.X)
        _YMax = points.Max(Function(p) p.Y)
    End Sub

    Public Sub New(xMin As Double, yMin As Double, xMax As Double, yMax As Double)
        _XMin = xMin
        _YMin = yMin
        _XMax = xMax
        _YMax = yMax
    End Sub

    ''' <summary>
    ''' Returns 0 when the boxes overlap on both axes, the axis gap when they are apart on one axis,
    ''' and the corner-to-corner distance when they are apart on both. Example: this box (0,0)-(1,1)
    ''' and the other (4,5)-(6,7) are apart to the right and downward, giving Distance(1,1,4,5) = 5.
    ''' </summary>
    Public Function DistanceTo(envelope As Envelope) As Double

        Dim isLeftOfEnvelope = envelope.XMax < Me.XMin
        Dim isRightOfEnvelope = Me.XMax < envelope.XMin
        Dim isUpOfEnvelope = envelope.YMax < Me.YMin
        Dim isDownOfEnvelope = Me.YMax < envelope.YMin

        ' The diagonal cases come first because a box that is apart on both axes also meets a
        ' single-axis test below, which would return too small a gap.
        If isDownOfEnvelope And isLeftOfEnvelope Then
            Return Distance(Me.XMin, Me.YMax, envelope.XMax, envelope.YMin)
        End If
        If isLeftOfEnvelope And isUpOfEnvelope Then
            Return Distance(Me.XMin, Me.YMin, envelope.XMax, envelope.YMax)
        End If
        If isUpOfEnvelope And isRightOfEnvelope Then
            Return Distance(Me.XMax, Me.YMin, envelope.XMin, envelope.YMax)
        End If
        If isRightOfEnvelope And isDownOfEnvelope Then
            Return Distance(Me.XMax, Me.YMax, envelope.XMin, envelope.YMin)
        End If

        If isLeftOfEnvelope Then
            Return Me.XMin - envelope.XMax
        End If
        If isRightOfEnvelope Then
            Return envelope.XMin - Me.XMax
        End If
        If isUpOfEnvelope Then
            Return Me.YMin - envelope.YMax
        End If
        If isDownOfEnvelope Then
            Return envelope.YMin - Me.YMax
        End If
        Return 0
    End Function

    Public Function Union(envelope As Envelope) As Envelope
        Dim newXMin = Min(Me.XMin, envelope.XMin)
        Dim newYMin = Min(Me.YMin, envelope.YMin)
        Dim newXMax = Max(Me.XMax, envelope.XMax)
        Dim newYMax = Max(Me.YMax, envelope.YMax)
        Return New Envelope(newXMin, newYMin, newXMax, newYMax)
    End Function

    Private Function Distance(x1, y1, x2, y2)
        Return Sqrt(Pow(x1 - x2, 2) + Pow(y1 - y2, 2))
    End Function

End Class
End Namespace
