/*
 * Reads the origin and XY scale factor of a mobile cache through native calls on the cache handle.
 * Each property queries the native side on every read, so values are never cached in this object.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace ESRI.ArcGIS.Mobile.MobileServices
{

    public sealed class PrecisionSystem
    {
        private IntPtr                          m_cacheHandle;

        internal PrecisionSystem(System.IntPtr cacheHandle)
        {
            this.m_cacheHandle = cacheHandle;
        }

        public double XOrigin
        {
            get
            {
                // Starts at 0.0, so that is the result if the native call does not write the
                // value.
                double xorg = 0.0f;
                NativeMethods.MobileCache_QueryXOrigin(this.m_cacheHandle, ref xorg);
                return xorg;
            }

        }

        /// <summary>
        /// Gets the Y origin.
        /// </summary>
        public double YOrigin
        { 
            get
            {
                double yorg = 0.0f;
                NativeMethods.MobileCache_QueryYOrigin(this.m_cacheHandle, ref yorg);
                return yorg;
            }
        }


        public double XYScale
        {
            get
            {
                double xyscalefactor = 0.0f;
                NativeMethods.MobileCache_QueryXYScaleFactor(this.m_cacheHandle, ref xyscalefactor);
                return xyscalefactor;
            }
        }


    }

}
