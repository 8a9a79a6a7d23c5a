using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.Sketch
{
  /// <summary>
  /// Graphic layer that shows the sketch with separate part, vertex and selected vertex symbols.
  /// </summary>
  public class SketchGraphicLayer : MapGraphicLayer
  {
    public SketchGraphicLayer() { }
    public Geometry Geometry { set { } }
    /// <summary>
    /// GeometryBag holds several geometries besides the single Geometry.
    /// </summary>
    public IList<Geometry> GeometryBag { get;}
    public Symbol PartSymbol { set { } }
    public Symbol VertexSymbol { set { } }
    public Symbol SelectedVertexSymbol { set { } }
    /// <summary>
    /// FringeSize is read only and is not set directly.
    /// </summary>
    public int FringeSize { get;}

    /// <summary>
    /// Raised when a geometry is assigned to the layer.
    /// </summary>
    public event EventHandler GeometrySet { add { } remove { } }
    protected override void Dispose(bool disposing) { }
    /// <summary>
    /// Overrides the abstract Draw of MapGraphicLayer.
    /// </summary>
    protected internal override void Draw(Display display) { }
  }
}
