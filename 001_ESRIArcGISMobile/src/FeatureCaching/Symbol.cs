using System;
using System.Collections.Generic;
using System.Drawing;
using System.Diagnostics;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;
using System.Diagnostics.CodeAnalysis;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
  /// <summary>
  /// Defines shared operations and properties for all the mobile feature symbols.
  /// </summary>
  /// <remarks>
  /// <para>
  /// This is an abstract class used by the class
  /// hierarchy derived from <see cref="T:ESRI.ArcGIS.Mobile.GraphicsLayer"/> to draw features contained
  /// in a feature cache.
  /// </para>
  /// <para>
  /// This class shouldn't be used directly in an application. Use one of the
  /// derived classes.
  /// </para>
  /// </remarks>
  /// <seealso cref="T:ESRI.ArcGIS.Mobile.GraphicsLayer"/>
  public abstract class Symbol : IDisposable
  {
    /// <summary>
    /// Picks a concrete symbol from the native symbol's paint operations and the renderer's schema.
    /// A single paint operation maps to a text, picture marker or line symbol; two operations on a
    /// polygon source map to a simple fill symbol; every other shape falls through to a composite
    /// symbol.
    /// </summary>
    internal static Symbol CreateSymbol(FeatureRenderer renderer, string label, IntPtr symbolHandle)
    {
      int paintOpCount = NativeMethods.SymbolSchema_GetPaintOpCount(symbolHandle);
      // With one operation, annotation sources are checked before geometry type, so an annotation
      // source always gets a text symbol whatever its geometry type.
      if (paintOpCount == 1)
      {
        if (renderer.FeatureSourceSchema.IsAnnotationSource)
          return CreateTextSymbol(label, symbolHandle);

        if (renderer.FeatureSourceSchema.GeometryType == GeometryType.Point)
          return CreatePictureMarkerSymbol(label, symbolHandle);
        if (renderer.FeatureSourceSchema.GeometryType == GeometryType.Polyline)
          return CreateLineSymbol(label, symbolHandle);
      }

      // A two-operation polygon symbol only becomes a simple fill when the operations are a fill
      // followed by a stroke; a null result here drops through to the composite path.
      if (paintOpCount == 2 && renderer.FeatureSourceSchema.GeometryType == GeometryType.Polygon)
      {
        Symbol simpleFillSymbol = CreateSimpleFillSymbol(label, symbolHandle);
        if (simpleFillSymbol != null)
          return simpleFillSymbol;
      }

      CompositeSymbol compositeSymbol = new CompositeSymbol();
      compositeSymbol.Label = label;
      // Rectangle and ellipse markers add nothing to the composite, and any type not listed is
      // skipped as well, so the result can hold fewer symbols than there are paint operations, or
      // none at all.
      for (int i = 0; i < paintOpCount; i++)
      {
        IntPtr paintOpHandle = NativeMethods.SymbolSchema_GetPaintOpSchema(symbolHandle, i);
        PaintOpType type = NativeMethods.PaintOpSchema_GetType(paintOpHandle);
        switch (type)
        {
          case PaintOpType.RectangleMarker:
            break;
          case PaintOpType.EllipseMarker:
            break;
          case PaintOpType.Fill:
            compositeSymbol.Symbols.Add(new FillSymbol(paintOpHandle));
            break;
          case PaintOpType.Stroke:
            compositeSymbol.Symbols.Add(new LineSymbol(paintOpHandle));
            break;
          case PaintOpType.Text:
            compositeSymbol.Symbols.Add(new SimpleTextSymbol(paintOpHandle));
            compositeSymbol.Label = label;
            break;
        }
      }

      return compositeSymbol;
    }

    /// <summary>
    /// Uses only the first paint operation; the caller guarantees there is exactly one.
    /// </summary>
    private static Symbol CreateTextSymbol(string label, IntPtr symbolHandle)
    {
      IntPtr paintOpHandle = NativeMethods.SymbolSchema_GetPaintOpSchema(symbolHandle, 0);
      PaintOpType type = NativeMethods.PaintOpSchema_GetType(paintOpHandle);
      Debug.Assert(type == PaintOpType.Text);
      Symbol textSymbol = new SimpleTextSymbol(paintOpHandle);
      textSymbol.Label = label;
      return textSymbol;
    }

    /// <summary>
    /// Returns null unless operation 0 is a fill and operation 1 is a stroke. The stroke handle is
    /// passed to the constructor first, ahead of the fill handle.
    /// </summary>
    private static Symbol CreateSimpleFillSymbol(string label, IntPtr symbolHandle)
    {
      IntPtr pop1Handle = NativeMethods.SymbolSchema_GetPaintOpSchema(symbolHandle, 0);
      if (NativeMethods.PaintOpSchema_GetType(pop1Handle) != PaintOpType.Fill)
        return null;
      IntPtr pop2Handle = NativeMethods.SymbolSchema_GetPaintOpSchema(symbolHandle, 1);
      if (NativeMethods.PaintOpSchema_GetType(pop2Handle) != PaintOpType.Stroke)
        return null;
      Symbol simpleFillSymbol = new SimpleFillSymbol(pop2Handle, pop1Handle);
      simpleFillSymbol.Label = label;
      return simpleFillSymbol;
    }

    /// <summary>
    /// Expects the first paint operation to be a stroke or line marker; the assert only checks this in
    /// debug builds.
    /// </summary>
    private static Symbol CreateLineSymbol(string label, IntPtr symbolHandle)
    {
      IntPtr paintOpHandle = NativeMethods.SymbolSchema_GetPaintOpSchema(symbolHandle, 0);
      PaintOpType type = NativeMethods.PaintOpSchema_GetType(paintOpHandle);
      Debug.Assert(type == PaintOpType.Stroke || type == PaintOpType.LineMarker);
      Symbol symbol = new LineSymbol(paintOpHandle);
      symbol.Label = label;
      return symbol;
    }

    /// <summary>
    /// Expects the first paint operation to be an image marker; the assert only checks
    /// this in debug builds.
    /// </summary>
    private static Symbol CreatePictureMarkerSymbol(string label, IntPtr symbolHandle)
    {
      IntPtr paintOpHandle = NativeMethods.SymbolSchema_GetPaintOpSchema(symbolHandle, 0);
      PaintOpType type = NativeMethods.PaintOpSchema_GetType(paintOpHandle);
      Debug.Assert(type == PaintOpType.ImageMarker);
      Symbol symbol = new PictureMarkerSymbol(paintOpHandle);
      symbol.Label = label;
      return symbol;
    }

    /// <summary>
    /// Returns a new color value from a base color using the transparency indicated.
    /// </summary>
    /// <param name="baseColor">Color to return with a transparency indicator added to its alpha value.</param>
    /// <param name="alpha">The alpha value of the new color value: 0 is transparent, 255 is opaque.</param>
    /// <returns>A new color value from a base color using the alpha percentage indicated.</returns>
    public static Color CreateColorWithAlpha(Color baseColor, int alpha)
    {
      // Opaque input returns the base colour unchanged, so known and named colours keep their
      // identity.
      if (alpha == 255) return baseColor;
      // Replaces the alpha byte and keeps the RGB bits. For example, alpha 128 on 0xFF336699 gives
      // 0x80336699. The alpha is not range-checked, and bits above the low byte spill past bit 31.
      return Color.FromArgb((alpha << 24) | (baseColor.ToArgb() & 0x00FFFFFF));
    }

    /// <summary>
    /// Returns a new color value from a base color using the percentage of transparency indicated.
    /// </summary>
    /// <param name="baseColor">Color to return with a transparency indicator added to its alpha value.</param>
    /// <param name="transparency">Percentage of transparency, from 0 to 100. 0 means there is no
    /// transparency, 100 means that the object is fully transparent.</param>
    /// <returns>A new color value from a base color using the transparency percentage indicated.</returns>
    public static Color CreateColorWithTransparency(Color baseColor, short transparency)
    {
      // Only 0 to 100 inclusive is accepted; anything outside that range throws before any colour
      // is built.
      if(transparency < 0 || transparency > 100)
        throw new ArgumentOutOfRangeException("transparency", Resources.ArgumentException_InvalidPercentage);
      // Integer division truncates. For example, 25 gives 255 * 75 / 100 = 191, 100 gives 0, and 0
      // gives 255, which returns the base colour.
      short alpha = Convert.ToInt16((255 * (100 - transparency)) / 100);
      if (alpha == 255) return baseColor;
      return Color.FromArgb((alpha << 24) | (baseColor.ToArgb() & 0x00FFFFFF));
    }

    /// <summary>
    /// Gets or sets the label used for this symbol in the legend associated with the layer.
    /// </summary>
    /// <value>The label for this symbol.</value>
    public string Label
    {
      // Only the factory methods in this class set the label; callers can read it but not change
      // it.
      get; private set;
    }

    /// <summary>
    /// Gets the fringe size in pixel for this symbol implementation.
    /// </summary>
    /// <value>The fringe size for this symbol.</value>
    /// <remarks>
    /// Subclasses may override this property to return a value different than zero.
    /// </remarks>
    public virtual int FringeSize
    {
      get { return 0; }
    }

    /// <summary>
    /// Draws the specified geometry.
    /// </summary>
    /// <param name="mapSurface">Map surface to use to draw the geometry.</param>
    /// <param name="geometry">Geometry to draw, based on the feature's geometry.</param>
    /// <remarks>
    /// <para>
    /// The base implementation draws nothing; derived classes override this method to draw the
    /// geometry types they support.
    /// </para>
    /// <para>
    /// Use this method if you will be drawing operations involving feature geometry without a corresponding
    /// displayed feature; for example to draw a selected or query geometry.
    /// </para>
    /// </remarks>
    public virtual void Draw(MapSurface mapSurface, IGeometry geometry)
    {
    }

    /// <summary>
    /// Draws the specified point.
    /// </summary>
    /// <param name="mapSurface">Map surface to use to draw the point.</param>
    /// <param name="coordinate">Coordinate to draw.</param>
    public virtual void DrawPoint(MapSurface mapSurface, Coordinate coordinate)
    {
    }

    /// <summary>
    /// Draws the specified collection of points.
    /// </summary>
    /// <param name="mapSurface">Map surface to use to draw the points.</param>
    /// <param name="coordinates">Collection of coordinates to draw.</param>
    public virtual void DrawMultipoint(MapSurface mapSurface, ICollection<Coordinate> coordinates)
    {
    }

    /// <summary>
    /// Draws a segment using a line symbol.
    /// </summary>
    /// <param name="mapSurface">Map surface to use to draw the line.</param>
    /// <param name="coordinate1">Coordinate of the start point of the line.</param>
    /// <param name="coordinate2">Coordinate of the end point of the line.</param>
    public virtual void DrawLine(MapSurface mapSurface, Coordinate coordinate1, Coordinate coordinate2)
    {
    }

    /// <summary>
    /// Draws a group of line symbols to connect the specified sequence of coordinates.
    /// </summary>
    /// <param name="mapSurface">Map surface to use to draw the line.</param>
    /// <param name="coordinates">Collection of geometry points.</param>
    public virtual void DrawLine(MapSurface mapSurface, ICollection<Coordinate> coordinates)
    {
    }

    /// <summary>
    /// Draws a polygon with the specified coordinates using this symbol.
    /// </summary>
    /// <param name="mapSurface">Map surface to use to draw the area.</param>
    /// <param name="coordinates">Collection of geometry points.</param>
    public virtual void DrawArea(MapSurface mapSurface, ICollection<Coordinate> coordinates)
    {
    }

    /// <summary>
    /// Draws the specified text.
    /// </summary>
    /// <param name="mapSurface">Map surface to use to draw the text.</param>
    /// <param name="coordinate">Coordinate to draw.</param>
    /// <param name="text">Text to draw.</param>
    public virtual void DrawText(MapSurface mapSurface, Coordinate coordinate, string text)
    {
    }

    /// <summary>
    /// Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
    /// </summary>
    public void Dispose()
    {
      // Derived classes release their resources in Dispose(bool); suppressing finalization skips a
      // finalizer pass for this object.
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Releases the unmanaged resources used by the <see cref="T:ESRI.ArcGIS.Mobile.FeatureCaching.Symbol"/> class and optionally disposes
    /// of the managed resources and their associated memory.
    /// </summary>
    /// <param name="disposing">true to release both the managed and unmanaged resources; false to release only the unmanaged resources.</param>
    protected virtual void Dispose(bool disposing)
    {
    }
  }
}
