namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
    /// <summary>
    /// How a tile cache or service names its spatial reference: a factory code (well-known id),
    /// or the coordinate system text when it has no code.
    /// </summary>
    public class SpatialReferenceCode
    {
        public SpatialReferenceCode(){}

        public int FactoryCode { get; set; }

        public string CoordinateSystemString { get; set; }
    }
}
