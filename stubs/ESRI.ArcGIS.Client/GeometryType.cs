// Stand-in for the ArcGIS API for WPF (ESRI.ArcGIS.Client.Tasks): the kinds of geometry a layer
// holds.
namespace ESRI.ArcGIS.Client.Tasks
{
    public enum GeometryType
    {
        Point,
        MultiPoint,
        Polyline,
        Polygon,
        Envelope,
    }
}
