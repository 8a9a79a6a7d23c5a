/*
 * Flashes an array of geometries on the map by toggling their visibility on a threading timer.
 * Flash stores the geometries and style, doubles the count so each flash has an on and an off
 * phase, hooks MapPaint and starts the timer. Each tick lowers a shared counter and repaints the
 * geometries' screen area, and MapPaint draws only while the counter is odd. When the counter
 * reaches zero, or on StopFlashing or Dispose, the timer is disposed, MapPaint is unhooked, a
 * visible flash is erased and the stored state is cleared.
 */
using System;
using System.Drawing;
using System.Threading;

using Geometries = ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.WinForms
{
  // Summary:
  //   Provides capabilities for drawing arrays of geometry on top of the Map..
  internal class GeometryFlasher : IDisposable
  {
    #region Private Members

    /// <summary>
    /// Used with Invoke so that timer ticks can repaint on the map's own thread.
    /// </summary>
    private delegate void MapRefreshHandler(Rectangle rect);

    private Map _map;
    private Timer _timer;
    private Geometries.IGeometry[] _geometryArray;
    private Pen _pen;
    private SolidBrush _brush;
    private int _pointSize;
    private int _count;
    private bool _disposed;
    private MapRefreshHandler _mapRefreshHandler;

    #endregion

    #region Public Events
    /// <summary>
    /// Raised when flashing of the Map starts.
    /// </summary>
    public event EventHandler FlashingStarted;
    /// <summary>
    /// Raised when flashing of the Map stops.
    /// </summary>
    public event EventHandler FlashingStopped;
    #endregion

    #region Constructors

    public GeometryFlasher(Map map)
    {
      if (map == null)
        throw new ArgumentNullException("map");

      _map = map;
      _mapRefreshHandler = new MapRefreshHandler(MapRefresh);
    }

    ~GeometryFlasher()
    {
      Dispose(false);
    }

    #endregion

    #region Public Members

    public void Flash(Pen pen, SolidBrush brush, int pointSize, int delay, int count, Geometries.IGeometry[] geometryArray)
    {
      if (geometryArray == null || geometryArray.Length < 1 || pointSize <= 0 || delay <= 0 || count <= 0)
        return;

      StopFlashing();

      lock (this)
      {
        _geometryArray = geometryArray;
        _pen = pen;
        _brush = brush;
        _pointSize = pointSize;

        // Example: count 2 gives 4; ticks bring it to 3 (drawn), 2 (erased), 1 (drawn), 0 (erased,
        // then stop).
        _count = (count << 1);
      }

      _map.MapPaint += new EventHandler<MapPaintEventArgs>(MapPaint);

      if (this.FlashingStarted != null)
        FlashingStarted(this, EventArgs.Empty);

      // Due time 0 makes the first tick run at once, so the first flash shows without waiting one
      // delay.
      _timer = new Timer(new TimerCallback(OnTimer), this, 0, delay);
    }

    public void StopFlashing()
    {
      Rectangle rect;
      int count;

      if (_timer != null)
      {
        _timer.Dispose();
        _timer = null;

        if (FlashingStopped != null)
          FlashingStopped(this, EventArgs.Empty);

        _map.MapPaint -= MapPaint;
      }

      lock (this)
      {
        // Zeroing the counter before the refresh makes MapPaint draw nothing, so a flash stopped
        // in its odd, visible phase gets erased.
        count = _count;
        _count = 0;
      }

      if ((count & 1) != 0)
      {
        rect = GetArea();
        if (!rect.IsEmpty)
          MapRefresh(rect);
      }

      lock (this)
      {
        _geometryArray = null;
        _pen = null;
        _brush = null;
        _pointSize = 0;
      }
    }

    #endregion

    #region Event Handlers

    private void OnTimer(object state)
    {
      Rectangle rect;
      int count;

      lock (this)
      {
        // Ticks run on thread-pool threads, so the decrement is done under the same lock as Flash
        // and MapPaint.
        count = --_count;
      }

      rect = GetArea();
      if (!rect.IsEmpty)
        MapRefresh(rect);

      if (count <= 0)
        StopFlashing();
    }

    private void MapPaint(object sender, MapPaintEventArgs e)
    {
      int count;
      Geometries.IGeometry[] geometryArray;

      lock (this)
      {
        count = _count;
        geometryArray = _geometryArray;
      }

      // An odd counter marks the visible phase; an even counter lets the repaint erase the
      // geometries.
      if ((count & 1) == 0 || (geometryArray == null))
        return;

      for (int i = 0; i < geometryArray.Length; i++)
      {
        Geometries.IGeometry geometry = geometryArray[i];
        switch (geometry.GeometryType)
        {
          case Geometries.GeometryType.Point:
            double distance = _map.ToMap(_pointSize);
            Geometries.Envelope rect = new Geometries.Envelope(((Geometries.Point)geometry).Coordinate, distance, distance);
            e.MapSurface.DrawEllipse(_pen, _brush, rect);
            break;

          case Geometries.GeometryType.Polyline:
            e.MapSurface.DrawPolyline(_pen, (Geometries.Polyline)geometry);
            break;

          case Geometries.GeometryType.Polygon:
            // Polygons and envelopes are filled with the brush and no outline; other geometry
            // types are not drawn.
            e.MapSurface.DrawPolygon(null, _brush, (Geometries.Polygon)geometry);
            break;

          case Geometries.GeometryType.Envelope:
            e.MapSurface.DrawEnvelope(null, _brush, (Geometries.Envelope)geometry);
            break;
        }
      }
    }

    #endregion

    #region Private Methods

    private void MapRefresh(Rectangle rect)
    {
      Map map;

      map = _map;
      // A timer thread marshals the call through Invoke; on the map's thread Update forces the
      // invalidated area to repaint at once.
      if (map.InvokeRequired)
        map.Invoke(_mapRefreshHandler, rect);
      else
      {
        map.Invalidate(rect);
        map.Update();
      }
    }

    private Rectangle GetArea()
    {
      int thickness;
      Geometries.IGeometry geometry;
      Geometries.Envelope extent;
      Rectangle rect, rect0;

      if (_geometryArray == null || _geometryArray.Length < 1)
        return Rectangle.Empty;

      thickness = (_pen != null) ? Convert.ToInt32(_pen.Width) : 0;

      geometry = _geometryArray[0];
      extent = geometry.Extent;
      rect = _map.ToClient(extent);

      switch (geometry.GeometryType)
      {
        case Geometries.GeometryType.Point:
          // Example: pen width 2 and point size 9 grow the rectangle by 6 on each side
          // horizontally and by 7 vertically, so an odd size is covered.
          rect.Inflate(thickness + (_pointSize >> 1), thickness + ((_pointSize + 1) >> 1));
          break;

        case Geometries.GeometryType.Polyline:
          rect.Inflate(thickness, thickness);
          break;
      }

      for (int n = 1; n < _geometryArray.Length; n++)
      {
        geometry = _geometryArray[n];
        extent = geometry.Extent;
        rect0 = _map.ToClient(extent);

        switch (geometry.GeometryType)
        {
          case Geometries.GeometryType.Point:
            rect0.Inflate(thickness + (_pointSize >> 1), thickness + ((_pointSize + 1) >> 1));
            break;

          case Geometries.GeometryType.Polyline:
            rect0.Inflate(thickness, thickness);
            break;
        }

        rect = Rectangle.Union(rect, rect0);
      }

      return rect;
    }
    #endregion

    #region IDisposable Members

    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing)
    {
      // Only an explicit Dispose stops flashing, and only once; the finalizer path does nothing.
      if (!_disposed && disposing)
      {
        StopFlashing();
        _disposed = true;
      }
    }

    #endregion
  }
}
