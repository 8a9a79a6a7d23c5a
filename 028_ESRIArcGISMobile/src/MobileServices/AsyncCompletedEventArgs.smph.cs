using System;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Base completion arguments holding either an error or a cancel flag, plus the caller's state
  /// object.
  /// </summary>
  public class AsyncCompletedEventArgs : EventArgs
  {
    public bool Cancelled { get; }
    /// <summary>
    /// Cancelled and Canceled are both public, so neither spelling can be dropped without breaking
    /// callers.
    /// </summary>
    public bool Canceled { get;}
    public Exception Error { get; }
    public object UserState { get; }
  }
}
