namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
    /// <summary>
    /// Represents the level of detail of the tiled display.
    /// </summary>
    public class LevelOfDetail
    {
        public LevelOfDetail() { }

        public LevelOfDetail(int level, double scale, double resolution){}

		/// <summary>
		/// The zoom level (LOD) of this detail.
		/// </summary>
		public int Level
		{
            set { ;}
		}

		/// <summary>
		/// The scale of this detail.
		/// </summary>
		public double Scale
		{
            set { ;}
		}

		/// <summary>
		/// The resolution of this detail.
		/// </summary>
		public double Resolution
		{
            set { ;}
		}
    }
}
