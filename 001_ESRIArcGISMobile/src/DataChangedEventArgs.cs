using System;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile
{
  /// <summary>
  /// EventArgs to use with the DataChanged events within the SDK.
  /// </summary>
  public class DataChangedEventArgs : EventArgs
  {
    /// <summary>
    /// Constructor.
    /// </summary>
    /// <param name="extent">The extent that was changed.</param>
    public DataChangedEventArgs(Envelope extent)
    {
      // Stored as given. Null is not rejected.
      Extent = extent;
    }

    /// <summary>
    /// The extent that was changed.
    /// </summary>
    public Envelope Extent { get; private set; }
  }
}
