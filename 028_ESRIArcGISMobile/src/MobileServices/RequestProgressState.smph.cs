namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Abstract with no members; each request defines its own progress state.
  /// </summary>
  public abstract class RequestProgressState
  {
  }
}
