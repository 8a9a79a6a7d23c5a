using System;
using System.Drawing;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;
using System.Diagnostics.CodeAnalysis;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
  /// <summary>
  /// Provides a <see cref="T:ESRI.ArcGIS.Mobile.FeatureCaching.Symbol"/> implementation
  /// for rendering <see cref="T:ESRI.ArcGIS.Mobile.Geometries.Envelope"/> and <see cref="T:ESRI.ArcGIS.Mobile.Geometries.Polygon"/> features in a feature cache.
  /// </summary>
  /// <seealso cref="T:ESRI.ArcGIS.Mobile.GraphicsLayer"/>
  /// <seealso href="f136b472-2887-4fea-8864-eac591311a5f.htm">Understanding renderers</seealso>
  public class FillSymbol : Symbol
  {
    #region Constructors
    /// <summary>
    /// Creates a default instance of the <see cref="T:ESRI.ArcGIS.Mobile.FeatureCaching.FillSymbol"/> class.
    /// </summary>
    public FillSymbol()
      : this(new SolidBrush(Color.White))
    {
    }

    /// <summary>
    /// Creates a new instance of the <see cref="T:ESRI.ArcGIS.Mobile.FeatureCaching.FillSymbol"/> class with the specified color for the polygon interior.
    /// </summary>
    /// <param name="fillColor">
    /// Color of fill for polygon and envelope features.
    /// </param>
    public FillSymbol(Color fillColor)
      : this(new SolidBrush(fillColor))
    {
    }

    /// <summary>
    /// Creates a new instance of the <see cref="T:ESRI.ArcGIS.Mobile.FeatureCaching.FillSymbol"/> class with the specified solid color brush used 
    /// to paint the interiors of polygon and envelope features.
    /// </summary>
    /// <param name="brush">
    /// Instance of a <see cref="T:System.Drawing.SolidBrush"/> used to paint the interiors of polygon and envelope features.
    /// </param>
    protected FillSymbol(SolidBrush brush)
    {
      // The symbol takes ownership of the brush and disposes it in Dispose, so a caller must not
      // share one brush between symbols.
      Brush = brush;
    }

    /// <summary>
    /// Starts from the default white brush, then overwrites its colour with the native fill colour.
    /// </summary>
    internal FillSymbol(IntPtr paintOpHandle)
      : this()
    {
      FillColor = NativeMethods.PolygonPaintOpSchema_GetFillColor(paintOpHandle);
    }
    #endregion

    #region IDisposable Members

    ///<summary>
    ///Releases the unmanaged resources used by the <see cref="T:ESRI.ArcGIS.Mobile.FeatureCaching.FillSymbol"/> class and optionally disposes
    ///of the managed resources and their associated memory.
    ///</summary>
    ///<param name="disposing">true to release both the managed and unmanaged resources; false to release only the unmanaged resources.</param>
    protected override void Dispose(bool disposing)
    {
      try
      {
        // Without disposing there are only managed objects here, so only the base cleanup runs.
        if (!disposing) return;

        if (Brush != null) Brush.Dispose();
        // Clearing the reference makes a second Dispose a no-op. After this, FillColor and the
        // draw methods that use Brush will fail.
        Brush = null;
      }
      finally
      {
        base.Dispose(disposing);
      }
    }
    #endregion

    #region Public properties
    /// <summary>
    /// Gets or sets the color of the fill for features.
    /// </summary>
    /// <value>The color of fill to use in the interior of polygon and envelope features.</value>
    public Color FillColor
    {
      // Reads and writes the brush directly, so a colour change affects every later draw that uses
      // this symbol.
      get { return Brush.Color; }
      set { Brush.Color = value; }
    }
    #endregion

    #region Protected memebers
    /// <summary>
    /// Gets the brush used to draw the interiors of polygon and extent features.
    /// </summary>
    protected internal SolidBrush Brush { get; private set; }
    #endregion

    #region Symbol overrides
    /// <summary>
    /// Draws the shape of the polygon or envelope.
    /// </summary>
    /// <param name="mapSurface">Map surface to use to draw the geometry.</param>
    /// <param name="geometry">Geometry to draw, which is an instance of type <see cref="P:ESRI.ArcGIS.Mobile.Geometries.Envelope"/> or <see cref="P:ESRI.ArcGIS.Mobile.Geometries.Polygon"/>.</param>
    /// <remarks>
    /// <para>This method lets you draw a geometry as it would be drawn when part of a feature; useful
    /// if you need to display a selection in addition to drawing features. For example, <see cref="M:ESRI.ArcGIS.Mobile.FeatureCaching.FillSymbol.Draw(ESRI.ArcGIS.Mobile.MapSurface,ESRI.ArcGIS.Mobile.Geometries.IGeometry)"/>
    /// will draw an extent or a polygon as determined by the type of geometry passed to <paramref name="geometry"/>.
    /// Other geometry types are ignored.
    /// </para>
    /// </remarks>
    public override void Draw(MapSurface mapSurface, IGeometry geometry)
    {
      if (geometry == null) return;
      if (mapSurface == null) return;

      // Only polygons and envelopes are filled. Null, point, multipoint and polyline geometries,
      // and any other type, draw nothing.
      switch (geometry.GeometryType)
      {
        case GeometryType.Null:
          return;
        case GeometryType.Point:
          break;
        case GeometryType.Multipoint:
          break;
        case GeometryType.Polyline:
          break;
        case GeometryType.Polygon:
          Polygon polygon = geometry as Polygon;
          // A null pen fills the interior with no outline.
          mapSurface.DrawPolygon(null, Brush, polygon);
          return;
        case GeometryType.Envelope:
          Envelope envelope = geometry as Envelope;
          mapSurface.DrawEnvelope(null, Brush, envelope);
          return;
      }
    }

    /// <summary>
    /// Draws a polygon with the specified coordinates using this symbol.
    /// </summary>
    /// <param name="mapSurface">Map surface to use to draw the area.</param>
    /// <param name="coordinates">Collection of geometry points.</param>
    public override void DrawArea(MapSurface mapSurface, ICollection<Coordinate> coordinates)
    {
      // An empty collection returns at once, so the ring check never sees zero points.
      if (coordinates.Count == 0) return;
      bool isARing = CoordinateCollection.CollectionIsARing(coordinates);
      // An open ring counts one extra point for the closing vertex. For example, 3 open points
      // count as 4 and are drawn, while 3 points that already close the ring count as 3 and are
      // skipped.
      int pointCount = coordinates.Count + (isARing ? 0 : 1);
      if (pointCount < 4) return; // A valid polygon must have 4 or more points
      mapSurface.DrawPolygon(null, Brush, coordinates);
    }
    #endregion
  }
}
