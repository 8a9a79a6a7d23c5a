// Stand-in for the client application framework (the rest of the client library, compiled
// with its skeleton, 023): the two mapping components the skeleton builds on that the mapping
// library (001) lacks, and the mapping namespaces it imports. Nothing here runs.
namespace ESRI.ArcGIS.Mobile.MapActions
{
    public class PanMapAction : MapAction
    {
    }
}

namespace ESRI.ArcGIS.Mobile.Gps
{
    public class GpsDisplay : System.ComponentModel.Component
    {
    }
}

// Namespaces of the mapping library the skeleton imports; nothing of them is used.
namespace ESRI.ArcGIS.Mobile.Data
{
}

namespace ESRI.ArcGIS.Mobile.Extensions
{
}

namespace ESRI.ArcGIS.Mobile.Symbols
{
}

namespace ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.ServerService
{
}
