using ESRI.ArcGIS.Client;

namespace SELVEREN.Aspect.Desktop.ArcGIS
{
    /// <summary>
    /// Names of the project settings the map keeps for its layers.
    /// </summary>
    public static class ReservedSettings
    {
        /// <summary>
        /// The setting holding a basemap layer's opacity: the layer's ID followed by "-O", as the
        /// saved filter of a part layer is its name and catalog followed by "-F".
        /// </summary>
        public static string GetOpacitySettingId(Layer layer)
        {
            return string.Concat(layer.ID, "-O");
        }
    }
}
