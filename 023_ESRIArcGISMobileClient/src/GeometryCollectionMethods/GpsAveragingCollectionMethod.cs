using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Client;

namespace ESRI.ArcGIS.Mobile.Client.GeometryCollectionMethods
{
    /// <summary>
    /// Represents a geometry collection method that averages GPS readings.
    /// </summary>
    public class GpsAveragingCollectionMethod : GeometryCollectionMethod
    {
        /// <summary>
        /// Initializes a new instance of GpsAveragingCollectionMethod
        /// </summary>
        public GpsAveragingCollectionMethod() { }

        /// <summary>
        /// Occurs just before the user is given the geometry options.
        /// </summary>
        public event ActionItemEventHandler<ListViewActionItem> CreatingGeometryOptions;

        /// <summary>
        /// 
        /// </summary>
        protected override void OnStartGeometryCollection() { }
    }
}
