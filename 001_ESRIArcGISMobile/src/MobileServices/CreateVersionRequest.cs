using System;
using System.ComponentModel;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Creates a new version in the workspace of a mobile <see cref="MobileService"/> connection.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never), Obsolete]
  public class CreateVersionRequest : Request
  {
    private Workspace m_workspace;
    private string m_versionName;

    internal CreateVersionRequest(MobileService mobileService, Workspace workspace, string versionName, object userState)
      : base(mobileService, mobileService.RequestManager, userState)
    {
      // The workspace is copied so later changes by the caller do not affect this request.
      m_workspace = new Workspace(workspace);
      m_versionName = versionName;
    }

    internal override void ExecuteAsync()
    {
      this.Statistics.StartTimer();

      // Cancellation is checked both before and after progress is reported, so a request canceled
      // in between never reaches the server.
      if (Canceled)
      {
        OnRequestCompleted();
        return;
      }

      OnRequestProgressChanged(RequestProgressStep.StartProcessing, null);

      try
      {
        if (Canceled)
        {
          OnRequestCompleted();
          return;
        }

        this.ServerConnection.CreateNewVersion(m_workspace, m_versionName);

        OnRequestCompleted();
      }
      catch (Exception ex)
      {
        OnRequestCompleted(ex);
      }
    }

    internal override void OnCancel()
    {
      // Cancelling aborts the server connection, so CreateNewVersion can throw and end with
      // OnRequestCompleted(ex).
      this.ServerConnection.Abort();
    }

    /// <summary>
    /// Gets the version name of this request.
    /// </summary>
    public string VersionName
    {
      get { return m_versionName; }
    }
    /// <summary>
    /// Gets the Workspace of this request.
    /// </summary>
    public Workspace Workspace
    {
      get { return m_workspace; }
    }
  }
}
