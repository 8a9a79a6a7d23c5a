/*
 * Declares an empty public class in the ArcGIS namespace with no members.
 */
using ESRI.ArcGIS.Client;

namespace SELVEREN.Aspect.Desktop.ArcGIS
{
    public class PartLayerManager
    {
    }
}
