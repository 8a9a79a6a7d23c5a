using System.Collections.Generic;

using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
	/// <summary>
	/// Represents the configuration of tiles of a TileCacheInfo.
	/// </summary>
    public class TileInfo
    {
        public TileInfo(){}

		/// <summary>
		/// The number of tiles in row.
		/// </summary>
        public int Rows
        {
            set { ; }
        }

		/// <summary>
		/// The number of tiles in row.
		/// </summary>
        public int Cols
        {
            set { ; }
        }

		/// <summary>
		/// The used DPI of the stored images.
		/// </summary>
        public int DPI
        {
            set { ; }
        }

		/// <summary>
		/// The format of the stored images e.g. JPG or PNG.
		/// </summary>
        public string Format
        {
            set { ; }
        }

		/// <summary>
		/// Stored image tile compression quality.
		/// </summary>
        public int CompressionQuality
        {
            set { ; }
        }

		/// <summary>
		/// A list of LevelOfDetails.
		/// </summary>
        public List<LevelOfDetail> Lods
        {
            set { ; }
        }

		/// <summary>
		/// The origin of the tile cache.
		/// </summary>
        public Coordinate Origin
        {
            set { ; }
        }
    }
}
