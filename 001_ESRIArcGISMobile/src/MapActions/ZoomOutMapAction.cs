using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Native;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile.MapActions
{
    /// <summary>
    /// A <see cref="MapAction"/> implementation that tracks the user's input events 
    /// and uses information from these events to zoom out a map.
    /// </summary>
    public class ZoomOutMapAction : MapAction
    {
        /// <summary>
        /// Status code indicating that the zoom extent is being captured.
        /// </summary>
        public const int CapturingZoomExtent = 1300;

        private MapImage m_imageNormal;
        private MapImage m_imageDark;
        /// <summary>
        /// Black at alpha 127 darkens the whole map behind the shrunken preview in non-simple
        /// feedback.
        /// </summary>
        private Color m_shadowColor = PaintOperation.FromArgb(127, Color.Black);
        private Pen m_outlinePen = new Pen(Color.Black, 2);
        private Point m_anchor = new Point();
        private Point m_last = new Point();
        private bool m_simple = true;

        /// <summary>
        /// Initializes a new instance of the <see cref="ZoomOutMapAction"/> class.
        /// </summary>
        public ZoomOutMapAction() { }

        /// <summary>
        /// Initializes a new instance of the <see cref="ZoomOutMapAction"/> class.
        /// </summary>
        /// <param name="container">A container for the component.</param>
        /// <exception cref="ArgumentNullException">container is Nothing.</exception>
        public ZoomOutMapAction(IContainer container)
            : this()
        {
            if (container == null)
                throw new ArgumentNullException("container");

            container.Add(this);
        }

        /// <summary>
        /// Gets or sets whether simple zoom out feedback will be used.
        /// </summary>
        /// <value>
        /// true if simple feedback is used; otherwise, false.
        /// </value>
        /// <remarks>
        /// The default value is true.
        /// </remarks>
        public bool SimpleFeedback
        {
            get { return m_simple; }
            set { m_simple = value; }
        }

        /// <summary>
        /// When overridden in a derived class, gets called when a mouse down event occurs in the map.
        /// </summary>
        /// <param name="e">A <see cref="MapMouseEventArgs"/> object.</param>
        protected override void OnMapMouseDown(MapMouseEventArgs e)
        {
            // Only a left-button press on an initialized map starts a drag.
            if (!((IIMap)Map).IsInitialized || e.Button != MouseButtons.Left)
                return;

            ActionInProgress = true;

            // Normal painting stays suspended during the drag so it does not overwrite the
            // feedback drawn on each move.
            Map.SuspendOnPaint = true;

            // Anchor and last start equal. A click without movement leaves them equal, so mouse up
            // skips the zoom.
            m_anchor.X = m_last.X = e.X;
            m_anchor.Y = m_last.Y = e.Y;

            OnStatusChanged(CapturingZoomExtent);
        }

        /// <summary>
        /// When overridden in a derived class, gets called when a mouse move event occurs in the map.
        /// </summary>
        /// <param name="e">A <see cref="MapMouseEventArgs"/> object.</param>
        protected override void OnMapMouseMove(MapMouseEventArgs e)
        {
            if (!((IIMap)Map).IsInitialized || !ActionInProgress)
                return;

            m_last.X = e.X;
            m_last.Y = e.Y;

            using (Display display = new Display(Map))
            {
                DrawZoomOutFeedback(display);
                Map.OutputDisplayObject(display);
            }
        }

        /// <summary>
        /// When overridden in a derived class, gets called when a mouse up event occurs in the map.
        /// </summary>
        /// <param name="e">A <see cref="MapMouseEventArgs"/> object.</param>
        protected override void OnMapMouseUp(MapMouseEventArgs e)
        {
            if (!((IIMap)Map).IsInitialized || !ActionInProgress)
                return;

            // Zoom 
            if (m_anchor != m_last)
            {
                // Skipped for a zero-size drag, so a plain click does not zoom.
                Map.SetExtent(GetZoomOutExtent());
            }

            // Painting is resumed and the action ended before Completed is raised, so status
            // handlers see the map in its normal state.
            Map.SuspendOnPaint = false;
            ActionInProgress = false;

            OnStatusChanged(Completed);

            // The cached images belong to one drag. They are released here so the next drag
            // captures the map afresh.
            if (m_imageNormal != null)
            {
                m_imageNormal.Dispose();
                m_imageNormal = null;
            }

            if (m_imageDark != null)
            {
                m_imageDark.Dispose();
                m_imageDark = null;
            }
        }

        /// <summary>
        /// Cancel the zoom out operation, and return to the previous state.
        /// </summary>
        public override void Cancel()
        {
            try
            {
                // Cleared before the null check so the action always ends. base.Cancel runs in
                // finally, even on the early return.
                ActionInProgress = false;

                if (Map == null)
                    return;

                // resume the map operation
                Map.SuspendOnPaint = false;
                Map.Invalidate();
            }
            finally
            {
                base.Cancel();
            }
        }

        private void DrawZoomOutFeedback(Display display)
        {
            Rectangle rect = new Rectangle(Math.Min(m_anchor.X, m_last.X),
                Math.Min(m_anchor.Y, m_last.Y), Math.Abs(m_anchor.X - m_last.X),
                Math.Abs(m_anchor.Y - m_last.Y));

            if (!m_simple)
            {
                // Client aspect ratio in 16.16 fixed point. For example, 400x300 gives
                // (400<<16)/300 = 87381, about 1.333 * 65536.
                int ratio = (Map.ClientRectangle.Width << 16) / Map.ClientRectangle.Height;
                int width = rect.Width;
                int height = rect.Height;

                // Shrinks whichever side is too long so the preview keeps the client aspect. A
                // 100x100 box at ratio 87381 becomes 100x75.
                if (ratio * height > width << 16)
                {
                    height = (width << 16) / ratio;
                }
                else if ((width << 16) / ratio > height)
                {
                    width = ratio * height >> 16;
                }

                // Shift binds looser than + and -, so this is (Left + Right - width) / 2, which
                // centres the preview in the box. Left 10, Right 110, width 100 gives 10.
                Rectangle dest = new Rectangle(rect.Left + rect.Right - width >> 1,
                    rect.Top + rect.Bottom - height >> 1, width, height);

                // The map is captured once per drag. The dark copy is the same image filled with
                // the shadow colour.
                if (m_imageNormal == null)
                {
                    m_imageNormal = display.GetMapImage();
                    m_imageDark = new MapImage(m_imageNormal);
                    m_imageDark.FillColor(m_shadowColor);
                }

                // The whole map is shrunk into the box to preview the zoom-out, over the darkened
                // full map.
                using (MapImage scaledImage = m_imageNormal.Scale(width, height))
                {
                    display.DrawMapImage(m_imageDark, 0, 0, 0);
                    if (scaledImage != null)
                        display.DrawMapImage(scaledImage, dest.Left, dest.Top, 0);
                }
            }

            // The outline is drawn in both feedback modes.
            display.Graphics.DrawRectangle(m_outlinePen, rect);
        }

        private Envelope GetZoomOutExtent()
        {
            Envelope zoomExtent = new Envelope();
            // The +1 makes the converted box include its last pixel row and column, so even a
            // straight vertical or horizontal drag has nonzero size.
            NativeMethods.Map_ConvertRectToMap(((IIMap)Map).NativeMap.Handle, zoomExtent,
                new CoreEnvelope(Math.Min(m_anchor.X, m_last.X), Math.Min(m_anchor.Y, m_last.Y),
                Math.Max(m_anchor.X, m_last.X) + 1, Math.Max(m_anchor.Y, m_last.Y) + 1), false);

            double ratio = (double)Map.ClientRectangle.Width / (double)Map.ClientRectangle.Height;
            double mapRatio = zoomExtent.Width / zoomExtent.Height;

            // Trims the box's longer dimension about its centre until the box has the client
            // aspect ratio.
            if (mapRatio > ratio)
            {
                double width = zoomExtent.Height * ratio;
                zoomExtent.XMin += (zoomExtent.Width - width) * 0.5;
                zoomExtent.XMax = zoomExtent.XMin + width;
            }
            else
            {
                double height = zoomExtent.Width / ratio;
                zoomExtent.YMin += (zoomExtent.Height - height) * 0.5;
                zoomExtent.YMax = zoomExtent.YMin + height;
            }

            double px = zoomExtent.XCenter;
            double py = zoomExtent.YCenter;
            double w = zoomExtent.Width;
            // From here zoomExtent is the current view. Only the box's centre and width are kept.
            zoomExtent = Map.GetExtent();
            // A zero-width box would make f infinite, so the current view is returned unchanged.
            if (w == 0)
                return zoomExtent;
            double x = zoomExtent.XCenter;
            double y = zoomExtent.YCenter;
            // f is how many times the box fits across the view. A 1000-wide view and a 250-wide
            // box give f = 4, so the new extent is 4000 wide.
            double f = zoomExtent.Width / w;
            zoomExtent.Resize(f);
            // The centre moves away from the box, mirrored and scaled by f. With x = 500, px = 600
            // and f = 4, the new centre x is 100.
            zoomExtent.CenterAt(x + (x - px) * f, y + (y - py) * f);

            return zoomExtent;
        }

        /// <summary>
        /// Returns a <see cref="String"/> containing  the class type and Name.
        /// </summary>
        /// <returns>A <see cref="String"/> containing  the class type and Name.</returns>
        public override string ToString() { return "ZoomOutMapAction"; }
    }
}
