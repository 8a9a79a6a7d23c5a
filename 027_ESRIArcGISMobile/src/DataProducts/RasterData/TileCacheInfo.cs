using System;


using System.Drawing.Imaging;

using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
    /// <summary>
    /// Describes a tile cache: its extents, spatial reference, tiling scheme and service address.
    /// </summary>
    public class TileCacheInfo
    {
        public TileCacheInfo() { }

        /// <summary>
        /// Creation Time of the cache. This attribut is setted and formatted on client side, so it may be always uptodate.
        /// </summary>
        public DateTime CreateDate
        {
            set {  }
        }

        public string Description
        {
            set {  }
        }

        public SpatialReferenceCode SpatialReferenceCode
        {
            set {  }
        }

        public string MapName
        {
            set {  }
        }

        public bool SingleFusedMapCache
        {
            set {  }
        }

        public Envelope InitialExtent
        {
            set {  }
        }

        public Envelope FullExtent
        {
            set {  }
        }

        /// <summary>
        /// Holds the tile layout, image format and levels of detail for the cache.
        /// </summary>
        public TileInfo TileInfo
        {
            set {  }
        }

		public string Units
		{
			set { ; }
		}

        public string RestUrl
        {
            set {  }
        }
    }
}
