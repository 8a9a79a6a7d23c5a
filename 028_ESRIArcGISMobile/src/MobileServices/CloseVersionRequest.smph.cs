namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Closes a version in a workspace, with the close action chosen by CloseAction.
  /// </summary>
  public class CloseVersionRequest : Request
  {
    public Workspace Workspace { get;}
    public string VersionName { get;}
    public CloseVersionActions CloseAction { get;}
  }
}
