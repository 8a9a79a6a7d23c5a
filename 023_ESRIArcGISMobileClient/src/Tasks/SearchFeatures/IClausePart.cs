using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Client;

namespace ESRI.ArcGIS.Mobile.Client.Tasks.SearchFeatures
{
    /// <summary>
    /// Represents a part of a WHERE clause.
    /// </summary>
    public interface IClausePart
    {
        /// <summary>
        /// 
        /// </summary>
        ClauseConnector Connector { get; set; }

        /// <summary>
        /// 
        /// </summary>
        string DisplayString { get; }
    }
}
