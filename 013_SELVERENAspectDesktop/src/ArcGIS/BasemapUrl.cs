using SELVEREN.Aspect.Desktop.Properties;

namespace SELVEREN.Aspect.Desktop.ArcGIS
{
    /// <summary>
    /// Addresses of the ArcGIS Online cached map services offered as basemaps, under the services
    /// address the application settings name.
    /// </summary>
    public static class BasemapUrl
    {
        public static string WorldImagery
        {
            get { return GetServiceUrl("World_Imagery"); }
        }

        public static string WorldStreetmap
        {
            get { return GetServiceUrl("World_Street_Map"); }
        }

        public static string WorldTopography
        {
            get { return GetServiceUrl("World_Topo_Map"); }
        }

        private static string GetServiceUrl(string serviceName)
        {
            return Settings.Default.ArcGISOnlineServicesUrl.TrimEnd('/') + "/" + serviceName + "/MapServer";
        }
    }
}
