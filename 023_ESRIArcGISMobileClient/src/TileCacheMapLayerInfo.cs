using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Client;
using ESRI.ArcGIS.Mobile.Extensions;

using ESRI.ArcGIS.Mobile.DataProducts.RasterData;

namespace ESRI.ArcGIS.Mobile.Client
{
    /// <summary>
    /// Specifies a class that contains the header info for a directory tile  layer.
    /// </summary>
    public class TileCacheMapLayerInfo : DataSourceInfo
    {
        /// <summary>
        /// 
        /// </summary>
        public TileCacheMapLayer TileCacheMapLayer { set { } }

        /// <summary>
        /// 
        /// </summary>
        public string CacheDirectory { set { } }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="credentialsRequiredCallback"></param>
        public override void Initialize(CredentialsRequiredCallback credentialsRequiredCallback) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="map"></param>
        public override void AddToMap(IMap map) { }

        /// <summary>
        /// 
        /// </summary>
        public override void Uninitialize() { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="reader"></param>
        public override void ReadXml(System.Xml.XmlReader reader) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="writer"></param>
        public override void WriteXml(System.Xml.XmlWriter writer) { }
    }
}
