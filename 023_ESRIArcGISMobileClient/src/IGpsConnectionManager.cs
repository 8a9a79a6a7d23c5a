using ESRI.ArcGIS.Mobile.Gps;

namespace ESRI.ArcGIS.Mobile.Client
{
    /// <summary>
    /// 
    /// </summary>
    public interface IGpsConnectionManager
    {
        /// <summary>
        /// 
        /// </summary>
        GpsConnection Connection { get; }

        /// <summary>
        /// 
        /// </summary>
        IPage GpsStatusPage { get; }

        /// <summary>
        /// 
        /// </summary>
        IPage GpsConnectionSettingsPage { get; }

        /// <summary>
        /// 
        /// </summary>
        string GpsQualityStatusText { get; }

        /// <summary>
        /// 
        /// </summary>
        GpsDisplay GpsDisplay { get; set; }

        /// <summary>
        /// 
        /// </summary>
        void SaveConnectionSettings();
    }
}
