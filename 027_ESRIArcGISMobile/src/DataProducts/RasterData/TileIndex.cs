using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
    /// <summary>
    /// Represents a specific tile inside a tile cache. A tile index has a row (Y), column (X) and zoom level (LOD).
    /// </summary>
    public class TileIndex
    {
        /// <summary>
        /// Note the parameter order is row, col, lod, which is Y before X.
        /// </summary>
        public TileIndex(int row, int col, int lod){}

		/// <summary>
		/// The zoom level (LOD) of the tile.
		/// </summary>
		public int LevelOfDetail
		{
            set { ;}
		}

		/// <summary>
		/// The row (Y) of the tile.
		/// </summary>
		public int Y
		{
			set { ;}
		}

		/// <summary>
		/// The column (X) of the tile.
		/// </summary>
		public int X
		{
			set { ;}
		}

		/// <summary>
		/// The extent of the tile without offsets.
		/// </summary>
		public Envelope Extent
		{
			set { ; }
		}
    }
}
