using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Sealed; all of its members come from SingleLayerRequest.
  /// </summary>
  public sealed class GetFeaturesRequest : SingleLayerRequest
  {
  }
}
