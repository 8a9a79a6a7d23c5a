using System;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Shared timing, size and error data for a sync.
  /// </summary>
  public abstract class SyncResults
  {
    /// <summary>
    /// Start and complete times are set separately, so the duration is the second minus the first.
    /// </summary>
    public DateTime SyncStartTime { set { } }
    public DateTime SyncCompleteTime { set { } }
    public int DataSizeReceived { set { } }
    public int DataSizeSent { set { } }
    public Exception Exception { set { } }
    /// <summary>
    /// Canceled can only be read.
    /// </summary>
    public bool Canceled { get;}
  }
}
