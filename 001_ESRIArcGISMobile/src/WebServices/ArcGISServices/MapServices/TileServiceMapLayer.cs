using System.Resources;
#if !WindowsCE
using System.Net;
#else
using ESRI.ArcGIS.Mobile.WebBrowserEmulator;
#endif
using ESRI.ArcGIS.Mobile.CatalogServices;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.MapServices
{
    /// <summary>
    /// Encapsulates a tile service map layer.
    /// </summary>
    public class TileServiceMapLayer : TileMapLayer
    {
        private TileWebEngine _tileWebEngine;

        /// <summary>
        /// Instantiates a new <paramref name="TileServiceMapLayer"/> object.
        /// </summary>
        /// <param name="serviceUrl">The url of the service to query from.</param>
        /// <param name="cacheStoragePath">Local storage path where content is stored.</param>
        public TileServiceMapLayer(string serviceUrl, string cacheStoragePath) :
            base(new TileWebEngine(serviceUrl, cacheStoragePath) )
        {
            _tileWebEngine = (TileWebEngine)TileEngine;
            _tileWebEngine.DataChangedCallBack = OnTileDataChanged;
        }

        /// <summary>
        /// Instantiates a new <paramref name="TileServiceMapLayer"/> object.
        /// </summary>
        /// <param name="cacheStoragePath">Local storage path where content is stored.</param>
        /// <param name="tileCacheInfo">Tile grid information.</param>
        public TileServiceMapLayer(TileCacheInfo tileCacheInfo, string cacheStoragePath) :
            base(new TileWebEngine(tileCacheInfo, cacheStoragePath))
        {
            _tileWebEngine = (TileWebEngine)TileEngine;
            _tileWebEngine.DataChangedCallBack = OnTileDataChanged;
        }

        /// <summary>
        /// A method that may be invoked when an error occurs and the <paramref name="TileMapLayer"/>
        /// enters a suspended state.
        /// </summary>
        /// <remarks>
        /// Invoking <c>ResumeOnError</c> should specifically look at the cause of the errors and perform any
        /// nececessary actions to cure the situation, such as possibly reloading the cache data.
        /// When the layer is properly prepared to again resume it re-enters an open state.
        /// </remarks>
        public override void ResumeOnError()
        {
            base.ResumeOnError();
            _tileWebEngine.Continue();
        }

        private void OnTileDataChanged(Envelope extent )
        {
            OnDataChanged(new DataChangedEventArgs(extent));
        }

        #region Drawing

        /// <summary>
        /// Draws to the map surface.
        /// </summary>
        /// <param name="mapSurface">A map surface.</param>
        protected override void Draw(MapSurface mapSurface)
        {
            if (IsPaused)
                return;

            base.Draw(mapSurface);
        }
        #endregion

        /// <summary>
        /// The URL of the remote service, used to obtain tile grid, coverage, and imagery.
        /// </summary>
        public string Url
        {
            get { return _tileWebEngine.Url; }
        }

        /// <summary>
        /// Provides access to an Authorization Token to be used when the ArcGIS Server requires
        /// authenticated HTTP access to service catalog and service content. You can set any token
        /// provider of your choice. Usually, your client code is using a compliant user and password.
        /// </summary>
        public TokenCredential TokenCredential
        {
            get { return _tileWebEngine.TokenCredential; }
            set { _tileWebEngine.TokenCredential = value; }
        }

        /// <summary>
        /// Provides access to network credentials that required for access to network resources
        /// such as web services. You can set any credentials provider of your choice. Usually, your client
        /// code is using a compliant user name and password.
        /// </summary>
        public NetworkCredential NetworkCredential
        {
            get { return _tileWebEngine.NetworkCredential; }
            set { _tileWebEngine.NetworkCredential = value; }
        }

        /// <summary>
        /// Gets or sets the upper bounds on the size of local disk storage to be allocated for the
        /// tile cache.
        /// </summary>
        public long MaximumCacheSize
        {
            get { return _tileWebEngine.MaximumCacheSize; }
            set { _tileWebEngine.MaximumCacheSize = value; }
        }

        /// <summary>
        /// Gets a value indicating whether the TileServiceMapLayer is paused.
        /// </summary>
        /// <remarks>
        /// When a TileServiceMapLayer instance has encountered unexpected errors resulting from
        /// errors in communication with the remote service, the failing layer instance moves
        /// into a paused state. To resume, the application should use <c>ResumeOnError</c> method.
        /// </remarks>
        public bool IsPaused
        {
            get { return _tileWebEngine.IsPaused; }
        }
    }
}
