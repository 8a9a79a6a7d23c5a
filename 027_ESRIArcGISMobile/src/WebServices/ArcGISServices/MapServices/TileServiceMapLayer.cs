/*
 * A tile map layer whose tiles come from a service at a URL. It is built from a layer name or from
 * a TileCacheInfo, takes token or network credentials and a maximum cache size, and defers
 * ResumeOnError to TileMapLayer.
 */
using ESRI.ArcGIS.Mobile.CatalogServices;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;

namespace ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.MapServices
{
    public class TileServiceMapLayer : TileMapLayer
    {
        public TileServiceMapLayer(string name, string url){}
        public TileServiceMapLayer(TileCacheInfo tileCacheInfo, string url){}

        public string Url
        {
            get { return null; }
        }

        public TokenCredential TokenCredential
        {
            set {  }
        }

        public System.Net.NetworkCredential NetworkCredential
        {
            set {  }
        }

        public long MaximumCacheSize
        {
            set {  }
        }

        public override void ResumeOnError()
        {
            base.ResumeOnError();
        }
    }
}
