/*
 * Fetches map tiles over HTTP and describes the tile pyramid of a WMTS imagery service. The
 * abstract proxy owns the request flow: GetTileImage asks the subclass for a tile URL, opens a
 * response with the signed-in Windows user's credentials and copies the body into a Bitmap. The
 * DigitalGlobe subclass builds that URL by appending fixed GetTile parameters plus row, column and
 * level to the base URL. It also builds a TileCacheInfo of 256 by 256 tiles for levels 0 to 20
 * from its scale table.
 */
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Net;
using ESRI.ArcGIS.Client.Geometry;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;

namespace SELVEREN.Aspect.Desktop.ArcGIS.Basemap
{
    public abstract class TileCacheServiceProxy
    {
        public string TileCacheServiceBaseUrl { get; private set; }
        public string Token { get; set; }
        public abstract bool AllowParallel { get; }
        public abstract string ConfigXml { get; }

        protected TileCacheServiceProxy(string tileCacheServiceBaseUrl)
        {
            TileCacheServiceBaseUrl = tileCacheServiceBaseUrl;
        }

        public virtual Bitmap GetTileImage(int level, int row, int column)
        {
            var webUrl = GetTileImageUrl(level, row, column);
            // A subclass can return null or empty for a tile it cannot address, and the method
            // then returns null without any network request.
            if (string.IsNullOrEmpty(webUrl))
                return null;
            // Disposing the response right after decoding is possible because the body is first
            // copied into memory; an error status makes GetWebResponse throw, so a failed request
            // surfaces as an exception rather than null.
            using (var wr = GetWebResponse(webUrl))
            {
                var bitmap = GetImageFromWebResponse(wr);
                return bitmap;
            }
        }

        public abstract TileCacheInfo GetTileCacheInfo();
        protected abstract string GetTileImageUrl(int level, int row, int column);

        public virtual bool TestTileImage(int level, int row, int column)
        {
            return true;
        }

        /// <summary>
        /// The body is buffered 4096 bytes at a time into a MemoryStream that stays open, since a
        /// Bitmap built from a stream keeps using it for its lifetime. Null comes back only when
        /// the response has no stream; bytes that are not an image make the Bitmap constructor
        /// throw.
        /// </summary>
        protected virtual Bitmap GetImageFromWebResponse(WebResponse response)
        {
            MemoryStream memStream = new MemoryStream();
            byte[] buffer = new byte[4096];
            using (Stream stream = response.GetResponseStream())
            {
                if (stream != null)
                {
                    int count;
                    while ((count = stream.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        memStream.Write(buffer, 0, count);
                    }
                    memStream.Position = 0;
                    Bitmap returnBitmap = new Bitmap(memStream);
                    return returnBitmap;
                }
            }

            return null;
        }

        protected virtual HttpWebResponse GetWebResponse(string webUrl)
        {
            HttpWebRequest webRequest = (HttpWebRequest)WebRequest.Create(webUrl);
            // Both the request and any configured proxy authenticate as the signed-in Windows
            // user.
            webRequest.Credentials = CredentialCache.DefaultCredentials;
            if (webRequest.Proxy != null)
            {
                webRequest.Proxy.Credentials = CredentialCache.DefaultCredentials;
            }
            HttpWebResponse httpWebResponse = (HttpWebResponse) webRequest.GetResponse();
            return httpWebResponse;
        }
    }

    public class DigitalGlobeTileCacheServiceProxy : TileCacheServiceProxy
    {
        private const string GetTileRequest = @"&SERVICE=WMTS&VERSION=1.0.0&STYLE=&REQUEST=GetTile&LAYER=DigitalGlobe:ImageryTileService&FORMAT=image/jpeg&TileMatrixSet=EPSG:3857&featureProfile=Consumer_Profile";
        private const string TileMatrixSet = "EPSG:3857";
        private static readonly SpatialReference SpatialReference = new SpatialReference(3857);

        /// <summary>
        /// Keys 0 to 20 match the level loop in GetTileCacheInfo, and each value is half the one
        /// before it. A key outside that range throws KeyNotFoundException.
        /// </summary>
        private readonly Dictionary<int, double> _scaleMap = new Dictionary<int, double>();

        public DigitalGlobeTileCacheServiceProxy(string tileCacheServiceBaseUrl) : base(tileCacheServiceBaseUrl)
        {
            _scaleMap.Add(0, 5.590822639508929E8);
            _scaleMap.Add(1, 2.7954113197544646E8);
            _scaleMap.Add(2, 1.3977056598772323E8);
            _scaleMap.Add(3, 6.988528299386162E7);
            _scaleMap.Add(4, 3.494264149693081E7);
            _scaleMap.Add(5, 1.7471320748465404E7);
            _scaleMap.Add(6, 8.735660374232702E6);
            _scaleMap.Add(7, 4.367830187116351E6);
            _scaleMap.Add(8, 2.1839150935581755E6);
            _scaleMap.Add(9, 1.0919575467790877E6);
            _scaleMap.Add(10, 545978.7733895439);
            _scaleMap.Add(11, 272989.38669477194);
            _scaleMap.Add(12, 136494.69334738597);
            _scaleMap.Add(13, 68247.34667369298);
            _scaleMap.Add(14, 34123.67333684649);
            _scaleMap.Add(15, 17061.836668423246);
            _scaleMap.Add(16, 8530.918334211623);
            _scaleMap.Add(17, 4265.4591671058115);
            _scaleMap.Add(18, 2132.7295835529058);
            _scaleMap.Add(19, 1066.3647917764529);
            _scaleMap.Add(20, 533.1823958882264);
        }

        public override bool AllowParallel
        {
            get
            {
                return false;
            }
        }

        public override string ConfigXml
        {
            get
            {
                return Properties.Resources.conf_dg;
            }
        }

        public override TileCacheInfo GetTileCacheInfo()
        {

            TileCacheInfo fInfo = new TileCacheInfo();

            TileInfo tileInfo = new TileInfo
            {
                Rows = 256,
                Cols = 256
            };

            for (int level = 0; level <= 20; level++)
            {
                // The factor is the same for every level, so all levels divide their table value
                // by one number; the spatial reference uses the same code as the TileMatrixSet in
                // tile URLs.
                double resolution = ESRI.ArcGIS.Client.Geometry.Geometry.GetScale(1, SpatialReference, 90.71446714322);
                double scale = _scaleMap[level]/resolution;
                // Each level gets its raw table value and that value divided by the factor.
                tileInfo.Lods.Add(new LevelOfDetail(level, _scaleMap[level], scale));
            }
            fInfo.TileInfo = tileInfo;

            return fInfo;
        }

        protected override string GetTileImageUrl(int level, int row, int column)
        {
            // Level 3, row 5, column 7 gives "&TileRow=5&TileCol=7&TileMatrix=EPSG:3857:3", placed
            // after the base URL and the fixed parameters; since both parts start with '&', the
            // base URL is expected to already carry a query string.
            string tileGeneralRequest = string.Format("&TileRow={0}&TileCol={1}&TileMatrix={2}:{3}", row, column, TileMatrixSet, level);
            string webUrl = string.Format("{0}{1}{2}", TileCacheServiceBaseUrl, GetTileRequest, tileGeneralRequest);
            return webUrl;
        }
    }
}
