using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries;
using System.Xml;
using System.Xml.Schema;

namespace ESRI.ArcGIS.Mobile
{
  /// <summary>
  /// One drawing step; a Symbol holds a list of these.
  /// </summary>
  public abstract class PaintOperation
  {
    /// <summary>
    /// FringeSize is how far past the geometry this step can draw.
    /// </summary>
    public abstract int FringeSize { get; }
    public abstract void Draw(Display display, IGeometry geometry);
    public abstract void DrawPoint(Display display, Coordinate coordinate);
    /// <summary>
    /// The angle overload rotates the point; its unit is not stated here.
    /// </summary>
    public abstract void DrawPoint(Display display, Coordinate coordinate, short angle);
    public abstract void DrawMultipoint(Display display, ICollection<Coordinate> coordinates);
    public abstract void DrawLine(Display display, Coordinate startCoordinate, Coordinate endCoordinate);
    public abstract void DrawLine(Display display, ICollection<Coordinate> coordinates);
    public abstract void DrawArea(Display display, ICollection<Coordinate> coordinates);
    /// <summary>
    /// XML read and write must stay symmetric so a saved operation loads back the same.
    /// </summary>
    public abstract void ReadXml(XmlReader reader);
    public abstract void WriteXml(XmlWriter writer);
    /// <summary>
    /// Dispose follows the standard pattern with a virtual Dispose(bool).
    /// </summary>
    public void Dispose() { }
    protected virtual void Dispose(bool disposing) { }
  }
}
