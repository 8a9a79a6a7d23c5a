namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Base renderer for feature layers.
  /// </summary>
  public abstract class FeatureRenderer : Renderer
  {
    public FeatureLayer Layer { get;}
  }
}
