using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
    /// <summary>
    /// A class that contains all of the information required to describe a tile.
    /// </summary>
    /// <remarks>
    /// A tile describes how a map is cut up into smaller images to make data 
    /// size convenient for distributing on a mobile device and display 
    /// performance.
    /// </remarks>
    public class TileInfo
    {
        /// <summary>
        /// Constructs an empty object.
        /// </summary>
        public TileInfo()
        {
            // The list starts empty rather than null, so callers can add levels of detail straight
            // away without a null check.
            Lods = new List<LevelOfDetail>();
            // The origin starts as a default coordinate and, since its setter is private, it is
            // changed through the coordinate instance itself.
            Origin = new Coordinate();
        }

        /// <summary>
        /// The number of rows (vertical) in each tile.
        /// </summary>
        public int Rows { get; set; }

        /// <summary>
        /// The number of columns (horizontal) in each tile.
        /// </summary>
        public int Cols { get; set; }

        /// <summary>
        /// The level of detail (LOD) resolutions defines the scales that are 
        /// cached for each of the levels. The LOD resolutions are expressed in map units per output pixel.
        /// </summary>
        public IList<LevelOfDetail> Lods { get; private set; }

        /// <summary>
        /// The X, Y coordinates of the origin point.
        /// The coordinates are defined in the units of the map projection.
        /// The tiling scheme is constructed outward from this point.
        /// </summary>
        public Coordinate Origin { get; private set; }

        #region Device Specifics

        /// <summary>
        /// The device resolution that this tile was generated with.
        /// </summary>
        public int DPI { get; set; }

        /// <summary>
        /// The image format for the files in the cache. The values for the format are 
        /// JPEG, PNG, PNG8, PNG24, PNG32, or Mixed.
        /// </summary>
        public string Format { get; set; }

        /// <summary>
        /// The compression quality for compressed image formats (JPEG).
        /// </summary>
        public int CompressionQuality { get; set; }

        #endregion Device Specifics
    }
}
