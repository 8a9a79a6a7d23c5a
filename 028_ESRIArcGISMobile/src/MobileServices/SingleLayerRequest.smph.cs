namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Base type for requests that address exactly one service layer.
  /// </summary>
  public abstract class SingleLayerRequest : Request
  {
    /// <summary>
    /// Layer is virtual, so subclasses may narrow its type.
    /// </summary>
    public virtual MobileServiceLayer Layer { get;}
    /// <summary>
    /// VersionName names the version the request works against.
    /// </summary>
    public string VersionName { get;}
  }
}
