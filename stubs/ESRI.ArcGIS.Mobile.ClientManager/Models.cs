// Stand-in for the project-management library's map layer models (host library of the
// project-editor window, 030), with the members the window calls. Nothing here runs (WPF).
using ESRI.ArcGIS.Mobile.ClientManager.Model.MapDataSources;
using ESRI.ArcGIS.Mobile.ClientManager.Models;

namespace ESRI.ArcGIS.Mobile.ClientManager.Model.MapDataSources
{
    /// <summary>
    /// A map layer's data source as the repair window names it (the earlier name of a map layer
    /// model).
    /// </summary>
    public class MapDataSource
    {
        public string Name { get; set; }
        public string ResourcePath { get; set; }
    }
}

namespace ESRI.ArcGIS.Mobile.ClientManager.Models.MapLayerModels
{
    public enum MapLayerModelType
    {
        LocalTask,
        WebTask,
        FeatureService,
        ArcGISOnline
    }

    public class MapLayerModel : MapDataSource
    {
    }

    public class TileCacheMapLayerModel : MapLayerModel
    {
    }

    public class OperationalMapLayerModel : MapLayerModel
    {
        public MapLayerModelType SourceType { get; set; }
        public bool HasEdits { get; set; }
        public bool IsValid { get; set; }
        public CacheStatus CacheStatus { get; set; }
    }
}
