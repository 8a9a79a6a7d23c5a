/*
 * Lets the user drag a rectangle with the left mouse button and zooms the map to it. Mouse down
 * records the anchor and raises CapturingZoomExtent, and each move updates the last corner and
 * repaints. Paints draw an outline, plus a darkened area outside the rectangle when SimpleFeedback
 * is false. Mouse up sets Map.Extent to the rectangle widened to the control's aspect ratio and
 * raises Completed. Passing true to the base constructor makes the map's MapPaint reach
 * OnMapPaint.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Geometries;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile.WinForms
{
    using Symbol = ESRI.ArcGIS.Mobile.FeatureCaching.Symbol;
    public class ZoomInMapAction : MapAction
    {
        /// <summary>
        /// Raised when a drag starts, in addition to the base class status ids.
        /// </summary>
        public const int CapturingZoomExtent = 1300;

        /// <summary>
        /// Black with alpha 127 of 255, used to darken the area outside the zoom rectangle.
        /// </summary>
        private SolidBrush _shadowBrush = new SolidBrush(Symbol.CreateColorWithAlpha(Color.Black, 127));
        private Pen _outlinePen = new Pen(Color.Black, 2);
        private Point _anchor = new Point();
        private Point _last = new Point();

        public ZoomInMapAction()
            : base(true)
        {
            SimpleFeedback = true;
        }

        /// <summary>
        /// The finally block runs the base Dispose even when the early return for a finalizer call
        /// is taken.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!disposing)
                {
                    return;
                }

                if (_outlinePen != null) _outlinePen.Dispose();
                _outlinePen = null;

                if (_shadowBrush != null) _shadowBrush.Dispose();
                _shadowBrush = null;
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// If false the shadow rendering has to work harder for the feedback. 
        /// </summary>
        public bool SimpleFeedback { get; set; }

        /// <summary>
        /// Only the left button on an initialized map starts a drag. Anchor and last both take the
        /// press point, so a click with no movement gives a zero-size rectangle.
        /// </summary>
        protected override void OnMapMouseDown(MapMouseEventArgs e)
        {
            if (!((IIMap)Map).IsInitialized || e.Button != System.Windows.Forms.MouseButtons.Left) return;

            ActionInProgress = true;
            _anchor.X = _last.X = e.X;
            _anchor.Y = _last.Y = e.Y;

            OnStatusChanged(CapturingZoomExtent);
        }

        protected override void OnMapMouseMove(MapMouseEventArgs e)
        {
            if (!((IIMap)Map).IsInitialized || !ActionInProgress) return;
            // Moves to the same point are ignored to avoid redundant repaints.
            if (_last.X == e.X && _last.Y == e.Y) return;

            _last.X = e.X;
            _last.Y = e.Y;

            Map.Invalidate();
        }

        protected override void OnMapMouseUp(MapMouseEventArgs e)
        {
            if (!((IIMap)Map).IsInitialized || !ActionInProgress) return;

            ActionInProgress = false;

            // A rectangle with zero width or height, such as a click or a purely horizontal drag,
            // does not zoom; the invalidate then only erases the outline. ActionInProgress is
            // cleared first, so the next paint draws no feedback.
            bool zoomIn = !(_anchor.X == _last.X || _anchor.Y == _last.Y);
            if (zoomIn)
            {
                Map.Extent = ComputeZoomInExtent();
            }

            if (!zoomIn)
            {
                Map.Invalidate();
            }

            OnStatusChanged(Completed);
        }

        protected override void OnMapPaint(MapPaintEventArgs e)
        {
            // Both points are at 0,0 only before the first drag.
            if (_anchor.IsEmpty && _last.IsEmpty)
            {
                return;
            }

            if (!ActionInProgress)
            {
                return;
            }

            DrawZoomInFeedback(e);
            base.OnMapPaint(e);
        }

        /// <summary>
        /// Clears the drag and repaints to remove the outline. When no map is attached it returns
        /// early, but the finally block still raises Canceled.
        /// </summary>
        public override void Cancel()
        {
            try
            {
                ActionInProgress = false;
                if (Map == null) return;

                Map.Invalidate();
            }
            finally
            {
                base.Cancel();
            }
        }

        private void DrawZoomInFeedback(System.Windows.Forms.PaintEventArgs e)
        {
            Rectangle zoomInRectangle = new Rectangle(
                    System.Math.Min(_anchor.X, _last.X),
                    System.Math.Min(_anchor.Y, _last.Y),
                    System.Math.Abs(_anchor.X - _last.X),
                    System.Math.Abs(_anchor.Y - _last.Y));

            if (!SimpleFeedback)
            {
                // The region is the whole client area minus the zoom rectangle, so only the area
                // outside the selection is darkened.
                Region shadow = new Region(Map.ClientRectangle);
                shadow.Exclude(zoomInRectangle);
                e.Graphics.FillRegion(_shadowBrush, shadow);
            }

            e.Graphics.DrawRectangle(_outlinePen, zoomInRectangle);
        }

        /// <summary>
        /// The pixel rectangle is converted to a map envelope, and its short side is grown by half
        /// the shortfall to match the control's aspect ratio. With an 800 by 600 control (ratio
        /// 1.333) and a 100 by 100 envelope, 100 times 1.333 exceeds 100, so ResizeX gets about
        /// 16.67.
        /// </summary>
        private Envelope ComputeZoomInExtent()
        {
            Envelope env = Map.ToMap(new Rectangle(
                System.Math.Min(_anchor.X, _last.X),
                System.Math.Min(_anchor.Y, _last.Y),
                System.Math.Abs(_last.X - _anchor.X),
                System.Math.Abs(_last.Y - _anchor.Y)));

            double ratio = (double)Map.ClientRectangle.Width / Map.ClientRectangle.Height;
            if ((env.Height * ratio) > env.Width)
            {
                env.ResizeX((env.Height * ratio - env.Width) * 0.5);
            }
            else
            {
                env.ResizeY((env.Width / ratio - env.Height) * 0.5);
            }

            return env;
        }

        public override string ToString()
        {
            return "ZoomInMapAction";
        }
    }
}
