/*
 * Provides an obsolete map layer that draws a navigation map dataset through a native handle. The
 * constructor opens the dataset and sets the layer's spatial reference from the dataset's
 * projection string; an invalid path makes it throw. Draw passes the screen rectangle, map center,
 * rotation and scale to native drawing code along with the map's cancel reference. GetExtent asks
 * the native side once and then caches the result. Dispose closes the handle and zeroes it, after
 * which Draw and GetExtent return early.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices;
using ESRI.ArcGIS.Mobile.Properties;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.SdcData
{
    [EditorBrowsable(EditorBrowsableState.Never), Obsolete("Use StreetMapLayer instead or create a MobileCache.")]
    public class SdcMapLayer : MapLayer
    {
        /// <summary>
        /// Converts degrees to radians; for example, 90 × π/180 ≈ 1.5708.
        /// </summary>
        private const double s_radianFactor = (Math.PI / 180.0);

        //
        // Public Methods
        //

        public SdcMapLayer(string pathToNavMapFile)
            : base(false)
        {
            Name = "SdcLayer";
            // Opening happens during construction, so a bad dataset path throws before any
            // instance is returned.
            Open(pathToNavMapFile);
        }

        protected override void Dispose(bool disposing)
        {
            try
            {
                // The handle is zeroed after closing, so a second Dispose does not close it again.
                // Draw then does nothing and GetExtent returns null.
                if (m_sdcNativeHandle != IntPtr.Zero)
                {
                    SdcDataSet.CloseDataset(m_sdcNativeHandle);
                }
                this.m_sdcNativeHandle = IntPtr.Zero;
                if (disposing)
                {
                    // The cached managed extent is released only on an explicit dispose, not from
                    // a finalizer.
                    this.m_fullExtent = null;
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        private void Open(string pathToNavMapFile)
        {
            this.m_sdcNativeHandle = SdcDataSet.OpenDataset(pathToNavMapFile, Guid.Empty);
            // A zero handle means the native open failed; the layer is left without a spatial
            // reference and the constructor throws.
            if (m_sdcNativeHandle == IntPtr.Zero)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidSdcDataset);
            }

            string projectionString = SdcDataSet.GetProjectionString(this.m_sdcNativeHandle);
            this.SpatialReference = SpatialReference.Create(projectionString);
        }

        protected override void Draw(Display display)
        {
            // Drawing is skipped when the dataset is closed or when the layer is not yet attached
            // to a map.
            if ((m_sdcNativeHandle == IntPtr.Zero) || (OwnerMap == null))
            {
                return;
            }

            // The display's client rectangle is copied field by field into the native rectangle
            // type, which is passed by reference.
            SdcScreenRect displayRect;
            displayRect.Left = display.ClientRectangle.Left;
            displayRect.Top = display.ClientRectangle.Top;
            displayRect.Right = display.ClientRectangle.Right;
            displayRect.Bottom = display.ClientRectangle.Bottom;

            Coordinate mapCenter = OwnerMap.GetExtent().GetCenter();
            SdcPoint sdcMapCenter = new SdcPoint();
            sdcMapCenter.X = mapCenter.X;
            sdcMapCenter.Y = mapCenter.Y;

            IntPtr cancelReference = this.OwnerMap.GetMapDrawingCancelReference();
            // The map's rotation angle is converted from degrees to radians for the native call.
            double rotation = OwnerMap.RotationAngle * s_radianFactor;
            // The native scale factor is the inverse of the map scale; a scale of 24000 gives
            // about 0.0000417.
            double scaleFactor = 1.0 / OwnerMap.Scale;

            SdcDataSet.DrawMap(m_sdcNativeHandle, display.Handle, ref displayRect, ref sdcMapCenter, rotation, scaleFactor, cancelReference);
        }

        public override Envelope GetExtent()
        {
            if (m_sdcNativeHandle == IntPtr.Zero)
            {
                return null;
            }
            // The first call queries the native dataset; later calls return the cached envelope
            // until Dispose clears it.
            if (m_fullExtent == null)
            {
                this.m_fullExtent = SdcDataSet.GetFullExtent(m_sdcNativeHandle);
            }
            return this.m_fullExtent;
        }

        //
        // Private fields
        //

        private Envelope m_fullExtent;
        private IntPtr m_sdcNativeHandle = IntPtr.Zero;
    }
}
