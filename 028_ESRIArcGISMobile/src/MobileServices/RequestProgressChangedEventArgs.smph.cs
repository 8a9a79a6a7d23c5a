using System;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Progress report for a request, carrying the step, the state and the caller's own state object.
  /// </summary>
  public class RequestProgressChangedEventArgs : EventArgs
  {
    public Request Request { get; }
    public RequestProgressStep Step { get; }
    public RequestProgressState ProgressState { get; }
    /// <summary>
    /// UserState is whatever the caller supplied, so the receiver must know what type to expect.
    /// </summary>
    public object UserState { get; }
  }
}
