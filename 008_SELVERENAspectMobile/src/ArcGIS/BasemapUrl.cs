using System.Configuration;

namespace SELVEREN.Aspect.Mobile.ArcGIS
{
    /// <summary>
    /// Addresses of the online basemap services. Each is the application setting of the same name;
    /// without one, a service on this machine.
    /// </summary>
    public static class BasemapUrl
    {
        public static readonly string WorldImagery = ConfigurationManager.AppSettings["WorldImagery"]
                                                     ?? "http://localhost:8643/ArcGIS/rest/services/World_Imagery/MapServer";
    }
}
