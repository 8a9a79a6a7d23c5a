using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
    /// <summary>
    /// Read-only from outside, because the setters are private. Copies of this struct share the
    /// same TileIndex list reference.
    /// </summary>
    struct DrawRequest
    {
        private IList<TileIndex> m_tileindexes;
        private int m_numberofXtiles;
        private int m_numberofYTiles;

        /// <summary>
        /// Initializes new instance of the DrawRequest struct.
        /// </summary>
        public DrawRequest(IList<TileIndex> tileindexes, int numberofXtiles, int numberofYTiles)
            : this()
        {
            // The ": this()" call clears all fields first, which a struct constructor needs before
            // it may call property setters.
            this.TileIndexes = tileindexes;
            this.NumberOfXTiles = numberofXtiles;
            this.NumberOfYTiles = numberofYTiles;
        }

        /// <summary>
        /// Gets number of Y tiles.
        /// </summary>
        public int NumberOfYTiles
        {
            get { return m_numberofYTiles; }
            private set { m_numberofYTiles = value; }
        }

        /// <summary>
        /// Gets number of X tiles.
        /// </summary>
        public int NumberOfXTiles
        {
            get { return m_numberofXtiles; }
            private set { m_numberofXtiles = value; }
        }

        /// <summary>
        /// Gets number of TileIndex.
        /// </summary>
        public IList<TileIndex> TileIndexes
        {
            get { return m_tileindexes; }
            private set { m_tileindexes = value; }
        }
    }
}
