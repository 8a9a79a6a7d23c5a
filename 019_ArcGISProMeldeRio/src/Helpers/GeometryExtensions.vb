Imports System.Runtime.CompilerServices
Imports ArcGIS.Core.Geometry

Namespace Helpers
''' <summary>
''' Passing geometries between the host and the geometry checks (GeometriesZALDABEX).
''' </summary>
Public Module GeometryExtensions

    ''' <summary>
    ''' Each part's vertices become a part of the check geometry; a ring's closing vertex is dropped,
    ''' as the check's polygon parts close themselves.
    ''' </summary>
    <Extension>
    Public Function ToZALDABEXGeometry(multipart As Multipart) As GeometriesZALDABEX.Geometry.Multipart
        Dim parts As New List(Of List(Of GeometriesZALDABEX.Geometry.Point))
        For Each part In multipart.Parts
            Dim points = part.Points.Select(Function(p) New GeometriesZALDABEX.Geometry.Point(p.X, p.Y)).ToList()
            If TypeOf multipart Is Polygon AndAlso points.Count > 1 AndAlso points.First().Equals(points.Last()) Then points.RemoveAt(points.Count - 1)
            parts.Add(points)
        Next
        If TypeOf multipart Is Polygon Then Return New GeometriesZALDABEX.Geometry.Polygon(parts)
        Return New GeometriesZALDABEX.Geometry.Polyline(parts)
    End Function

    <Extension>
    Public Function ToAGProGeometry(polygon As GeometriesZALDABEX.Geometry.Polygon, spatialReference As SpatialReference) As Polygon
        Return PolygonBuilderEx.CreatePolygon(polygon.Parts.Select(Function(part) part.Points.Select(Function(p) p.ToMapPoint(spatialReference))), spatialReference)
    End Function

    <Extension>
    Public Function ToMapPoint(point As GeometriesZALDABEX.Geometry.Point, spatialReference As SpatialReference) As MapPoint
        Return MapPointBuilderEx.CreateMapPoint(point.X, point.Y, spatialReference)
    End Function

End Module
End Namespace
