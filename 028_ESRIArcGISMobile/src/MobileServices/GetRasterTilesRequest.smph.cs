namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Requests raster tiles for one layer between two scales.
  /// </summary>
  public sealed class GetRasterTilesRequest : SingleLayerRequest
  {
    /// <summary>
    /// Hides the base Layer and returns a RasterLayer.
    /// </summary>
    public RasterLayer Layer { get;}
    public double MaxScale { get;}
    public double MinScale { get;}
  }
}
