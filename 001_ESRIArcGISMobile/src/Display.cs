using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Native;
using ESRI.ArcGIS.Mobile.CoreApi;

using Envelope = ESRI.ArcGIS.Mobile.Geometries.Envelope;
using Point = System.Drawing.Point;
using Rectangle = System.Drawing.Rectangle;
using Polyline = ESRI.ArcGIS.Mobile.Geometries.Polyline;
using Polygon = ESRI.ArcGIS.Mobile.Geometries.Polygon;
using MultiPoint = ESRI.ArcGIS.Mobile.Geometries.Multipoint;
using SolidBrush = System.Drawing.SolidBrush;

namespace ESRI.ArcGIS.Mobile
{
  /// <summary>
  /// This class is used to draw vector based graphic objects onto the map. 
  /// </summary>
  public sealed class Display : IDisposable
  {
    #region Constructor / destructor

    /// <summary>
    /// Creates a canvas of its own through the native map, so the map must already have a native
    /// handle when this runs.
    /// </summary>
    internal Display(IMap ownerMap)
    {
      OwnerMap = ownerMap;
      Setup(IntPtr.Zero);
    }

    /// <summary>
    /// Shares a canvas made elsewhere; Setup adds a reference, so the caller keeps its own
    /// reference and must still release it.
    /// </summary>
    internal Display(IMap ownerMap, IntPtr canvasHandle)
    {
      OwnerMap = ownerMap;
      Setup(canvasHandle);
    }

    /// <summary>
    /// The finalizer releases only the native canvas reference. The cached Graphics is a managed
    /// object and is left to its own finalizer.
    /// </summary>
    ~Display()
    {
      if (m_canvasHandle != IntPtr.Zero)
      {
        NativeMethods.Canvas_Release(m_canvasHandle);
        m_canvasHandle = IntPtr.Zero;
      }
    }

    /// <summary>
    /// Any canvas held before is released first, so calling this again swaps canvases without
    /// leaking a reference. A handle passed in gets one extra reference; a zero handle makes the
    /// map create a canvas. On failure the handle stays zero, m_rect keeps its old value and every
    /// later draw call gets a zero canvas.
    /// </summary>
    private bool Setup(IntPtr canvasHandle)
    {
      // Only the native reference is dropped here. The handle is overwritten on both branches
      // below, so it does not need resetting to zero.
      if (m_canvasHandle != IntPtr.Zero)
      {
        NativeMethods.Canvas_Release(m_canvasHandle);
      }

      if (canvasHandle != IntPtr.Zero)
      {
        m_canvasHandle = canvasHandle;
        NativeMethods.Canvas_AddRef(m_canvasHandle);
      }
      else
      {
        m_canvasHandle = NativeMethods.Map_CreateCanvas(NativeMap.Handle, true);
      }

      // create the canvas instance and fail if it cannot be created
      if (m_canvasHandle == IntPtr.Zero)
      {
        return false;
      }
      
      // update the display rectangle
      m_rect = new Rectangle(0, 0, NativeMethods.Canvas_GetWidth(m_canvasHandle), NativeMethods.Canvas_GetHeight(m_canvasHandle));

      return true;
    }

    #endregion

    #region Properties

    internal IntPtr Canvas
    {
      get
      {
        return m_canvasHandle;
      }
    }

    /// <summary>
    /// A window handle (HDC) to the drawing display.
    /// </summary>
    public IntPtr Handle
    {
      get
      {
        // Each read asks the native canvas again. With a zero canvas handle the result comes from
        // the native side.
        return NativeMethods.Canvas_GetGDIHandle(m_canvasHandle);
      }
    }

    /// <summary>
    /// The graphic session associated with the Display.
    /// </summary>
    public System.Drawing.Graphics Graphics
    {
      get
      {
        // Created on first use and reused until Cleanup. It stays tied to the device context that
        // was current when it was created.
        if (m_graphics == null)
        {
          m_graphics = System.Drawing.Graphics.FromHdc(Handle);
        }

        return m_graphics;
      }
    }

    /// <summary>
    /// The Graphics is disposed before the canvas is released because it wraps the canvas device
    /// context. Both fields are reset, so a second call does nothing.
    /// </summary>
    internal void Cleanup()
    {
      if (m_graphics != null) 
      {
        m_graphics.Dispose();
        m_graphics = null;
      }

      if (m_canvasHandle != IntPtr.Zero)
      {
        NativeMethods.Canvas_Release(m_canvasHandle);
        m_canvasHandle = IntPtr.Zero;
      }
    }

    #endregion

    #region Public properties

    /// <summary>
    /// The map which this Display is associated with and used by a draw operation at the moment. WARNING: It is
    /// considered beest practrice to use the <see cref="OwnerMap"/> property instead.
    /// </summary>
    [Obsolete("Use the Sender object instead or use the methods from the display object if available")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public Map Map
    {
      get
      {
        return OwnerMap as Map;
      }
    }

    /// <summary>
    /// The IMap owner reference which this Display is associated with.
    /// </summary>
    public IMap OwnerMap { get; private set; }

    #endregion

    #region NativeMap related
    private NativeMapHandle NativeMap
    {
      get
      {
        // The cast throws InvalidCastException if OwnerMap does not also implement IIMap. Every
        // member that converts or draws through the map goes through here.
        return ((IIMap)OwnerMap).NativeMap;
      }
    }
    #endregion

    /// <summary>
    /// The spatial extent of the map at the moment when the draw operation has started.
    /// </summary>
    /// <remarks>
    /// <note>
    /// This property returns the same value as the <see cref="GetExtent"/> method.
    /// </note>
    /// </remarks>
    public Envelope Extent
    {
      get
      {
        // This goes through the owner map, while GetExtent goes straight to the native map; both
        // read the map's current view.
        return OwnerMap.Extent;
      }
    }
       
    /// <summary>
    /// A rectangle delimiting the bounds of the drawing display.
    /// </summary>
    public System.Drawing.Rectangle ClientRectangle
    {
      get
      {
        return m_rect;
      }
    }

    /// <summary>
    /// Indicates whether the current draw instance has been canceled.
    /// </summary>
    [Obsolete("Use DrawingCanceled instead.")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public bool DrawingCancelled
    {
      get
      {
        return DrawingCanceled;
      }
    }

    /// <summary>
    /// Indicates whether the current draw instance has been canceled.
    /// </summary>
    public bool DrawingCanceled
    {
      get
      {
        return NativeMethods.Map_GetDrawingCanceled(NativeMap.Handle);
      }
    }

    /// <summary>
    /// Returns the current spatial extent of the map (i.e. the current view).
    /// </summary>
    /// <returns>The current <see cref="Envelope"/> of the map.</returns>
    public Envelope GetExtent()
    {
      return NativeMap.GetExtent();
    }

    /// <summary>
    /// Converts the given screen coordinates (in pixels) into map units.
    /// </summary>
    /// <param name="x">The x-coordinate on the screen in pixels</param>
    /// <param name="y">The y-coordinate on the screen in pixels</param>
    /// <returns>The converted point in map's coordinate system</returns>
    public Coordinate ToMap(int x, int y)
    {
      Point clientPoint = new Point(x, y);
      return ToMap(clientPoint);
    }

    /// <summary>
    /// Converts the given screen point (in pixels) into map units.
    /// </summary>
    /// <param name="screenPoint">A point in screen coordinates.</param>
    /// <returns>The converted coordinate in map's coordinate system</returns>
    public Coordinate ToMap(Point screenPoint)
    {
      return NativeMap.ToMap(screenPoint);
    }

    /// <summary>
    /// Converts the given screen rectangle (in pixels) into map units.
    /// </summary>
    /// <param name="screenExtent">A rectangle in screen coordinates.</param>
    /// <returns>The converted envelope in map's coordinate system</returns>
    public Envelope ToMap(Rectangle screenExtent)
    {
      return NativeMap.ToMap(screenExtent);
    }

    /// <summary>
    /// Converts the given screen distance (in pixels) into map units. 
    /// </summary>
    /// <param name="screenDistance">The screen distance (in pixels) to be converted.</param>
    /// <returns>The converted distance in map units.</returns>
    public double ToMap(int screenDistance)
    {
      return NativeMap.ToMap(screenDistance);
    }

    /// <summary>
    /// Converts the given coordinates from map units into screen's coordinate system (i.e. screen pixels).
    /// </summary>
    /// <param name="mapCoordinate">A <see cref="Coordinate"/> in the map's coordinate system.</param>
    /// <returns>
    /// A <see cref="Point"/> on the screen in pixels.<br />
    /// Returns <see cref="Point.Empty" /> if the mapCoordinate is empty or null.
    /// </returns>
    /// <example>
    ///   <code language="cs" title="Converting map coordinates to screen coordinates">
    ///     Coordinate mapCoordinate = new Coordinate(1234, 5678);
    ///     Point screenCoordinate = display.ToClient(mapCoordinate);
    ///   </code>
    /// </example>
    public Point ToClient(Coordinate mapCoordinate)
    {
      // Null and empty give (0,0), which is a real pixel position, so callers cannot tell it apart
      // from a point at the top-left corner.
      if (mapCoordinate == null || mapCoordinate.IsEmpty)
      {
        return Point.Empty;
      }
      double x = mapCoordinate.X;
      double y = mapCoordinate.Y;

      return NativeMap.ToClient(x, y);
    }

    /// <summary>
    /// Converts a given <see cref="Envelope"/> from map units into screen's coordinate system (i.e. screen pixels).
    /// </summary>
    /// <param name="extent">An <see cref="Envelope"/> in map units.</param>
    /// <returns>
    /// A <see cref="Rectangle"/> object in pixels on the screen.<br />
    /// Returns <see cref="Rectangle.Empty" /> if the extent is empty.
    /// </returns>
    /// <exception cref="ArgumentNullException"><paramref name="extent"/> is a null reference</exception>
    /// <example>
    ///   <code language="cs" title="Converting an extent to screen coordinates">
    ///     Envelope extent = new Envelope(new Coordinate(2565000, 1145000), new Coordinate(2567000, 1149000));
    ///     Rectangle screenRect = display.ToClient(extent);
    ///   </code>
    /// </example>
    public Rectangle ToClient(Envelope extent)
    {
      // Unlike the coordinate overload, a null extent throws here and only an empty one gives
      // Rectangle.Empty.
      if (extent == null)
      {
        throw new ArgumentNullException("extent");
      }
      else if (extent.IsEmpty)
      {
        return Rectangle.Empty;
      }
      else
      {
        return NativeMap.ToClient(extent);
      }
    }

    /// <summary>
    /// Converts the given distance from map units into screen's coordinate system (i.e. screen pixels).
    /// </summary>
    /// <param name="mapDistance">A distance parameter in map units (can be of type double)</param>
    /// <returns>The distance in pixels on the screen</returns>
    public int ToClient(double mapDistance)
    {
      return NativeMap.ToClient(mapDistance);
    }

    /// <summary>
    /// Gets an image containing a screen shot of what has been drawn into the display until now.
    /// </summary>
    /// <returns></returns>
    public MapImage GetMapImage()
    {
      // The MapImage is built from the native image and then our own reference is released. This
      // only holds if the MapImage constructor takes a reference of its own.
      IntPtr hImage = NativeMethods.Canvas_GetImage(m_canvasHandle);
      if (hImage == IntPtr.Zero)
      {
        return null;
      }
      // Returns null when the canvas cannot provide an image.
      MapImage image = new MapImage(hImage);
      NativeMethods.Image_Release(hImage);
      return image;
    }

    /// <summary>
    /// Gets an image (i.e. <see cref="Bitmap"/>) containing a screenshot of what has been drawn onto the display until now.<br />
    /// The size parameters define the boundaries of the screenshot.
    /// </summary>
    /// <param name="rect">A <see cref="Rectangle"/> delimiting the size and the position of the screenshot.</param>
    /// <returns>A <see cref="Bitmap"/> instance.</returns>
    public Bitmap GetBitmap(Rectangle rect)
    {
      // Create bitmap
      Bitmap returnImage = new Bitmap(rect.Width, rect.Height, PixelFormat.Format24bppRgb);

      // copy the DIB data into the bitmap
      using (Graphics gr = System.Drawing.Graphics.FromImage(returnImage))
      {
        // The HDC has to be released before the Graphics is disposed. An exception in BitBlt would
        // skip ReleaseHdc.
        IntPtr graphHandle = gr.GetHdc();
        // BitBlt the DIB data from the HDC to the GDIs HDC with the correct size
        WindowsApi.BitBlt(graphHandle, 0, 0, rect.Width, rect.Height, Handle, rect.Left, rect.Top, (uint)WindowsApi.TernaryRasterOperations.SRCCOPY);
        gr.ReleaseHdc(graphHandle);
      }

      return returnImage;
    }

    #region Draw geometries

    #region Draw point

    /// <summary>
    /// Draws a point with specified pen, brush, size.
    /// </summary>
    /// <param name="pen">If the pen is null, then no outline is drawn. Otherwise the pen is used for drawing 
    /// the outline of the point.</param>
    /// <param name="brush">If the brush is null, then the point is not filled with any color. Otherwise the brush is
    /// used for filling the point.</param>
    /// <param name="size">The size of the point in pixels (used for both width and height).</param>
    /// <param name="coordinate"><see cref="Coordinate">Coordinate</see> at which the point will be drawn on the map.</param>
    public void DrawPoint(Pen pen, SolidBrush brush, int size, Coordinate coordinate)
    {
      // Size 0 is not rejected here, but it converts to a map distance of 0 and is then dropped by
      // the check below.
      if (coordinate == null || coordinate.IsEmpty || size < 0)
      {
        return;
      }
      // The pixel size becomes a map distance so the point can be drawn as an ellipse around the
      // coordinate in map units. Example: 6 px at 2 map units per pixel gives 12.
      double sizeMap = 0;
      NativeMethods.Map_ConvertDistanceToMap(NativeMap.Handle, ref sizeMap, size);
      if (sizeMap <= 0)
      {
        return;
      }
      // A zero-size envelope at the point, grown by the map distance, so the ellipse is centred on
      // the coordinate.
      Envelope boundary = new Envelope(coordinate, coordinate);
      boundary.Resize(sizeMap, sizeMap);
      DrawEllipse(pen, brush, boundary);
    }

    /// <summary>
    /// Draws the specified <see cref="Geometries.Point"/>.
    /// </summary>
    /// <param name="pen">The pen.</param>
    /// <param name="brush">The brush.</param>
    /// <param name="size">The size.</param>
    /// <param name="point">The point.</param>
    public void DrawPoint(Pen pen, SolidBrush brush, int size, Geometries.Point point)
    {
      if (point == null)
      {
        throw new ArgumentNullException("point");
      }
      DrawPoint(pen, brush, size, point.Coordinate);
    }
    #endregion

    #region Draw multiple points (MultiPoint or collection of coordinates)
    /// <summary>
    /// Draws multiple points.
    /// </summary>
    /// <param name="pen">If the pen is null, then no outline is drawn. Otherwise the pen is used for drawing 
    /// the outline of each point.</param>
    /// <param name="brush">If the brush is null, then no fill color is drawn into the point. Otherwise the brush is used for
    /// filling the point geometry.</param>
    /// <param name="size">The size of each point in pixel (used for both width and height).</param>
    /// <param name="points">The <see cref="MultiPoint"/> which can be reused from any kind of geometry containing points
    /// (e. g. <see cref="ESRI.ArcGIS.Mobile.Layers.FeatureLayer">FeatureLayer</see> contains methods to retrieve the desired point geometries
    /// as one single multipoint.)</param>
    public void DrawMultipoint(Pen pen, SolidBrush brush, int size, MultiPoint points)
    {
      if (points == null)
      {
        throw new ArgumentNullException("points");
      }
      // Every coordinate of every part is drawn as its own ellipse. Empty coordinates are skipped
      // inside DrawPoint.
      IList<CoordinateCollection> parts = points.Parts;
      foreach (CoordinateCollection group in parts)
      {
        foreach (Coordinate coordinate in group)
        {
          DrawPoint(pen, brush, size, coordinate);
        }
      }
    }

    /// <summary>
    /// Draws multiple points.
    /// </summary>
    /// <param name="pen">If the pen is null, then no outline is drawn. Otherwise the pen is used for drawing 
    /// the outline of each point.</param>
    /// <param name="brush">If the brush is null, then no fill color is drawn into the point. Otherwise the brush is used for
    /// filling the point geometry.</param>
    /// <param name="size">The size of each point in pixel (used for both width and height).</param>
    /// <param name="coordinates">The collection with <see cref="Coordinate"/> elements.</param>
    public void DrawMultipoint(Pen pen, SolidBrush brush, int size, ICollection<Coordinate> coordinates)
    {
      if (coordinates == null)
      {
        throw new ArgumentNullException("coordinates");
      }
      // Null elements are skipped quietly by DrawPoint instead of throwing.
      foreach (Coordinate coordinate in coordinates)
      {
        DrawPoint(pen, brush, size, coordinate);
      }
    }
    #endregion

    #region Draw line

    /// <summary>
    /// Draws a line with the specified pen additionally using start and end coordinates.
    /// </summary>
    /// <param name="pen">The <see cref="Pen"/> used to draw the line.<br />
    /// This method draws nothing if <paramref name="pen"/> is null or if the coordinates are empty or null.
    /// </param>
    /// <param name="startCoordinate">The <see cref="Coordinate"/> instance containing the start values of the line in map coordinates.</param>
    /// <param name="endCoordinate">The <see cref="Coordinate"/> instance containing the end values of the line in map coordinates.</param>
    /// <exception cref="ArgumentNullException"><paramref name="startCoordinate"/> is a null reference<br />
    /// <paramref name="endCoordinate"/> is a null reference</exception>
    public void DrawLine(Pen pen, Coordinate startCoordinate, Coordinate endCoordinate)
    {
      if (startCoordinate == null)
      {
        throw new ArgumentNullException("startCoordinate");
      }
      if (endCoordinate == null)
      {
        throw new ArgumentNullException("endCoordinate");
      }

      // Null coordinates throw, but a null pen or an empty coordinate just draws nothing.
      if (pen == null || startCoordinate.IsEmpty || endCoordinate.IsEmpty)
      {
        return;
      }

      double x = startCoordinate.X;
      double y = startCoordinate.Y;
      Point start = Point.Empty;
      NativeMethods.Map_ConvertPointToScreen(NativeMap.Handle, ref start, ref x, ref y);

      x = endCoordinate.X;
      y = endCoordinate.Y;
      Point end = Point.Empty;
      NativeMethods.Map_ConvertPointToScreen(NativeMap.Handle, ref end, ref x, ref y);

      // Coordinates are converted before the pen is installed. If the pen cannot be created, the
      // canvas keeps whatever pen it had before.
      if (!InstallPen(pen))
      {
        return;
      }

      NativeMethods.Canvas_DrawLine(m_canvasHandle, ref start, ref end);
    }
    #endregion

    #region Draw envelope
    /// <summary>
    /// Draws the specified <see cref="Envelope"/>.<br />
    /// This method draws nothing if <paramref name="pen"/> is null and <paramref name="brush"/> is null or 
    /// if the <paramref name="envelope"/> is empty.
    /// </summary>
    /// <param name="pen">If the pen is null, then no outline is drawn. Otherwise the pen is used for drawing 
    /// the outline of the geometry.</param>
    /// <param name="brush">If the brush is null, then the geometry is not filled with any color. Otherwise the brush is
    /// used for filling the geometry.</param>
    /// <param name="envelope">The <see cref="Envelope">Envelope</see> that defines the boundaries of the rectangle to be drawn.</param>
    /// <exception cref="ArgumentNullException"><paramref name="envelope"/> is a null reference</exception>
    public void DrawEnvelope(Pen pen, SolidBrush brush, Envelope envelope)
    {
      if (envelope == null)
      {
        throw new ArgumentNullException("envelope");
      }
      else if (envelope.IsEmpty || (pen == null && brush == null))
      {
        return;
      }

      // get and convert rectangle extent data to screen
      CoreEnvelope rect = new CoreEnvelope();
      // Conversion comes first so the envelope is checked before any pen or brush state changes.
      NativeMethods.Map_ConvertRectToScreen(NativeMap.Handle, rect, envelope, true);

      // The pen is installed even when brush creation later fails, so canvas state can change
      // without anything being drawn.
      if (!InstallPen(pen) || !InstallBrush(brush))
      {
        return; // fail silently
      }
      
      // fill the rect
      if (brush != null)
      {
        NativeMethods.Canvas_FillRectangle(m_canvasHandle, rect);
      }

      // stroke the rect
      if (pen != null)
      {
        NativeMethods.Canvas_DrawRectangle(m_canvasHandle, rect);
      }
    }
    #endregion

    #region Draw ellipse
    /// <summary>
    /// Draws the specified <see cref="Envelope"/>.<br />
    /// This method draws nothing if <paramref name="pen"/> is null and <paramref name="brush"/> is null or 
    /// if the <paramref name="envelope"/> is empty.
    /// </summary>
    /// <param name="pen">If the pen is null, then no outline is drawn. Otherwise the pen is used for drawing 
    /// the outline of the geometry.</param>
    /// <param name="brush">If the brush is null, then the geometry is not filled with any color. Otherwise the brush is
    /// used for filling the geometry.</param>
    /// <param name="envelope">The <see cref="Envelope">Envelope</see> that defines the boundaries of the ellipse to be drawn.</param>
    /// <exception cref="ArgumentNullException"><paramref name="envelope"/> is a null reference</exception>
    public void DrawEllipse(Pen pen, SolidBrush brush, Envelope envelope)
    {
      if (envelope == null)
      {
        throw new ArgumentNullException("envelope");
      }
      else if (envelope.IsEmpty || (pen == null && brush == null))
      {
        return;
      }

      // get and convert rectangle extent data to screen
      CoreEnvelope circle = new CoreEnvelope();
      NativeMethods.Map_ConvertRectToScreen(NativeMap.Handle, circle, envelope, true);

      if (!InstallPen(pen) || !InstallBrush(brush))
      {
        return; // fail silently
      }
       
      // Fill before stroke, as in DrawEnvelope, so the outline stays visible.
      if (brush != null)
      {
        NativeMethods.Canvas_FillEllipse(m_canvasHandle, circle);
      }

      if (pen != null)
      {
        NativeMethods.Canvas_DrawEllipse(m_canvasHandle, circle);
      }
    }
    #endregion

    #region Draw polyline

    /// <summary>
    /// Returns one screen point per coordinate, in enumeration order. Empty coordinates are not
    /// filtered out, and a null element throws NullReferenceException.
    /// </summary>
    private Point[] ConvertCoordinates(ICollection<Coordinate> coordinates)
    {
      Point[] point = new Point[coordinates.Count];
      int n = 0;
      double x, y;
      foreach (Coordinate coord in coordinates)
      {
        x = coord.X;
        y = coord.Y;
        NativeMethods.Map_ConvertPointToScreen(NativeMap.Handle, ref point[n], ref x, ref y);
        n++;
      }
      return point;
    }

    /// <summary>
    /// Draws the specified <see cref="Polyline"/> with the specified <see cref="Pen"/>.<br />
    /// This method draws nothing if the <paramref name="polyline"/> is empty or if the <paramref name="pen"/> is null.
    /// </summary>
    /// <param name="pen">The <see cref="Pen"/> that is used to draw the <paramref name="polyline"/>.</param>
    /// <param name="polyline">The <see cref="Polyline"/> instance that is drawn on the map.</param>
    /// <exception cref="ArgumentNullException"><paramref name="polyline"/> is a null reference</exception>
    public void DrawPolyline(Pen pen, Polyline polyline)
    {
      if (polyline == null)
      {
        throw new ArgumentNullException("polyline");
      }
      else if (polyline.IsEmpty || pen == null || !InstallPen(pen))
      {
        return;
      }

      // get each path and draw the polyline
      for (int i = 0; i < polyline.PartCount; i++)
      {
        CoordinateCollection part = polyline.GetPart(i);
        NativeMethods.Canvas_DrawPolyline(m_canvasHandle, 
          ConvertCoordinates(part), part.Count);
      }
    }

    /// <summary>
    /// Draws the specified collection of <see cref="Coordinate"/> instances with the specified <see cref="Pen"/>.<br />
    /// This method draws nothing if the <paramref name="pen"/> is null.
    /// </summary>
    /// <remarks>
    ///   WARNING: The collection of coordinates will be treated as a special polyline consisting of only one part.
    /// </remarks>
    /// <param name="pen">The <see cref="Pen"/> that is used to draw the <paramref name="coordinates"/> as polyline.</param>
    /// <param name="coordinates">A collection of coordinates which will be drawn as polyline into the map.</param>
    /// <exception cref="ArgumentNullException"><paramref name="coordinates"/> is a null reference</exception>
    public void DrawPolyline(Pen pen, ICollection<Coordinate> coordinates)
    {
      if (coordinates == null)
      {
        throw new ArgumentNullException("coordinates");
      }
      if (pen == null)
      {
        return;
      }

      if (!InstallPen(pen))
      {
        return;
      }

      NativeMethods.Canvas_DrawPolyline(m_canvasHandle, ConvertCoordinates(coordinates), coordinates.Count);
    }
    #endregion

    #region Draw polygon

    /// <summary>
    /// Draws a <see cref="Polygon"/> instance which can consist of multiple parts.
    /// </summary>
    /// <remarks>
    /// <para>
    ///   If a <see cref="Polygon"/> has multiple parts in its geometry then it must describe a donut or a polygon
    ///   that consists of a hole or multiple holes which must not be filled then and the geometry must be defined
    ///   correctly as donut or polygon with holes.
    /// </para>
    /// <para>
    ///   To calculate the holes correctly, the polygon needs topologically correct parts which either fully surround the map
    ///   or are fully in a hole.
    /// </para>
    /// <para>
    ///   You can imagine that it is important to draw polygons with holes with only one call of this method as each single
    ///   hole must be smaller than the parent.
    /// </para>
    /// </remarks> 
    /// <param name="pen">If the pen is null, then no outline is drawn. Otherwise the pen is used for drawing 
    /// the outline of the geometry.</param>
    /// <param name="brush">If the brush is null, then the geometry is not filled with any color. Otherwise the brush is
    /// used for filling the geometry.</param>
    /// <param name="polygon">The <see cref="Polygon"/> that needs to be drawn.</param>
    /// <exception cref="ArgumentNullException"><paramref name="polygon"/> is a null reference</exception>
    public void DrawPolygon(Pen pen, SolidBrush brush, Polygon polygon)
    {
      if (polygon == null)
      {
        throw new ArgumentNullException("polygon");
      }
      else if (polygon.IsEmpty || (pen == null && brush == null))
      {
        return;
      }

      // install pen and brush
      if (!InstallPen(pen) || !InstallBrush(brush))
      {
        return;
      }

      // prepare polygon
      using (SuperPolygonHandle hSuperPolygon = NativeMethods.SuperPolygon_Create())
      {
        // Pen and brush have already been installed by this point, so an early return leaves them
        // changed.
        if (hSuperPolygon.IsInvalid)
        {
          return;
        }

        // determine the parts of the polygon
        for (int i = 0; i < polygon.PartCount; i++)
        {
          CoordinateCollection part = polygon.GetPart(i);
          NativeMethods.SuperPolygon_AddPart(hSuperPolygon, 
            ConvertCoordinates(part), part.Count);
        }

        // fill the polygon
        if (brush != null)
        {
          NativeMethods.Canvas_FillSuperPolygon(m_canvasHandle, hSuperPolygon);
        }
        
        // stroke the polygon
        if (pen != null)
        {
          NativeMethods.Canvas_DrawSuperPolygon(m_canvasHandle, hSuperPolygon);
        }
      }
    }

    /// <summary>
    /// Draws the specified <see cref="Coordinate"/> instances as one ring (polygon) which is always drawn filled.
    /// If the polygon is self-intersecting it will be corrected automatically and is still filled then.
    /// </summary>
    /// <remarks>
    ///   <b>WARNING:</b> The polygon is created from the given coordinate values without any modification.
    /// </remarks>
    /// <param name="pen">If the pen is null, then no outline is drawn. Otherwise the pen is used for drawing 
    /// the outline of the polygon.</param>
    /// <param name="brush">If the brush is null, then the polygon is not filled with any color. Otherwise the brush is
    /// used for filling the polygon.</param>
    /// <param name="shell">The shell of the polygon as described in <see cref="Polygon.GetPart">Polygon.GetPart(int)</see>.</param>
    /// <exception cref="ArgumentNullException"><paramref name="shell"/> is a null reference</exception>
    /// <seealso cref="Polygon.GetPart">Polygon.GetPart(int)</seealso>
    /// <seealso cref="Polygon.AddPart(ESRI.ArcGIS.Mobile.Geometries.CoordinateCollection)">Polygon.AddPart(ESRI.ArcGIS.Mobile.Geometries.CoordinateCollection)</seealso>
    public void DrawPolygon(Pen pen, SolidBrush brush, ICollection<Coordinate> shell)
    {
      if (shell == null)
      {
        throw new ArgumentNullException("shell");
      }
      else if (pen == null && brush == null)
      {
        return;
      }

      if (!InstallPen(pen) || !InstallBrush(brush))
      {
        return;
      }

      // The shell is not checked for emptiness. An empty collection passes a zero count to the
      // native calls.
      Point[] shellPoints = ConvertCoordinates(shell);
      // fill the polygon
      if (m_brushColor != Color.Empty)
      {
        NativeMethods.Canvas_FillPolygon(m_canvasHandle, shellPoints, shell.Count);
      }
      
      // stroke the polygon
      if (m_penColor != Color.Empty)
      {
        NativeMethods.Canvas_DrawPolygon(m_canvasHandle, shellPoints, shell.Count);
      }
    }
    #endregion

    #region Draw generic geometry

    /// <summary>
    /// Draws the specified <see cref="IGeometry"/> instance.<br />
    /// Calls the respective Draw{Geometry} method for the containing geometry.<br />
    /// If the given geometry is null or empty then nothing will be drawn.
    /// </summary>
    /// <param name="pen">If the pen is null, then no outline is drawn. Otherwise the pen is used for drawing 
    /// the outline of the geometry.</param>
    /// <param name="brush">If the brush is null, then the geometry is not filled with any color. Otherwise the brush is
    /// used for filling the geometry.</param>
    /// <param name="pointSize">If geometry is of type <see cref="GeometryType.Point">Point</see> or 
    /// <see cref="GeometryType.Multipoint">MultiPoint</see> this parameter defines the size used for drawing the point(s). 
    /// For other geometries this parameter is not used.</param>
    /// <param name="geometry">
    ///   The geometry that will be drawn onto the display.
    /// </param>
    public void DrawGeometry(Pen pen, SolidBrush brush, int pointSize, IGeometry geometry)
    {
      if (geometry == null)
      {
        throw new ArgumentNullException("geometry");
      }
      else if (geometry.IsEmpty)
      {
        return;
      }

      // Geometry types not listed here are ignored without any error.
      switch (geometry.GeometryType)
      {
        case GeometryType.Point:
          DrawPoint(pen, brush, pointSize, ((Geometries.Point)geometry).Coordinate);
          break;

        case GeometryType.Multipoint:
          DrawMultipoint(pen, brush, pointSize, (MultiPoint)geometry);
          break;

        case GeometryType.Polyline:
          DrawPolyline(pen, (Polyline)geometry);
          break;

        case GeometryType.Polygon:
          DrawPolygon(pen, brush, (Polygon)geometry);
          break;

        case GeometryType.Envelope:
          DrawEnvelope(pen, brush, (Envelope)geometry);
          break;

        default:
          break;
      }
    }

    #endregion

    #endregion

    #region Draw MapImage

    /// <summary>
    /// Draws a given portion of <see cref="MapImage"/> to the Display.
    /// </summary>
    /// <param name="image">The <see cref="MapImage"/> instance.</param>
    /// <param name="sourceRect">A <see cref="Rectangle"/> defining the portion of the image to be cropped and drawn.</param>
    /// <param name="x">X-coordinate of the upper left corner where the image will be placed on the display.</param>
    /// <param name="y">Y-coordinate of the upper left corner where the image will be placed on the display.</param>
    /// <param name="transparency">A number between 0 (opaque) and 100 (fully transparent) indicating the level of transparency.</param>
    public void DrawMapImage(MapImage image, Rectangle sourceRect, int x, int y, short transparency)
    {
      if (image == null)
      {
        throw new ArgumentNullException("image");
      }

      // convert transparency percentage to alpha
      int alpha = 255 - Convert.ToInt32(transparency) * 255 / 100;
      if (alpha <= 0)
      {
        return; // this image is not visible at all
      }

      CoreEnvelope extent = new CoreEnvelope(sourceRect);

      Point drawingLocation = new Point(x, y);
      // Fully opaque images take the plain blit path. Anything else goes through the keyed path
      // with the alpha carried in the colour.
      if (alpha < 255)
      {
        // cut out the portion to be drawn in image coordinates
        // perform blitting onto the display (semi transparent)
        NativeMethods.Canvas_DrawKeyedImage(m_canvasHandle, image.CoreImageHandle, extent,
                                            new NativeMethods.CoreColor(0x00, 0x00, 0x00, unchecked((byte)alpha), false),
                                            ref drawingLocation);
      }
      else
      {
        // perform opaque blitting onto the display
        NativeMethods.Canvas_DrawOpaqueImage(m_canvasHandle, image.CoreImageHandle, extent, ref drawingLocation);  
      }
    }

    /// <summary>
    /// Draws a given portion of <see cref="MapImage"/> to the Display.
    /// </summary>
    /// <param name="image">The <see cref="MapImage"/> instance.</param>
    /// <param name="x">X-coordinate of the upper left corner where the image will be placed on the display.</param>
    /// <param name="y">Y-coordinate of the upper left corner where the image will be placed on the display.</param>
    /// <param name="transparency">A number between 0 (opaque) and 100 (fully transparent) indicating the level of transparency.</param>
    public void DrawMapImage(MapImage image, int x, int y, short transparency)
    {
      if (image == null)
      {
        throw new ArgumentNullException("image");
      }

      // The whole image is drawn, using the image's own size as the source rectangle.
      DrawMapImage(image, new Rectangle(0, 0, image.Width, image.Height), x, y, transparency);
    }

    #endregion

    #region Draw / Measure text

    #region Draw text

    /// <summary>
    /// Draws text into a window with the specified font.
    /// </summary>
    /// <param name="text">The string to draw.</param>
    /// <param name="font">The font to draw the text. If the Font is null, no text is drawn.</param>
    /// <param name="brush">The brush color to use to fill the text.</param>
    /// <param name="coordinate">The coordinates in the map where to draw the text.</param>
    /// <param name="align">The positioning of the coordinates with respect to the text itself.</param>
    [Obsolete]
    public void DrawText(string text, Font font, SolidBrush brush, Coordinate coordinate, TextAlignment align)
    {
      // A null brush becomes Color.Empty, which leaves the current text colour unchanged. Edge
      // colour Empty turns the outline off.
      DrawText(text, font, brush != null ? brush.Color : Color.Empty, Color.Empty, coordinate, align);
    }

    /// <summary>
    /// Draws text into a window with the specified font.
    /// </summary>
    /// <param name="text">The string to draw.</param>
    /// <param name="font">The font to draw the text. If the Font is null, no text is drawn.</param>
    /// <param name="textColor">The color to use to fill the text. If the color is Color.Empty, the current font color is not changed.</param>
    /// <param name="edgeColor">Edge color defines the color that is drawn around the text to significantly improve 
    /// the readability. If the color is Color.Empty, no edge color (border) is drawn.</param>
    /// <param name="coordinate">The coordinates in the map where to draw the text.</param>
    /// <param name="align">The positioning of the coordinates with respect to the text itself.</param>
    public void DrawText(string text, Font font, Color textColor, Color edgeColor, Coordinate coordinate, TextAlignment align)
    {
      if (coordinate == null)
      {
        throw new ArgumentNullException("coordinate");
      }
      else if (coordinate.IsEmpty)
      {
        return; // don't draw into the empty geometry
      }

      // install font arguments
      if (!InstallFont(font, textColor, edgeColor))
      {
        return;
      }

      // convert map coordinate to draw into screen coordinate
      double x = coordinate.X, y = coordinate.Y;
      Point location = Point.Empty;
      NativeMethods.Map_ConvertPointToScreen(NativeMap.Handle, ref location, ref x, ref y);

      Size size = Size.Empty;
      // If measuring fails, nothing is drawn rather than drawing text at a position that was never
      // aligned.
      if (!NativeMethods.Canvas_MeasureText(m_canvasHandle, text, ref size))
      {
        return;
      }

      // The screen point is treated as the top-left of the text and then shifted by the alignment.
      // Example: MiddleCenter with 40x12 text moves it by (-20, -6). An alignment not listed
      // leaves it as TopLeft.
      TextAlignment delta = align;
      switch (delta)
      {
        case TextAlignment.BottomCenter:
          location.X -= size.Width >> 1;
          location.Y -= size.Height;
          break;

        case TextAlignment.BottomLeft:
          location.Y -= size.Height;
          break;

        case TextAlignment.BottomRight:
          location.X -= size.Width;
          location.Y -= size.Height;
          break;

        case TextAlignment.MiddleCenter:
          location.X -= size.Width >> 1;
          location.Y -= size.Height >> 1;
          break;

        case TextAlignment.MiddleLeft:
          location.Y -= size.Height >> 1;
          break;

        case TextAlignment.MiddleRight:
          location.X -= size.Width;
          location.Y -= size.Height >> 1;
          break;

        case TextAlignment.TopCenter:
          location.X -= size.Width >> 1;
          break;

        case TextAlignment.TopLeft:
          break;

        case TextAlignment.TopRight:
          location.X -= size.Width;
          break;
      }

      // draw the text
      NativeMethods.Canvas_DrawText(m_canvasHandle, text, ref location);
    }

    #endregion

    #region Measure text

    /// <summary>
    /// Measures text using the specified font and returns the width and height of the string on the map.
    /// </summary>
    /// <param name="text">The string to measure.</param>
    /// <param name="font">The <see cref="Font"/> used for measuring string size.</param>
    /// <returns></returns>
    public TextSize MeasureText(string text, Font font)
    {
      // Passing m_edgeColor keeps the current edge colour, and Empty keeps the text colour, so
      // measuring changes only the font.
      if (!InstallFont(font, Color.Empty, m_edgeColor))
      {
        return TextSize.Empty;
      }

      Size size = Size.Empty;
      // The result of the measurement is ignored. On failure the size stays zero and the map size
      // comes out as zero.
      NativeMethods.Canvas_MeasureText(m_canvasHandle, text, ref size);

      // convert size to map coordinates
      TextSize mapSize = TextSize.Empty;
      // Width and height are converted separately with the same distance conversion, so the map's
      // x and y units are taken to be the same scale.
      mapSize.Width = NativeMethods.Map_ConvertDistanceToMap(NativeMap.Handle, size.Width);
      mapSize.Height = NativeMethods.Map_ConvertDistanceToMap(NativeMap.Handle, size.Height);

      return mapSize;        
    }

    #endregion

    #endregion

    #region Install/apply display arguments (pen, brush, font)

    #region Pen

    /// <summary>
    /// Installs the pen that can be then used for drawing geometries.
    /// </summary>
    /// <param name="pen"></param>
    /// <returns></returns>
    private bool InstallPen(Pen pen)
    {
      // check whether we need to change anything
      if (pen != null && pen.Color == m_penColor && pen.Width == m_penWidth)
      {
        // nothing has changed, return as it is
        return true;
      }

      // A null pen clears the cache to Empty and 0. This is what the DrawPolygon shell overload
      // relies on to skip the stroke.
      if (pen == null) // no pen - no outline colors for further drawing calls
      {
        m_penColor = System.Drawing.Color.Empty;
        m_penWidth = 0;
        NativeMethods.Canvas_SetPen(m_canvasHandle, IntPtr.Zero);
        return true;
      }

      // get new pen width
      float width = pen.Width;

      // now create and install the new pen as soon as it is needed
      using (PenHandle hNewPen = NativeMethods.Pen_Create(new NativeMethods.CoreColor(pen.Color), ref width, IntPtr.Zero))
      {
        // ensure we have created a pen successfully
        if (hNewPen.IsInvalid)
        {
          // The cache is left as it was, so the next call tries to create the pen again.
          return false;
        }

        // install the new pen
        NativeMethods.Canvas_SetPen(m_canvasHandle, hNewPen);
      }

      // backup previously used parameters for further drawing calls
      m_penColor = pen.Color;
      m_penWidth = width;
      return true;
    }
    #endregion

    #region Brush
    /// <summary>
    /// Same caching scheme as InstallPen, but keyed on colour only. A null brush sets the cached
    /// colour to Empty.
    /// </summary>
    private bool InstallBrush(SolidBrush brush)
    {
      // check whether we need to change anything
      if (brush != null && brush.Color == m_brushColor)
      {
        // nothing has changed, return as it is
        return true;
      }

      if (brush == null) // no brush - no fill color for further drawing calls
      {
        m_brushColor = System.Drawing.Color.Empty;
        NativeMethods.Canvas_SetBrush(m_canvasHandle, IntPtr.Zero);
        return true;
      }

      // now create and install the new brush as soon as it is needed
      using (BrushHandle hNewBrush = NativeMethods.Brush_Create(new NativeMethods.CoreColor(brush.Color)))
      {
        // ensure we have created a brush successfully
        if (hNewBrush.IsInvalid)
        {
          return false;
        }

        // install the new brush
        NativeMethods.Canvas_SetBrush(m_canvasHandle, hNewBrush);
      }

      // backup previously used parameters for further drawing calls
      m_brushColor = brush.Color;
      return true;
    }
    #endregion

    #region Font
    /// <summary>
    /// The colours are updated before the font is checked, so they change even if font creation
    /// fails. An Empty text colour means the text colour is left as it is; an Empty edge colour is
    /// passed on to the native side.
    /// </summary>
    private bool InstallFont(Font font, Color textColor, Color edgeColor)
    {
      // check whether we need to change anything
      if (textColor != Color.Empty && textColor != m_textColor)
      {
        m_textColor = textColor;
        NativeMethods.Canvas_SetTextColor(m_canvasHandle, new NativeMethods.CoreColor(textColor));
      }

      // update the edge color if it has changed since the last call
      if (edgeColor != m_edgeColor)
      {
        m_edgeColor = edgeColor;
        NativeMethods.Canvas_SetEdgeColor(m_canvasHandle, new NativeMethods.CoreColor(edgeColor));
      }

      // check whether we need to change the font
      if (object.Equals(font, m_font))
      {
        return true;
      }

      if (font == null)
      {
        m_font = font;
        NativeMethods.Canvas_SetFont(m_canvasHandle, IntPtr.Zero);
        return true;
      }

      float angle = 0f;
      // The HFONT made by ToHfont is not deleted here.
      if (!NativeMethods.QueryFontRotationAngle(ref angle, font.ToHfont(), true))
      {
        return false;
      }

      float size = font.Size;

      // now create and install the given font.
      using (FontHandle hNewFont = NativeMethods.Font_Create(font.Name, ref size,
        (font.Style & FontStyle.Bold) == FontStyle.Bold,
        (font.Style & FontStyle.Italic) == FontStyle.Italic,
        (font.Style & FontStyle.Underline) == FontStyle.Underline,
        (font.Style & FontStyle.Strikeout) == FontStyle.Strikeout,
        ref angle))
      {
        if (hNewFont.IsInvalid)
        {
          return false;
        }
        NativeMethods.Canvas_SetFont(m_canvasHandle, hNewFont);
      }

      return true;
    }
    #endregion

    #endregion

    #region IDisposable Members

    /// <summary>
    /// Performs application-defined tasks associated with freeing, releasing, or
    /// resetting unmanaged resources.
    /// </summary>
    public void Dispose()
    {
      // Dispose can be called more than once. After the first call, Cleanup is skipped and
      // finalization is suppressed.
      if (!this.m_disposed)
      {
        Cleanup();
        this.m_disposed = true;
        GC.SuppressFinalize(this);
      }
    }

    #endregion

    private IntPtr m_canvasHandle;             // handle for accessing the canvas object
    private System.Drawing.Rectangle m_rect;   // rectangle for the drawing display (canvas)
    private System.Drawing.Graphics m_graphics;// graphical session for this display
    private System.Drawing.Color m_penColor   = System.Drawing.Color.Empty;
    private System.Drawing.Color m_brushColor = System.Drawing.Color.Empty;
    private System.Drawing.Color m_textColor  = System.Drawing.Color.Empty;
    private System.Drawing.Color m_edgeColor  = System.Drawing.Color.Empty;
    private float m_penWidth        = 0f;
    private System.Drawing.Font m_font = null;
    private bool m_disposed;
  }
}
