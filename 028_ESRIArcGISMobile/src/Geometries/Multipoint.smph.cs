using ESRI.ArcGIS.Mobile.SpatialReferences;
using System.IO;
using System.Xml.Schema;
using ESRI.ArcGIS;
namespace ESRI.ArcGIS.Mobile.Geometries
{
  /// <summary>
  /// Sealed point-set geometry with no parts; coordinate edits are defined by the Geometry base.
  /// </summary>
  public sealed class Multipoint : Geometry
  {
    public Multipoint() { }
    /// <summary>
    /// Takes its points from a coordinate collection.
    /// </summary>
    public Multipoint(CoordinateCollection coordinates) { }
    public override GeometryType GeometryType { get;}
    public override GeometryDimension BoundaryDimension { get;}
    /// <summary>
    /// Dimension and BoundaryDimension are both overridden for this type.
    /// </summary>
    public override GeometryDimension Dimension { get;}
    public override bool IsEmpty { get;}
    public CoordinateCollection Coordinates { get;}
    public override bool IsValid { get;}
    /// <summary>
    /// Only the setter of CurrentPartIndex is overridden here.
    /// </summary>
    public override int CurrentPartIndex { set { } }
    /// <summary>
    /// Reads the geometry from a binary Esri shape stream.
    /// </summary>
    protected override void ImportFromEsriShape(BinaryReader br) { }
    public override void Clear() { }
    /// <summary>
    /// Overrides the change hook, so every coordinate edit passes through this type.
    /// </summary>
    protected override void OnGeometryChanged(GeometryChangedEventArgs eventArgs) { }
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
