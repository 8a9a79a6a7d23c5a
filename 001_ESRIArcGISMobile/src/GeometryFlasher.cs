/*
 * Flashes a set of geometries over a Map by toggling their visibility on a thread-pool timer and
 * repainting only the screen area they cover. Flash stores the drawing settings and a doubled tick
 * count, hooks the map's Paint event and starts the timer. Each tick decrements the count and
 * forces a repaint of that area, and MapPaint draws the shapes only while the count is odd.
 * Repaints are marshalled to the map's UI thread when a timer thread asks for them. StopFlashing
 * runs when the count reaches zero or on Dispose; it unhooks Paint and repaints once more so no
 * shape is left on screen.
 */
using System;
using System.Drawing;
using System.Threading;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile
{
  /// <summary>
  /// Flashes geometries on top of the older map control: they are drawn on every other tick of a
  /// timer, count times, through the map's Paint event.
  /// </summary>
  internal class GeometryFlasher : IDisposable
  {
    private delegate void MapRefreshHandler(Rectangle rect);

    private readonly Map _map;
    private readonly MapRefreshHandler _mapRefreshHandler;
    private System.Threading.Timer _timer;
    private IGeometry[] _geometryArray;
    private Pen _pen;
    private SolidBrush _brush;
    private int _pointSize;
    private int _count;
    private bool _disposed;

    public event EventHandler FlashingStarted;
    public event EventHandler FlashingStopped;

    public GeometryFlasher(Map map)
    {
      if (map == null)
        throw new ArgumentNullException("map");
      _map = map;
      _mapRefreshHandler = MapRefresh;
    }

    ~GeometryFlasher()
    {
      Dispose(false);
    }

    /// <summary>
    /// Does nothing when no geometry is given or when the point size, delay or count is not
    /// positive. For example, a count of 3 gives six ticks, and the shapes show after the first,
    /// third and fifth.
    /// </summary>
    public void Flash(Pen pen, SolidBrush brush, int pointSize, int delay, int count, IGeometry[] geometryArray)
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
        // Each flash is an on tick and an off tick; the shapes show while the count is odd.
        _count = count << 1;
      }
      _map.Paint += MapPaint;
      if (FlashingStarted != null)
        FlashingStarted(this, EventArgs.Empty);
      // A due time of 0 fires the first tick at once, which makes the count odd and draws the
      // shapes.
      _timer = new System.Threading.Timer(OnTimer, this, 0, delay);
    }

    public void StopFlashing()
    {
      int count;
      if (_timer != null)
      {
        _timer.Dispose();
        _timer = null;
        if (FlashingStopped != null)
          FlashingStopped(this, EventArgs.Empty);
        _map.Paint -= MapPaint;
      }
      lock (this)
      {
        count = _count;
        _count = 0;
      }
      // Shapes still shown are erased by repainting their area.
      if ((count & 1) != 0)
      {
        Rectangle rect = GetArea();
        if (!rect.IsEmpty)
          MapRefresh(rect);
      }
      // Geometries are released only after the final repaint, because GetArea needs them to find
      // the area to erase.
      lock (this)
      {
        _geometryArray = null;
        _pen = null;
        _brush = null;
        _pointSize = 0;
      }
    }

    /// <summary>
    /// Runs on a timer thread. The decremented value is copied under the lock, so the stop test
    /// uses this tick's value.
    /// </summary>
    private void OnTimer(object state)
    {
      int count;
      lock (this)
      {
        count = --_count;
      }
      Rectangle rect = GetArea();
      if (!rect.IsEmpty)
        MapRefresh(rect);
      if (count <= 0)
        StopFlashing();
    }

    private void MapPaint(object sender, MapPaintEventArgs e)
    {
      int count;
      IGeometry[] geometryArray;
      lock (this)
      {
        count = _count;
        geometryArray = _geometryArray;
      }
      if ((count & 1) == 0 || geometryArray == null)
        return;
      foreach (IGeometry geometry in geometryArray)
      {
        e.Display.DrawGeometry(_pen, _brush, _pointSize, geometry);
      }
    }

    private void MapRefresh(Rectangle rect)
    {
      if (_map.InvokeRequired)
      {
        // Invoke blocks the timer thread until the UI thread has finished repainting.
        _map.Invoke(_mapRefreshHandler, rect);
      }
      else
      {
        _map.Invalidate(rect);
        _map.Update();
      }
    }

    private Rectangle GetArea()
    {
      IGeometry[] geometryArray = _geometryArray;
      if (geometryArray == null || geometryArray.Length < 1)
        return Rectangle.Empty;
      int thickness = (_pen != null) ? Convert.ToInt32(_pen.Width) : 0;
      Rectangle area = Rectangle.Empty;
      foreach (IGeometry geometry in geometryArray)
      {
        Rectangle rect = _map.ToClient(geometry.Extent);
        // Points are widened by half the point size. With pen width 1 and size 5, the rectangle
        // grows by 3 on each side horizontally and by 4 vertically.
        if (geometry.GeometryType == GeometryType.Point)
          rect.Inflate(thickness + (_pointSize >> 1), thickness + ((_pointSize + 1) >> 1));
        else if (geometry.GeometryType == GeometryType.Polyline)
          rect.Inflate(thickness, thickness);
        area = area.IsEmpty ? rect : Rectangle.Union(area, rect);
      }
      return area;
    }

    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing)
    {
      // The finalizer path stops nothing; only an explicit Dispose stops the flashing.
      if (!_disposed && disposing)
      {
        StopFlashing();
        _disposed = true;
      }
    }
  }
}
