namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
    /// <summary>
    /// Spatial reference given as a factory code and as a coordinate system string.
    /// </summary>
    public class SpatialReferenceCode
    {
        public SpatialReferenceCode(){}

        public int FactoryCode
        {
            set { ; }
        }

        public string CoordinateSystemString
        {
            set { ; }
        }
    }
}
