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
    /// <summary>
    /// A change within one level of detail of a tiled layer.
    /// </summary>
    public DataChangedEventArgs(Envelope extent, int level)
      : this(extent)
    {
      Level = level;
    }

    public Envelope Extent { get; private set; }

    /// <summary>
    /// The level of detail the change is in, for a tiled layer; otherwise 0.
    /// </summary>
    public int Level { get; private set; }
  }
}
