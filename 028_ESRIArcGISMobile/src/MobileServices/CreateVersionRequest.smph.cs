namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Asks the service to create a version in a workspace.
  /// </summary>
  public class CreateVersionRequest : Request
  {
    public string VersionName { get;}
    public Workspace Workspace { get;}
  }
}
