namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
    /// <summary>
    /// One zoom level of a tile cache: its number, its map scale and the ground size of one pixel
    /// in map units.
    /// </summary>
    public class LevelOfDetail
    {
        public LevelOfDetail() { }

        public LevelOfDetail(int level, double scale, double resolution)
        {
            Level = level;
            Scale = scale;
            Resolution = resolution;
        }

		public int Level { get; set; }

		public double Scale { get; set; }

		public double Resolution { get; set; }
    }
}
