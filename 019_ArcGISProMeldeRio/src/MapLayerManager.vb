Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping

''' <summary>
''' The feature layers of a map (the active map when none is given), all of them or those of one
''' geometry type, in the map's drawing order.
''' </summary>
Public Class MapLayerManager

    Public Shared Function GetMapFeatureLayers(geometryType As esriGeometryType, Optional map As Map = Nothing) As List(Of FeatureLayer)
        map = If(map, MapView.Active?.Map)
        If map Is Nothing Then Return New List(Of FeatureLayer)
        Return map.GetLayersAsFlattenedList().OfType(Of FeatureLayer)().
            Where(Function(l) geometryType = esriGeometryType.esriGeometryAny OrElse l.ShapeType = geometryType).ToList()
    End Function

    Public Shared Function GetMapFeatureLayersAsync(geometryType As esriGeometryType, map As Map) As Task(Of List(Of FeatureLayer))
        Return QueuedTask.Run(Function() GetMapFeatureLayers(geometryType, map))
    End Function

End Class
