using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Raster layer whose renderer is overridden and read only.
  /// </summary>
  public class RasterLayer : MobileServiceLayer
  {
    public override Renderer Renderer { get;}
  }
}
