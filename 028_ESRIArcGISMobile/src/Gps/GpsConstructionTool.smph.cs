using System;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.Gps
{
  /// <summary>
  /// Base for tools that build geometry from GPS positions that pass a quality check.
  /// </summary>
  public abstract class GpsConstructionTool
  {
    public bool IsConstructing { get; internal set; }
    public bool IsGpsQualityAcceptable { get;}
    /// <summary>
    /// Virtual, so subclasses can react to each position that passes the check.
    /// </summary>
    protected virtual void OnGoodPositionAcquired() { }
    public virtual event EventHandler GoodPositionAcquired { add { } remove { } }
    protected void OnGpsQualityChanged() { }
    public virtual event EventHandler GpsQualityChanged { add { } remove { } }
    /// <summary>
    /// Subscribe and unsubscribe should be called in pairs so that events are not handled twice.
    /// </summary>
    protected void SubscribeGpsPositionEvents() { }
    protected void UnsubscribeToGpsPositionEvents() { }
    /// <summary>
    /// Dispose follows the standard pattern with a virtual Dispose(bool).
    /// </summary>
    public void Dispose() { }
    protected virtual void Dispose(bool disposing) { }
  }
}
