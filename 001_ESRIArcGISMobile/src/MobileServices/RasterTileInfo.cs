using System;
using ESRI.ArcGIS.Mobile.Geometries;
using System.Drawing;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// Contains the information defining a raster cache tile
    /// </summary>
    [Obsolete]
    sealed class RasterTileInfo : EventArgs, IDisposable
    {
        #region private fields
        /// <summary>
        /// The layer is kept so DeleteTile can remove tiles through its handle and raise its
        /// deleted-tile notice.
        /// </summary>
        private RasterLayer m_layer;
        private Envelope m_extent;
        #endregion

        #region constructors

        /// <summary>
        /// Create a RasterTileInfo object
        /// </summary>
        /// <param name="layer"></param>
        /// <param name="extent"></param>
        /// <param name="width"></param>
        /// <param name="height"></param>
        internal RasterTileInfo(RasterLayer layer, Envelope extent, int width, int height)
        {
            m_layer = layer;
            var size = new Size(width, height);
            // This object owns the native handle and frees it in Dispose. The handle is zero if
            // creation failed, which makes IsValid false.
            m_nativeHandle = NativeMethods.RasterLayer_CreateRasterTileInfo(layer.NativeHandle, extent, ref size);
        }

        /// <summary>
        /// Create a RasterTileInfo object
        /// </summary>
        /// <param name="layer"></param>
        /// <param name="level"></param>
        internal RasterTileInfo(RasterLayer layer, int level)
        {
            m_layer = layer;
            m_nativeHandle = NativeMethods.RasterLayer_CreateFullsizeUpdateInfo(layer.NativeHandle, level);
        }

        /// <summary>
        /// Destrutor
        /// </summary>
        ~RasterTileInfo()
        {
            // The finalizer frees the native handle when Dispose was never called.
            this.Dispose();
        }

        #endregion

        #region IDisposable Members

        private IntPtr m_nativeHandle;
        private bool m_disposed = false;

        /// <summary>
        /// Implementation of the IDisposable interface
        /// </summary>
        public void Dispose()
        {
            // The flag makes the native delete run at most once, even with repeated Dispose calls.
            if (!m_disposed)
            {
                if (m_nativeHandle != IntPtr.Zero)
                    NativeMethods.RasterTileInfo_Delete(m_nativeHandle);

                // Zeroing the handle makes IsValid false, so later queries return minus one or
                // false.
                m_nativeHandle = IntPtr.Zero;
                m_disposed = true;
            }
            // After an explicit Dispose the finalizer has nothing left to do.
            GC.SuppressFinalize(this);
        }

        #endregion

        #region internal methods

        internal bool DeleteTile()
        {
            if (!IsValid)
                return false;

            bool retVal = NativeMethods.RasterLayer_RemoveRasterTiles(m_layer.NativeHandle, this.NativeHandle);

            // The layer is told of the deletion only when the native removal succeeds.
            if (retVal)
                m_layer.InvokeDeletedTile(this);

            return retVal;
        }

        #endregion

        #region internal properties

        internal IntPtr NativeHandle
        {
            get { return m_nativeHandle; }
        }

        /// <summary>
        /// Returns true if this is a valid instance, false if empty (incomplete)
        /// </summary>
        internal bool IsValid
        {
            get { return m_nativeHandle != IntPtr.Zero; }
        }

        /// <summary>
        /// Number of columns
        /// </summary>
        internal int XCount
        {
            // Returns minus one when the handle is zero, including after Dispose.
            get { return !IsValid ? -1 : NativeMethods.RasterTileInfo_GetTileXCount(m_nativeHandle); }
        }

        /// <summary>
        /// Number of rows
        /// </summary>
        internal int YCount
        {
            get { return !IsValid ? -1 : NativeMethods.RasterTileInfo_GetTileYCount(m_nativeHandle); }
        }

        /// <summary>
        /// Get a tile x origin
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        internal int TranslateX(int x)
        {
            return !IsValid ? -1 : NativeMethods.RasterTileInfo_TranslateXCoordinate(m_nativeHandle, x);
        }

        /// <summary>
        /// Get a tile y origin
        /// </summary>
        /// <param name="y"></param>
        /// <returns></returns>
        internal int TranslateY(int y)
        {
            return !IsValid ? -1 : NativeMethods.RasterTileInfo_TranslateYCoordinate(m_nativeHandle, y);
        }

        /// <summary>
        /// Query the tile extent, fill Envelope
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <param name="extent"></param>
        /// <param name="size"></param>
        /// <returns></returns>
        internal bool QueryExtent(int x, int y, Envelope extent, ref Size size)
        {
            if (!IsValid)
                return false;

            var pt = new Point(x, y);
            bool retVal;
            // The native call fills extent and may update size through the references.
            retVal = NativeMethods.RasterTileInfo_QueryTileExtent(m_nativeHandle, extent, ref size, ref pt);
            return retVal;
        }

        /// <summary>
        /// Tile extent, only available if source data has no projection defined (units are pixels)
        /// </summary>
        internal Envelope Extent
        {
            get
            {
                // The extent is computed once and cached.
                if (m_extent == null)
                {
                    m_extent = new Envelope();
                    Size sz = Size.Empty;
                    if (!QueryExtent(0, 0, m_extent, ref sz))
                        return m_extent = null; // invalid, not a projected dataset
                    // Tile (0,0)'s envelope is stretched across all tiles. With XMin 0, width 256
                    // and XCount 4, XMax becomes 1024. With YMax 0, height 256 and YCount 3, YMin
                    // becomes -768.
                    m_extent.XMax = m_extent.XMin + (m_extent.Width * XCount);
                    m_extent.YMin = m_extent.YMax - (m_extent.Height * YCount);
                }
                return m_extent;
            }
        }

        /// <summary>
        /// Level/scale of the cache data
        /// </summary>
        internal int Level
        {
            // Returns minus one when the handle is zero.
            get { return !IsValid ? -1 : NativeMethods.RasterTileInfo_GetLevel(m_nativeHandle); }
        }

        #endregion
    }
}
