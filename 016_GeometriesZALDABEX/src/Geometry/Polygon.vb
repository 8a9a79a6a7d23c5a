' Builds a polygon from one point list per ring, wrapping each list as a closed PolygonPart. The
' Multipart base then derives the overall envelope from these parts.
Namespace Geometry
Public Class Polygon
    Inherits Multipart

    Public Sub New(parts As List(Of List(Of Point)))
        MyBase.New(GetPolygonParts(parts))
    End Sub

    Private Shared Function GetPolygonParts(parts As List(Of List(Of Point))) As List(Of Part)
        Dim polygonParts As New List(Of Part)
        For Each partPoints In parts
            polygonParts.Add(New PolygonPart(partPoints))
        Next
        Return polygonParts
    End Function

    ''' <summary>
    ''' Clones each part so that every Point is copied, takes its points, and builds a new polygon
    ''' from them, which also recomputes its segments and envelopes.
    ''' </summary>
    Public Function Clone() As Polygon
        Return New Polygon(Parts.Select(Function(p) p.Clone().Points.ToList()).ToList())
    End Function

End Class
End Namespace
