namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Annotation layers are feature layers and are accepted wherever a FeatureLayer is.
  /// </summary>
  public class AnnotationLayer : FeatureLayer
  {
  }
}
