using System;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
  /// <summary>
  /// Results of a synchronization session (iteration) describing the 
  /// state of the session, the start-time, the complete-time
  /// and the amount of data send and received.
  /// </summary>
  public class SyncResults
  {
    /// <summary>
    /// Creates the SyncResults object, initializing
    /// the session duration times.
    /// </summary>
    public SyncResults()
    {
      // The start time uses local time when the object is created, so create it when the session
      // begins.
      SyncStartTime = DateTime.Now;
    }

    /// <summary>
    /// Stamps the completion time and the cancel flag together; Canceled can only be set through
    /// this method.
    /// </summary>
    internal void StopSession(bool canceled)
    {
      // Also local time, so the duration is SyncCompleteTime minus SyncStartTime, both read from
      // the same clock.
      SyncCompleteTime = DateTime.Now;
      Canceled = canceled;
    }

    /// <summary>
    /// Gets or sets the datetime when the synchronization session was begun.
    /// </summary>
    /// <value>
    /// The synchronization session's start time.
    /// </value>
    public DateTime SyncStartTime { get; set; }

    /// <summary>
    /// Gets or sets the datetime when the synchronization session was completed.
    /// </summary>
    /// <value>
    /// The synchronization session's end time.
    /// </value>
    public DateTime SyncCompleteTime { get; set; }

    /// <summary>
    /// Gets or sets the total count of bytes received during the sync session.
    /// </summary>
    /// <value>
    /// The count of bytes received.
    /// </value>
    public Int32 DataSizeReceived { get; set; }

    /// <summary>
    /// Gets or sets the total count of bytes sent during the sync session.
    /// </summary>
    /// <value>
    /// The count of bytes sent.
    /// </value>
    public Int32 DataSizeSent { get; set; }


    /// <summary>
    /// Gets or set the exception, if any, thrown during during the sync session.
    /// </summary>
    /// <value>
    /// The exception that occurred during, if any.
    /// </value>
    public Exception Exception { get; set; }

    /// <summary>
    /// Gets a value indicating whether the synchronization session was canceled.
    /// </summary>
    /// <value>
    /// <see langword="true"/> if the synchronization
    /// session was canceled; otherwise <see langword="false"/>.
    /// </value>
    public Boolean Canceled { get; private set; }
  }
}
