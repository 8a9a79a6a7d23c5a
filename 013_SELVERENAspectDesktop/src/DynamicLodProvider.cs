using System;
using System.Linq;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Geometry;
using System.Threading;
using System.Net;

namespace SELVEREN.Aspect.Desktop
{
    /// <summary>
    ///     Provides an external lod that can be dynamically trimmed to prevent unrendered tiling.
    /// </summary>
    /// <seealso cref="System.IDisposable" />
    public class DynamicLodProvider : IDisposable
    {
        #region Constants and Fields

        /// <summary>
        ///     The minimum values in each direction.
        /// </summary>
        private const int MapXMin = -20037508;

        /// <summary>
        ///     The minimum values in each direction.
        /// </summary>
        private const int MapYMin = -20037508;

        /// <summary>
        ///     The maximum values in each direction.
        /// </summary>
        private const int MapXMax = 20037508;

        /// <summary>
        ///     The maximum values in each direction.
        /// </summary>
        private const int MapYMax = 20037508;

        /// <summary>
        ///     The vanilla lods of the backing layer.
        /// </summary>
        private Lod[] _baseLods;

        /// <summary>
        ///     The backing layer.
        /// </summary>
        private TiledLayer _layer;

        /// <summary>
        /// The map the layer is currently hosted on.
        /// </summary>
        private Map _map;

        /// <summary>
        ///     The staged entry to be handled.
        /// </summary>
        private StagedEntry _stagedEntry;

        /// <summary>
        ///     The worker thread.
        /// </summary>
        private Thread _workerThread;

        #endregion

        #region Constructors

        /// <summary>
        ///     Initializes a new instance of the <see cref="DynamicLodProvider" /> class.
        /// </summary>
        /// <param name="layer">The layer.</param>
        /// <param name="map">The map the layer is currently hosted on.</param>
        public DynamicLodProvider(TiledLayer layer, Map map)
        {
            // Set local values
            _layer = layer;
            // _baseLods holds the untrimmed array, so SetMaxLod can regrow the layer's lods from
            // it after an earlier trim; the layer's own array is replaced on each trim.
            _baseLods = _layer.TileInfo.Lods;
            _map = map;

            // Boot up the worker thread to prevent hanging on the UI
            _workerThread = new Thread(Worker);
            // A background thread does not keep the process alive, which matters because Worker
            // loops forever and only stops through Dispose.
            _workerThread.IsBackground = true;

            // Start the asynchronous worker
            _workerThread.Start();
        }

        #endregion

        #region Implemented Interfaces

        #region IDisposable

        /// <summary>
        ///     Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            // Abort the thread
            _workerThread.Abort();
        }

        #endregion

        #endregion

        #region Public Methods and Operators

        public void Update(Envelope extent, double resolution)
        {
            // Requests are staged only for a visible layer whose extent is narrower than one world
            // width; a whole-world view has no single centre tile worth probing.
            if (_layer.Visible && extent.Width < SpatialReference.WorldWidth(extent.SpatialReference))
            {
                Stage(extent, resolution);
            }
        }

        #endregion

        #region Methods

        /// <summary>
        ///     Determines the lod corresponding to the current resolution.
        /// </summary>
        /// <param name="resolution">The resolution.</param>
        /// <returns>The corresponding lod.</returns>
        private int GetCurrentLod(double resolution)
        {
            // The lod whose resolution is nearest wins, e.g. resolutions 10, 5 and 2.5 with 4 give
            // index 1. With an empty lod array First throws.
            return _baseLods
                .Select((item, index) => new Tuple<int, double>(index, Math.Abs(resolution - item.Resolution)))
                .OrderBy(n => n.Item2)
                .Select(n => n.Item1)
                .First();
        }

        /// <summary>
        ///     Sets the maximum lod by trimming the lod array.
        /// </summary>
        /// <param name="lod">The lod.</param>
        private void SetMaxLod(int lod)
        {
            if (_layer.TileInfo.Lods.Length != lod + 1)
            {
                // Trimming to lod + 1 entries makes index lod the deepest level, e.g. lod 3 keeps
                // levels 0 to 3. The length check skips reassigning an array that already matches.
                _layer.TileInfo.Lods = _baseLods.Take(lod + 1).ToArray();
            }
        }

        /// <summary>
        ///     Stages the specified entry.
        /// </summary>
        /// <param name="extent">The extent.</param>
        /// <param name="resolution">The resolution.</param>
        private void Stage(Envelope extent, double resolution)
        {
            // Only the latest request is kept: a newer call overwrites an entry the worker has not
            // taken yet, so quick pans collapse into one check.
            _stagedEntry = new StagedEntry(extent, resolution);
        }

        /// <summary>
        /// Tests whether or not the specifield level of detail contains a tile or a modified tile that is missing.
        /// </summary>
        /// <param name="extent">The envelope.</param>
        /// <param name="lod">The lod.</param>
        /// <returns>True if there is a tile.</returns>
        private bool TestLod(Envelope extent, int lod)
        {
            // Skip any lods which exceeds the maps constrained extent by checking to see if the envelope exceeds outside of the bounds
            if (extent.XMin < MapXMin || extent.YMin < MapYMin || extent.XMax > MapXMax || extent.YMax > MapYMax)
            {
                // Extents outside the projected bounds count as having tiles, so they never cause
                // a trim.
                return true;
            }

            if (_layer is ArcGISTiledMapServiceLayer)
            {
                ArcGISTiledMapServiceLayer arcGisLayer = _layer as ArcGISTiledMapServiceLayer;
                return TestLodGeneric(
                    arcGisLayer,
                    extent,
                    lod,
                    (layer, row, col, level) => arcGisLayer.GetTileUrl(level, row, col) + "?f=image",
                    (HttpWebResponse response) => !(response.Headers.AllKeys.Contains("Content-Location") && response.Headers["Content-Location"].Contains("Missing_Tile")));
            }

            if (_layer is ESRI.ArcGIS.Client.Bing.TileLayer)
            {
                ESRI.ArcGIS.Client.Bing.TileLayer bingLayer = _layer as ESRI.ArcGIS.Client.Bing.TileLayer;
                return TestLodGeneric(
                    bingLayer,
                    extent,
                    lod,
                    (layer, row, col, level) => bingLayer.GetTileUrl(level, row, col),
                    (HttpWebResponse response) => !(response.Headers.AllKeys.Contains("X-VE-Tile-Info") && response.Headers["X-VE-Tile-Info"].Contains("no-tile")));
            }

            // Default to true which will not adjust the max lod
            return true;
        }

        /// <summary>
        ///     Tests the lod.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="layer">The layer.</param>
        /// <param name="extent">The extent.</param>
        /// <param name="lod">The lod.</param>
        /// <param name="getUrlFunc">The get URL function.</param>
        /// <param name="tileValidPredicate">The tile valid predicate.</param>
        /// <returns>True if there is a tile or a custom tile that can be rendered.</returns>
        private bool TestLodGeneric<T>(T layer, Envelope extent, int lod, Func<T, int, int, int, string> getUrlFunc, Predicate<HttpWebResponse> tileValidPredicate) where T : TiledLayer
        {
            // Get the lods indexed at the levels
            Lod lodInfo = _baseLods[lod];

            // Determine the center of the envelope
            MapPoint extentCenter = new MapPoint(extent.XMin + (extent.Width / 2), extent.YMin + (extent.Height / 2));

            // Retrieve the tile information
            Tuple<int, int> tileInfo = GetTileFromPoint(extentCenter, lodInfo.Resolution, _layer.TileInfo.Width, _layer.TileInfo.Height, _layer.TileInfo.Origin);

            // Retrieve the tile from the lod based on the center of the envelope
            string tileUrl = getUrlFunc(layer, tileInfo.Item2, tileInfo.Item1, lod);
            // Only the single tile under the envelope centre is probed, so one request stands for
            // the whole view at this lod.
            return TestTile(tileUrl, tileValidPredicate);
        }

        /// <summary>
        /// Tests the specified URL with a tile validity predicate.
        /// </summary>
        /// <param name="url">The URL.</param>
        /// <param name="tileValidPredicate">The tile valid predicate.</param>
        /// <returns></returns>
        private bool TestTile(string url, Predicate<HttpWebResponse> tileValidPredicate)
        {
            // Make a web request with the tile url
            HttpWebRequest webReq = (HttpWebRequest)WebRequest.Create(url);

            // Patch the credentials to connect to remote tile servers
            webReq.Credentials = CredentialCache.DefaultCredentials;
            if (webReq.Proxy != null)
            {
                // Requests go out with the signed-in user's credentials, and the proxy gets them
                // too where one is configured.
                webReq.Proxy.Credentials = CredentialCache.DefaultCredentials;
            }

            // Check to see if the tile is valid
            try
            {
                using (HttpWebResponse response = (HttpWebResponse)webReq.GetResponse())
                {
                    // GetResponse throws on HTTP errors or network failure; such a failure is
                    // treated as a hit below so the max lod is not adjusted.
                    var isTileValid = tileValidPredicate(response);
                    return isTileValid;
                }
            }
            catch (WebException)
            {
                return true;
            }
        }

        /// <summary>
        ///     The worker method.
        /// </summary>
        private void Worker()
        {
            while (true)
            {
                // If there is no entry do not handle it.
                if (_stagedEntry == null)
                {
                    // Take a nap
                    Thread.Sleep(50);
                    continue;
                }

                // Take the entry and release it
                Envelope envelope = _stagedEntry.Extent;
                double resolution = _stagedEntry.Resolution;
                // Clearing after reading lets a request staged during the check be picked up next
                // loop; one staged between the reads and this line is lost.
                _stagedEntry = null;

                // Store the result of the current lod
                int currentLod = GetCurrentLod(resolution);

                // A hit at the current level means deeper levels may also exist, so the trim is
                // pushed outward; a miss means it must be pulled back.
                if (TestLod(envelope, currentLod))
                {
                    // Test the bigger lods and expand the tiling scope as long as lods still exist
                    for (int i = currentLod + 1; i < _baseLods.Length; i++)
                    {
                        if (TestLod(envelope, i))
                        {
                            // Each hit raises the cap one level at once, so the map gets deeper
                            // tiles while probing continues.
                            SetMaxLod(i);
                        }
                        else
                        {
                            // The first deeper level with no tile stops the search, leaving the
                            // cap at the last level that answered.
                            break;
                        }
                    }
                }
                else
                {
                    // Lower the max lod until we get a hit
                    var i = Math.Max(currentLod - 1, 0);
                    // The loop stops at 1; level 0 is the floor and is kept whether or not it has
                    // a tile, since an empty lod array cannot render.
                    for (; i > 0; i--)
                    {
                        if (TestLod(envelope, i))
                        {
                            break;
                        }
                    }

                    SetMaxLod(i);
                }
            }

            // ReSharper disable once FunctionNeverReturns
        }

        #endregion

        #region Class TileSpan

        /// <summary>
        ///     Stores a tile span of a rectangular boundary.
        /// </summary>
        public class TileSpan
        {
            #region Constructors

            /// <summary>
            ///     Initializes a new instance of the <see cref="TileSpan" /> class.
            /// </summary>
            /// <param name="rowStart">The row start.</param>
            /// <param name="rowEnd">The row end.</param>
            /// <param name="columnStart">The column start.</param>
            /// <param name="columnEnd">The column end.</param>
            public TileSpan(int rowStart, int rowEnd, int columnStart, int columnEnd)
            {
                ColumnEnd = columnEnd;
                ColumnStart = columnStart;
                RowEnd = rowEnd;
                RowStart = rowStart;
            }

            #endregion

            #region Public Properties

            /// <summary>
            ///     Gets or sets the column end.
            /// </summary>
            /// <value>
            ///     The column end.
            /// </value>
            public int ColumnEnd { get; set; }

            /// <summary>
            ///     Gets or sets the column start.
            /// </summary>
            /// <value>
            ///     The column start.
            /// </value>
            public int ColumnStart { get; set; }

            /// <summary>
            ///     Gets or sets the row end.
            /// </summary>
            /// <value>
            ///     The row end.
            /// </value>
            public int RowEnd { get; set; }

            /// <summary>
            ///     Gets or sets the row start.
            /// </summary>
            /// <value>
            ///     The row start.
            /// </value>
            public int RowStart { get; set; }

            #endregion
        }

        #endregion

        #region Class StagedEntry

        /// <summary>
        ///     Stores a staged request.
        /// </summary>
        private class StagedEntry
        {
            #region Constructors

            /// <summary>
            ///     Initializes a new instance of the <see cref="StagedEntry" /> class.
            /// </summary>
            /// <param name="extent">The extent.</param>
            /// <param name="resolution">The resolution.</param>
            public StagedEntry(Envelope extent, double resolution)
            {
                Extent = extent;
                Resolution = resolution;
            }

            #endregion

            #region Public Properties

            /// <summary>
            ///     Gets or sets the extent.
            /// </summary>
            /// <value>
            ///     The extent.
            /// </value>
            public Envelope Extent { get; set; }

            /// <summary>
            ///     Gets or sets the resolution.
            /// </summary>
            /// <value>
            ///     The resolution.
            /// </value>
            public double Resolution { get; set; }

            #endregion
        }

        #endregion

        /// <summary>
        /// Gets the tilespan from the envelope.
        /// </summary>
        /// <param name="envelope">The envelope.</param>
        /// <param name="resolution">The resolution.</param>
        /// <param name="tileWidth">Width of the tile.</param>
        /// <param name="tileHeight">Height of the tile.</param>
        /// <param name="tileOrigin">The tile origin.</param>
        /// <returns>The desired tilespan.</returns>
        public static TileSpan GetTilespanFromEnvelope(Envelope envelope, double resolution, double tileWidth, double tileHeight, MapPoint tileOrigin)
        {
            // Calcuate the start, end tiles to be fetched
            double startColumn = (envelope.XMin - tileOrigin.X) / (tileWidth * resolution);
            // Start is measured from the tile origin in tile-sized units, e.g. XMin 512, origin 0,
            // 256px tiles at resolution 1 give column 2.0.
            double endColumn = startColumn + (envelope.Width / (tileWidth * resolution));

            // Rows count downward from the origin, so the top edge YMax gives the first row.
            double startRow = (tileOrigin.Y - envelope.YMax) / (tileHeight * resolution);
            double endRow = startRow + (envelope.Height / (tileHeight * resolution));

            // Round down to the floor
            return new TileSpan((int)Math.Floor(startRow), (int)Math.Floor(endRow), (int)Math.Floor(startColumn), (int)Math.Floor(endColumn));
        }

        /// <summary>
        /// Gets the tile from a point.
        /// </summary>
        /// <param name="point">The point.</param>
        /// <param name="resolution">The resolution.</param>
        /// <param name="tileWidth">Width of the tile.</param>
        /// <param name="tileHeight">Height of the tile.</param>
        /// <param name="tileOrigin">The tile origin.</param>
        /// <returns>The tile which corresponds to the point.</returns>
        public static Tuple<int, int> GetTileFromPoint(MapPoint point, double resolution, double tileWidth, double tileHeight, MapPoint tileOrigin)
        {
            // Returns (column, row). The int cast truncates toward zero, so it matches floor only
            // for points right of and below the origin.
            return new Tuple<int, int>((int)((point.X - tileOrigin.X) / (tileWidth * resolution)), (int)((tileOrigin.Y - point.Y) / (tileHeight * resolution)));
        }
    }
}
