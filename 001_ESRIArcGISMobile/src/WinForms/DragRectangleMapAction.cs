/*
 * Lets the user press the left button on the map, drag and release to capture a rectangle in map
 * coordinates, or release at the press pixel to capture a single point. Mouse down stores the
 * anchor pixel and raises Capturing. Each mouse move updates the last pixel and invalidates the
 * map so the paint handler draws the outline. Mouse up converts the pixels to map space, fills
 * Extent or Coordinate and Point, clears the unused ones, and raises Completed and then
 * CapturedEnvelope or CapturedPoint.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile.WinForms
{
  public class DragRectangleMapAction : MapAction
  {
    /// <summary>
    /// Status codes passed to OnStatusChanged alongside the base Completed code.
    /// </summary>
    public const int Capturing = 1300;
    public const int CapturedEnvelope = 1301;
    public const int CapturedPoint = 1302;

    private Pen _outlinePen = new Pen(Color.Black, 2.0f);
    /// <summary>
    /// Screen pixels of the press and the latest pointer position; paint and mouse up both read
    /// them.
    /// </summary>
    private Point _anchor = new Point();
    private Point _last = new Point();

    public DragRectangleMapAction()
      : base(true)
    {
      Extent = new Geometries.Envelope();
      Coordinate = new Geometries.Coordinate();
      Point = Point.Empty;
    }

    #region IDisposable Members

    protected override void Dispose(bool disposing)
    {
      try
      {
        if (disposing)
        {
          if (_outlinePen != null)
            _outlinePen.Dispose();
          _outlinePen = null;
        }
      }
      finally
      {
        base.Dispose(disposing);
      }
    }

    #endregion

    public Geometries.Envelope Extent { get; private set; }

    public Geometries.Coordinate Coordinate { get; private set; }

    public Point Point { get; private set; }

    #region External Event Handlers

    protected override void OnMapMouseDown(MapMouseEventArgs e)
    {
      if (!((IIMap)Map).IsInitialized || e.Button != MouseButtons.Left)
        return;

      ActionInProgress = true;
      _anchor.X = _last.X = e.X;
      _anchor.Y = _last.Y = e.Y;

      OnStatusChanged(Capturing);
    }

    protected override void OnMapMouseMove(MapMouseEventArgs e)
    {
      if (!((IIMap)Map).IsInitialized || !ActionInProgress)
        return;

      // A move to the same pixel is ignored, which avoids a repaint that would draw nothing new.
      if (_last.X == e.X && _last.Y == e.Y)
        return;

      _last.X = e.X;
      _last.Y = e.Y;

      Map.Invalidate();
    }

    protected override void OnMapMouseUp(MapMouseEventArgs e)
    {
      if (!((IIMap)Map).IsInitialized || !ActionInProgress)
        return;

      ActionInProgress = false;
      Map.Invalidate();

      // For example, press at (10,20) and release at (50,60) gives an envelope between the two
      // converted corners; releasing at (10,20) instead gives a point.
      if (_anchor != _last)
      {
        Extent = new Geometries.Envelope(Map.ToMap(_anchor.X, _anchor.Y), Map.ToMap(_last.X, _last.Y));
        Coordinate.SetEmpty();
        Point = Point.Empty;
      }
      else
      {
        Coordinate = Map.ToMap(_anchor);
        Point = _anchor;
        Extent.SetEmpty();
      }

      OnStatusChanged(Completed);

      if (_anchor != _last)
        OnStatusChanged(CapturedEnvelope);
      else
        OnStatusChanged(CapturedPoint);
    }

    protected override void OnMapPaint(MapPaintEventArgs e)
    {
      if (_anchor.IsEmpty && _last.IsEmpty)
        return;

      if (!ActionInProgress)
        return;

      // The rectangle is normalised for any drag direction: anchor (50,60) and last (10,20) give x
      // 10, y 20, width 40, height 40.
      Rectangle rect = new Rectangle(Math.Min(_anchor.X, _last.X), Math.Min(_anchor.Y, _last.Y), Math.Abs(_anchor.X - _last.X), Math.Abs(_anchor.Y - _last.Y));
      e.Graphics.DrawRectangle(_outlinePen, rect);

      base.OnMapPaint(e);
    }

    #endregion

    #region Public Methods

    public override void Cancel()
    {
      try
      {
        // Clearing the flag before invalidating makes the next paint skip the outline, so the
        // rectangle is erased.
        ActionInProgress = false;

        if (Map == null)
          return;

        Map.Invalidate();
      }
      finally
      {
        base.Cancel();
      }
    }

    public override string ToString()
    {
      return "DragRectangleMapAction";
    }

    #endregion
  }
}
