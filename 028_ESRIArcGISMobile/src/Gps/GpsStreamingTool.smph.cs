using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.Gps
{
  /// <summary>
  /// Adds GPS positions to a geometry as a stream, with start, pause, stop and reset.
  /// </summary>
  public class GpsStreamingTool : GpsConstructionTool
  {
    /// <summary>
    /// The quality filter, the connection, the geometry and the spatial reference are all supplied
    /// by the caller.
    /// </summary>
    public GpsStreamingTool(GpsQualityFilter gpsQualityFilter, GpsConnection gpsConnection,
      Geometry geometry, SpatialReference spatialReference, GpsStreamingSettings gpsStreamingSettings)
    { }
    /// <summary>
    /// Counts the positions that passed the quality filter.
    /// </summary>
    public int GoodPositionsAcquired { get;}
    public void Pause() { }
    public void Start() { }
    public void Stop() { }
    public void Reset() { }
    protected override void OnGoodPositionAcquired() { }
    /// <summary>
    /// The offset is measured in linearUnit, to the side given by the direction.
    /// </summary>
    public void SetOffset(LateralOffsetDirection lateralOffsetDirection, double offset, Unit linearUnit) { }
    protected override void Dispose(bool disposing) { }
  }
}
