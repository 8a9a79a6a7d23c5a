' Builds an open line from one point list per part, wrapping each list as a PolylinePart.
' Multipart then merges their envelopes into one.
Namespace Geometry
Public Class Polyline
    Inherits Multipart

    Public Sub New(parts As List(Of List(Of Point)))
        MyBase.New(GetPolylineParts(parts))
    End Sub

    Private Shared Function GetPolylineParts(parts As List(Of List(Of Point))) As List(Of Part)
        Dim polylineParts As New List(Of Part)
        For Each partPoints In parts
            polylineParts.Add(New PolylinePart(partPoints))
        Next
        Return polylineParts
    End Function

    ''' <summary>
    ''' Makes a deep copy: each part clones its Points, and the copied lists go back through the
    ''' constructor, which also rebuilds the envelopes.
    ''' </summary>
    Public Function Clone() As Polyline
        Return New Polyline(Parts.Select(Function(p) p.Clone().Points.ToList).ToList())
    End Function

End Class
End Namespace
