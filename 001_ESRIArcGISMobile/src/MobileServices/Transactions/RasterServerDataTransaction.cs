/*
 * Stores one raster tile received from a server into a raster layer's native store. The
 * constructor records the tile's envelope, position (X, Y) and level. ExecuteOnWritingThread hands
 * the response bytes to a native call and returns the envelope only when that call succeeds.
 * Complete then turns that result into data-changed event arguments.
 */
using System;
using System.Drawing;
using ESRI.ArcGIS.Mobile.Geometries;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile.MobileServices.Transactions
{
    /// <summary>
    /// Provide a transaction for server raster data.
    /// </summary>
    [Obsolete]
    class RasterServerDataTransaction : ServerDataTransaction
    {
        public Envelope Envelope;
        public int X;
        public int Y;
        public int Level;

        internal RasterServerDataTransaction
          (RasterLayer layer, Envelope envelope, RequestResponse response,
          bool forceRefreshData, int x, int y, int level)
            : base(layer, response, forceRefreshData)
        {
            Envelope = envelope;
            X = x;
            Y = y;
            Level = level;
        }

        public RasterLayer Layer
        {
            get { return base.Layer as RasterLayer; }
        }

        protected override object ExecuteOnWritingThread()
        {
            // A missing native layer handle or a missing response ends the write early with null,
            // which Complete passes on unchanged instead of building event data.
            if (this.Layer.NativeHandle == IntPtr.Zero ||
              this.RequestResponse == null)
            {
                return null;
            }

            // The using block disposes the tile info wrapper whether the native call succeeds or
            // fails.
            using (RasterTileInfo tileInfo = new RasterTileInfo(this.Layer, Level))
            {
                Point tilePoint = new Point(X, Y);
                byte[] data = this.RequestResponse.Data;
                // Only the slice of Data that starts at CurrentPosition and spans CurrentLength
                // bytes is handed to the native call, not the whole buffer.
                int start = this.RequestResponse.CurrentPosition;
                int length = this.RequestResponse.CurrentLength;

                if (!NativeMethods.RasterLayer_AddServerRasterTile
                  (this.Layer.NativeHandle, tileInfo.NativeHandle, data, start, length,
                  ref tilePoint, this.ForceRefreshData))
                {
                    return null;
                }
            }

            return Envelope;
        }

        protected override void Complete(object dataChangedObject)
        {
            Envelope env = dataChangedObject as Envelope;
            if (env == null)
            {
                base.Complete(env);
                return;
            }

            // A successful write reports the stored tile's envelope together with its level.
            base.Complete(new DataChangedEventArgs(env, Level));
        }
    } // class RasterServerDataTransaction
}
