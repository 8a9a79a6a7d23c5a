using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using System.IO;

namespace ESRI.ArcGIS.Mobile.Geometries
{
  /// <summary>
  /// Sealed multi-part line; edits act on the current part unless a part index is given.
  /// </summary>
  public sealed class Polyline : Geometry
  {
    public Polyline() { }
    public Polyline(CoordinateCollection coordinates) { }
    /// <summary>
    /// Each collection in the sequence becomes one part.
    /// </summary>
    public Polyline(IEnumerable<CoordinateCollection> parts) { }
    public override GeometryType GeometryType { get;}
    public override bool IsEmpty { get;}
    public override bool IsValid { get;}
    public override GeometryDimension Dimension { get;}
    public override GeometryDimension BoundaryDimension { get;}
    /// <summary>
    /// PartCount is what part indexes are checked against.
    /// </summary>
    public int PartCount { get;}
    protected override void OnGeometryChanged(GeometryChangedEventArgs eventArgs) { }
    /// <summary>
    /// Reads the geometry from a binary Esri shape stream.
    /// </summary>
    protected override void ImportFromEsriShape(BinaryReader br) { }
    public override void Clear() { }
    /// <summary>
    /// Inserts a part at partIndex, between zero and PartCount.
    /// </summary>
    public void InsertPart(int partIndex, CoordinateCollection coordinates) { }
    public void AddPart(CoordinateCollection coordinates) { }
    /// <summary>
    /// Removing a part lowers PartCount by one.
    /// </summary>
    public void RemovePartAt(int partIndex) { }
    public override void AddCoordinate(Coordinate location) { }
    public override void AddCoordinates(CoordinateCollection coordinates) { }
    public override void InsertCoordinate(Coordinate location) { }
    public override void InsertCoordinates(CoordinateCollection coordinates) { }
    /// <summary>
    /// The After variants insert after the current position rather than before it.
    /// </summary>
    public override void InsertCoordinateAfter(Coordinate location) { }
    public override void InsertCoordinatesAfter(CoordinateCollection coordinates) { }
  }
}
