' Maps an ArcGIS.Core GeometryType to the matching CIM esriGeometryType for points, polylines and
' polygons, and throws NotSupportedException for any other kind.
Imports ArcGIS.Core.CIM.esriGeometryType
Imports ArcGIS.Core.Geometry.GeometryType

Namespace Geometry
Module GeometryConverter
    Function ToEsriGeometry(coreGeometry As ArcGIS.Core.Geometry.GeometryType) As ArcGIS.Core.CIM.esriGeometryType
        Select Case coreGeometry
            Case Point
                Return esriGeometryPoint
            Case Polyline
                Return esriGeometryPolyline
            Case Polygon
                Return esriGeometryPolygon
            Case Else
                Throw New NotSupportedException
        End Select
    End Function
End Module
End Namespace
