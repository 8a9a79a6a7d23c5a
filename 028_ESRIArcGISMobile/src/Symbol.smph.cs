using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Xml;
using System.Xml.Schema;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile
{
  /// <summary>
  /// A Symbol is a list of PaintOperation, so its drawing is made of the operations it holds.
  /// </summary>
  [Microsoft.CompactFramework.Design.DesktopCompatible(true)]
  public class Symbol : Collection<PaintOperation>
  {
    /// <summary>
    /// The Draw methods match the PaintOperation signatures one for one.
    /// </summary>
    public void Draw(Display display, IGeometry geometry) { }
    public void DrawPoint(Display display, Coordinate coordinate) { }
    public void DrawPoint(Display display, Coordinate coordinate, short angle) { }
    public void DrawMultipoint(Display display, ICollection<Coordinate> coordinates) { }
    public void DrawLine(Display display, Coordinate startCoordinate, Coordinate endCoordinate) { }
    public void DrawLine(Display display, ICollection<Coordinate> coordinates) { }
    public void DrawArea(Display display, ICollection<Coordinate> coordinates) { }
    /// <summary>
    /// Dispose follows the standard pattern with a virtual Dispose(bool).
    /// </summary>
    public void Dispose() { }
    protected virtual void Dispose(bool disposing) { }
    /// <summary>
    /// XML read and write must stay symmetric.
    /// </summary>
    public void ReadXml(XmlReader reader) { }
    public void WriteXml(XmlWriter writer) { }
  }
}
