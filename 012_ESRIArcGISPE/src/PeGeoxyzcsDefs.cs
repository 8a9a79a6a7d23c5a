/*
 * Declares an empty public class with no fields or methods.
 */
namespace ESRI.ArcGIS.PE
{
    public class PeGeoxyzcsDefs
    {
    }
}
