Imports System.Runtime.CompilerServices
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping

Namespace Helpers
''' <summary>
''' Passing geometries between the host and the geometry checks (GeometriesZALDABEX), and adding
''' graphics to a graphics layer.
''' </summary>
Public Module GeometryExtensions

    ''' <summary>Most elements one call adds to a graphics layer; larger lists are added in batches.</summary>
    Public Const GRAPHICS_LIMIT As Integer = 1000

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

    <Extension>
    Public Sub AddElementsWithLimitCheck(Of T As CIMGraphic)(graphicsLayer As GraphicsLayer, graphics As IEnumerable(Of T))
        Dim list = graphics.Cast(Of CIMGraphic).ToList()
        For index = 0 To list.Count - 1 Step GRAPHICS_LIMIT
            graphicsLayer.AddElements(list.Skip(index).Take(GRAPHICS_LIMIT))
        Next
    End Sub

End Module
End Namespace
