using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Mobile.CatalogServices;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Properties;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
    /// <summary>
    /// The abstract base class for a <c>TileMapLayer</c>.
    /// </summary>
    /// <remarks>
    /// A <c>TileMapLayer</c> is an abstract base class and the parent of a
    /// <c>TileCacheMapLayer</c> and a <c>TileServiceMapLayer</c> . A <c>TileMapLayer</c>
    /// is a layered colleciton of image data.
    /// </remarks>
    /// <seealso cref="T:ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.MapServices.TileServiceMapLayer">TileServiceMapLayer</seealso>
    /// <seealso cref="T:ESRI.ArcGIS.Mobile.DataProducts.RasterData.TileCacheMapLayer">TileCacheMapLayer</seealso>
    /// <since>9.3.1</since>
    public abstract class TileMapLayer : MapLayer
    {
        /// <summary>
        /// Counts retrieval errors; only ResumeOnError resets it.
        /// </summary>
        private int _errorcount;

        /// <summary>
        /// Instantiates a new <paramref name="TileMapLayer"/>.
        /// </summary>
        /// <param name="tileEngine">A <see cref="TileEngine"/>.</param>
        internal TileMapLayer(TileEngine tileEngine)
        {
            // -1 marks both render scales as unset, which InScaleRange treats as unbounded.
            _maximumRenderScale = -1;
            MinimumRenderScale = -1;

            // The engine reports open, close and request errors only through these callbacks, so
            // they are wired before anything can open it.
            TileEngine = tileEngine;
            TileEngine.OpenedCallBack = OnTileEngineOpened;
            TileEngine.TileRequestErrorCallBack = OnRequestError;
            TileEngine.ClosedCallBack = OnTileEngineClosed;
        }

        /// <summary>
        /// Initialization comes before TileCacheOpened, so handlers already see the spatial
        /// reference and extents.
        /// </summary>
        private void OnTileEngineOpened()
        {
            DelayedInitialize();

            if (TileCacheOpened != null)
                TileCacheOpened(this, EventArgs.Empty);
        }

        private void OnTileEngineClosed()
        {
            // Clearing the spatial reference makes the base OnDraw return false until the engine
            // opens again.
            SpatialReference = null;

            if (TileCacheClosed != null)
                TileCacheClosed(this, EventArgs.Empty);
        }

        private void OnRequestError(TileMapLayerErrorEventArgs e)
        {
            // Only failed tile requests are counted, and the fourth one (count above 3) hides the
            // layer. Every error, counted or not, is still forwarded to TileRequestError.
            if (e.ExceptionType == ExceptionType.Request)
            {
                _errorcount++;
                if (_errorcount > 3)
                {
                    Visible = false;
                }
            }
            if (TileRequestError != null)
            {
                TileRequestError(this, e);
            }
        }

        #region live drawing

        private void OnLayersDrawingCompleted(object sender, EventArgs e)
        {
            RaiseDataSynchronizationFinished();
        }

        private void OnLayersDrawingStarted(object sender, EventArgs e)
        {
            RaiseDataSynchronizationStarted();
        }

        #endregion

        private void DelayedInitialize()
        {
            SpatialReference = TileEngine.SpatialReference;

            if (Map == null)
                return;

            // Only a map with no extent yet is initialized from this layer; an existing view is
            // kept.
            if (Map.Extent.IsEmpty)
            {
                Map.FullExtent = FullExtent;
                Map.Extent = InitialExtent;
            }

            // Removed again in OnMapChanging when the layer leaves the map.
            Map.LayersDrawingStarted -= OnLayersDrawingStarted;
            Map.LayersDrawingCompleted -= OnLayersDrawingCompleted;
            Map.LayersDrawingStarted += OnLayersDrawingStarted;
            Map.LayersDrawingCompleted += OnLayersDrawingCompleted;

            // Reports the whole visible extent as changed, so the map redraws with the new data.
            OnDataChanged(new DataChangedEventArgs(Map.RotatedExtent));
        }

        private void DrawImage(Envelope fullrasterExtent, MapSurface mapSurface, Bitmap image)
        {
            // determine the src rect in client coords
            double cellSizeX = Convert.ToDouble(image.Width) / fullrasterExtent.Width;
            double cellSizeY = Convert.ToDouble(image.Height) / fullrasterExtent.Height;

            Envelope extent = Map.RotatedExtent;

            Rectangle src = new Rectangle();
            src.X = Convert.ToInt32(Math.Floor((extent.XMin - fullrasterExtent.XMin) * cellSizeX));
            // Y is measured down from YMax because bitmap rows grow downward while map Y grows
            // upward.
            src.Y = Convert.ToInt32(Math.Floor((fullrasterExtent.YMax - extent.YMax) * cellSizeY));

            // Ceiling, with Floor on the origin, so edge pixels only partly in view are still
            // included. The rectangle is then clipped to the bitmap bounds.
            src.Width = Convert.ToInt32(Math.Ceiling(extent.Width * cellSizeX));
            src.Height = Convert.ToInt32(Math.Ceiling(extent.Height * cellSizeY));

            src.Intersect(new Rectangle(0, 0, image.Width, image.Height));

            //  determine the destination rect in client coords
            Rectangle dest = mapSurface.Map.ToClient(fullrasterExtent);
            dest.Intersect(mapSurface.ClientRectangle);

            //use a temp bitmap .. since we only need to draw portions of the off-screen
            //image (updated regions), and we don't want to do this using the client screen.
            using (Bitmap bmp = new Bitmap(mapSurface.ClientRectangle.Right, mapSurface.ClientRectangle.Bottom))
            {
                using (Graphics g = Graphics.FromImage(bmp))
                {
                    g.DrawImage(image, dest, src, GraphicsUnit.Pixel);
                }

                // Only the first two redraw rectangles are copied, and empty ones are skipped.
                Rectangle[] redraw = mapSurface.Map.GetRedrawRectangles();
                if (redraw.Length > 0 && !redraw[0].IsEmpty)
                {
                    mapSurface.Graphics.DrawImage(bmp, redraw[0], redraw[0], GraphicsUnit.Pixel);
                }

                if (redraw.Length > 1 && !redraw[1].IsEmpty)
                {
                    mapSurface.Graphics.DrawImage(bmp, redraw[1], redraw[1], GraphicsUnit.Pixel);
                }
            }
        }

        #region Public API

        /// <summary>
        /// Gets or sets the minimum scale at which to draw this <c>TileMapLayer</c>.
        /// </summary>
        /// <remarks>
        /// In general, images rasters are available for <c>MinimumRenderScale</c> ,
        /// which would include all levels of the
        /// tile pyramid. In the WPF desktop world, MinimumRenderScale is always available
        /// because you can nominally display the entire map. For example, street level
        /// images are not visible at if you are level of detail showing the entire world.
        /// Using <c>MinimumRenderScale</c> ensures that the street level imagery is not feteched
        /// and drawn for scalesothan the one specified for this layer.
        /// </remarks>
        public double MinimumRenderScale { get; set; }

        private double _maximumRenderScale = -1;

        /// <summary>
        /// Gets or sets the maximum scale at which to draw this <c>TileMapLayer</c>.
        /// </summary>
        /// <remarks>
        /// <c>MinimumRenderScale</c> is most usefull when working on devices with low resolutions.
        /// In some cases, devices in design-time mode on a desktop can have a very high resolution,
        /// and devices running Windows Mobile or a similar limited resolution environment may
        /// be unable to display the highest resolution map possible from a tile service.
        /// It is important to ensure that you use a <c>MaximumRenderScale</c> on the lowest resolution
        /// possible in any configuration.
        /// </remarks>
        public double MaximumRenderScale
        {
            get { return _maximumRenderScale; }
            set
            {
                // Any assignment marks the value as user-set; this class never clears the flag.
                MaximumRenderScaleUserOverride = true;
                _maximumRenderScale = value;
            }
        }

        /// <summary>
        /// Gets or sets the the default value calculation of the <c>MaximumRenderScale</c> has been
        /// overriden by a user calculation. If you set <c>MaximumRenderScale</c> ,
        /// this property
        /// value becomes <c>true</c> .
        /// </summary>
        public bool MaximumRenderScaleUserOverride { get; private set; }

        /// <summary>
        /// Gets the <c>TileCacheInfo</c> in force for this layer.
        /// </summary>
        public TileCacheInfo TileCacheInfo
        {
            get { return TileEngine.TileCacheInfo; }
        }

        /// <summary>
        /// Gets the full extent attribute for the <c>TileMapLayer</c> .
        /// </summary>
        /// <remarks>
        /// The full extent contains the minimum X and Y and maximum X and Y
        /// values reported for any record contained in this layer, and is
        /// used to define the full extent of this <c>TileMapLayer</c> .
        /// </remarks>
        public override Envelope FullExtent
        {
            get
            {
                return TileEngine.FullExtent;
            }
        }

        /// <summary>
        /// Gets the initial extent for the <c>TileMapLayer</c> .
        /// </summary>
        public override Envelope InitialExtent
        {
            get
            {
                return TileEngine.InitialExtent;
            }
        }

        /// <summary>
        /// Determines whether the specified scale is in range for this <c>TileMapLayer</c> .
        /// </summary>
        /// <param name="scale">Scale to be in range for this <c>TileMapLayer</c> .</param>
        /// <returns></returns>
        public override bool InScaleRange(double scale)
        {
            // Unset
            if (MinimumRenderScale == -1 && MaximumRenderScale == -1)
                return true;

            if (MinimumRenderScale == -1 && MaximumRenderScale != -1)
            {
                if (scale >= MaximumRenderScale)
                    return true;
                else
                    return false;
            }

            if (MinimumRenderScale != -1 && MaximumRenderScale == -1)
            {
                if (scale <= MinimumRenderScale)
                    return true;
                else
                    return false;
            }

            if (scale <= MinimumRenderScale && scale >= MaximumRenderScale)
                return true;

            return false;
        }

        /// <summary>
        /// Opens the tile engine.
        /// </summary>
        public void Open()
        {
            // Opening an engine that is already open is skipped.
            if (!TileEngine.IsOpen)
                TileEngine.Open();
        }

        /// <summary>
        /// Closes the tile engine.
        /// </summary>
        public void Close()
        {
            // Closing an engine that is already closed is skipped.
            if (TileEngine.IsOpen)
                TileEngine.Close();
        }

        #endregion

        #region private

        internal TileEngine TileEngine { get; private set; }

        /// <summary>
        /// Occurs when a tile cache becomes available to the <paramref name="TileMapLayer"/> .
        /// </summary>
        /// <remarks>
        /// There are many reasons why tiles might not ben immediately available. When they become available
        /// a <paramref name="TileCacheOpened"/> occurs.
        /// </remarks>
        public event EventHandler<EventArgs> TileCacheOpened;

        /// <summary>
        /// Occurs when the tile cache for the <paramref name="TileMapLayer"/> is closed.
        /// </summary>
        /// <remarks>
        /// If the web service becomes unavailable, for example, the <paramref name="TileCacheClosed"/> event occurs.
        /// </remarks>
        public event EventHandler<EventArgs> TileCacheClosed;

        /// <summary>
        /// Occurs when a <paramref name="TileMapLayer"/> fails to fetch a tile, or other similar error.
        /// </summary>
        /// <remarks>
        /// Tile cache layers are deriviably incomplete because they rely on a remote service and
        /// unreliable communication network. Errors occur frequently. Hooking the <c>TileRequestError</c> event
        /// allows an application to obtain notification of when the layer has data retrieval issues
        /// and takes an application specific action, if any, to cure the issue.
        /// </remarks>
        public event EventHandler<TileMapLayerErrorEventArgs> TileRequestError;

        /// <summary>
        /// A method that may be invoked when an error occurs and the <paramref name="TileMapLayer"/>
        /// enters a suspended state.
        /// </summary>
        /// <remarks>
        /// Invoking <c>ResumeOnError</c> should specifically look at the cause of the errors and perform any
        /// nececessary actions to cure the situation, such as possibly reloading the cache data.
        /// When the layer is properly prepared to again resume it re-enters an open state.
        /// </remarks>
        public virtual void ResumeOnError()
        {
            // The count is reset before reopening, so the layer again tolerates three retrieval
            // errors before hiding.
            _errorcount = 0;
            if (!TileEngine.IsOpen)
                TileEngine.Open();
        }

        protected override void OnMapChanging(IMap newMap)
        {
            // The base call closes the native handle and creates a new one when a map is given.
            // Map still refers to the old map here, so the unsubscribe below hits the map being
            // left.
            base.OnMapChanging(newMap);

            if (Map != null)
            {
                Map.LayersDrawingStarted -= OnLayersDrawingStarted;
                Map.LayersDrawingCompleted -= OnLayersDrawingCompleted;
            }
        }

        #region Drawing

        /// <summary>
        /// Draws to the map surface.
        /// </summary>
        /// <param name="mapSurface">A map surface.</param>
        protected override void Draw(MapSurface mapSurface)
        {
            // Map.Scale is read here, so a map must be attached. OnDraw checks this before calling
            // Draw.
            if (!TileEngine.IsOpen || !InScaleRange(Map.Scale) || !Visible)
                return;

            //this tile requires the current viewable area in map space
            MapTiles tiles = TileEngine.GetMapTiles(mapSurface);
            if (tiles.Indexes.Count <= 0)
                return;

            // Rows is used as the tile height in pixels and Cols as the tile width.
            int tileHeight = TileEngine.TileCacheInfo.TileInfo.Rows;
            int tileWidth = TileEngine.TileCacheInfo.TileInfo.Cols;

            // At least 1, so the mosaic bitmap is never given a zero width or height, which Bitmap
            // rejects.
            int columnCount = Math.Max(tiles.ColumnCount, 1);
            int rowCount = Math.Max(tiles.RowCount, 1);

            // An OutOfMemoryException raised while building or drawing the mosaic drops this draw
            // without being rethrown.
            try
            {
                //  create a bitmap object as wide/high as the required tiles
                using (Bitmap b = new Bitmap(tileWidth * columnCount, tileHeight * rowCount))
                {
                    Envelope raster = new Envelope();

                    using (Graphics g = Graphics.FromImage(b))
                    {
                        for (int i = 0; i < tiles.Indexes.Count; i++)
                        {

                            // The engine can close while tiles are being composed. The draw is
                            // then abandoned before anything reaches the surface.
                            if (!TileEngine.IsOpen)
                                return;
                            
                            TileIndex ndx = tiles.Indexes[i];

                            // The union takes every index, including tiles with no bytes, so the
                            // mosaic's extent always matches the full grid of cells.
                            raster.Union(ndx.Extent);

                            // Tiles may hold fewer entries than Indexes. A missing, null or empty
                            // entry leaves that cell blank.
                            if (i < tiles.Tiles.Count)
                            {
                                byte[] curb = tiles.Tiles[i];
                                if (curb != null && curb.Length > 0)
                                {
                                    // The stream stays open for the whole life of the Bitmap built
                                    // from it, because GDI+ reads from the stream lazily. Both are
                                    // disposed together.
                                    using (MemoryStream ms = new MemoryStream(curb, 0, curb.Length, false, true))
                                    {
                                        using (Bitmap tile = new Bitmap(ms))
                                        {
                                            // Offset within the mosaic. For example, column 12
                                            // with FirstColumn 10 and 256 px tiles gives x = 512.
                                            int x = (ndx.Column - tiles.FirstColumn) * tileWidth;
                                            int y = (ndx.Row - tiles.FirstRow) * tileHeight;
                                            g.DrawImage(tile, //bitmap
                                                new Rectangle(x, y, tileWidth, tileHeight), //dest
                                                new Rectangle(0, 0, tileWidth, tileHeight), //src 
                                                GraphicsUnit.Pixel);
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // Called after the Graphics is disposed, so all tile draws are flushed into b
                    // first.
                    DrawImage(raster, mapSurface, b);
                }

            }
            catch (OutOfMemoryException)
            {

            }

        }
        #endregion

        /// <summary>
        /// This method is protected and called by a <c>Dispose</c> call.
        /// </summary>
        /// <param name="disposing">
        /// <c>False</c> when being called via the finalizer.
        /// <c>True</c> when being called via a direct call on the object.
        /// </param>
        protected override void Dispose(bool disposing)
        {
            // The try/finally ensures the base Dispose still closes the native handle if
            // TileEngine.Close throws. Clearing Map first unhooks the map events through
            // OnMapChanging.
            try
            {
                if (disposing)
                {
                    Map = null;
                }

                TileEngine.Close();
            }
            finally
            {
                base.Dispose(disposing);
            }
        }
        #endregion
    }
}
