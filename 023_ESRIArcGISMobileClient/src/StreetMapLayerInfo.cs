/*
 * Declares a DataSourceInfo for a StreetMapLayer with a write-only cache directory. It overrides
 * initialization with a credentials callback, adding to an IMap, uninitialization, and XML reading
 * and writing.
 */
using ESRI.ArcGIS.Mobile.DataProducts.StreetMapData;

namespace ESRI.ArcGIS.Mobile.Client
{
	public class StreetMapLayerInfo : DataSourceInfo 
	{
        public StreetMapLayer StreetMapLayer
        {
            set
            {
            }
        }
        public string CacheDirectory
        {
            set
            {
            }
        }
		public override void Initialize(CredentialsRequiredCallback callback)
		{

		}

		public override void AddToMap(IMap map)
		{

		}

		public override void Uninitialize()
		{

		}

		public override void ReadXml(System.Xml.XmlReader reader)
		{

		}

		public override void WriteXml(System.Xml.XmlWriter writer)
		{

		}
	}
}
