using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using System.Drawing.Imaging;


namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
    #region Mode

    /// <summary>
    /// Values are fixed explicitly, so reordering members keeps their numbers.
    /// </summary>
    internal enum Mode
    {
        eReadOnly = 0,
        eReadWrite = 1,
        eAppendOnly = 2,
    }

    #endregion

    #region BitmapHeader

    /// <summary>
    /// Keeps track of allocated tiles. NOTE: byte order must match unmanaged structure definition
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi, Pack = 1)]
    internal struct BitmapHeader
    {
        public Int32 size;					// this length
        public Int32 nBits;					// no of bits in map
        public Int32 nBitsSet;				// no of bits set
        public Int32 posLastBit;			// last bit number set
    }

    #endregion
}
