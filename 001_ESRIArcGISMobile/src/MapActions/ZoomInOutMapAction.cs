using System;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MapActions
{
    /// <summary>
    /// Defines the zoom in-out action for a Smart Device. 
    /// </summary>
    public class ZoomInOutMapAction : MapAction
    {
        #region Public Constants
        /// <summary>
        /// Defines a status value which represents that Zoom in-out should be start in case of progress status event notifications.
        /// </summary>
        public const int CapturingZoomExtent = 1300;
        #endregion Public Constants

        #region Private Members

        /// <summary>
        /// Snapshot of the map taken at the first feedback paint of a drag and scaled for every
        /// later frame; it is disposed on mouse up.
        /// </summary>
        private MapImage m_image;
        private System.Drawing.Point m_anchor = new System.Drawing.Point();
        private System.Drawing.Point m_last = new System.Drawing.Point();

        #endregion Private Members

        #region Constructor

        /// <summary>
		/// Initializes a new instance of the <see cref="ZoomInOutMapAction"/> class. 
		/// </summary>
        public ZoomInOutMapAction()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ZoomInOutMapAction"/> class.
        /// </summary>
        /// <param name="container">The container used to automatically call the <see cref="MapAction.Dispose()"/> method.</param>
        public ZoomInOutMapAction(IContainer container)
            : this()
        {
            if (container == null)
                throw new ArgumentNullException("container");

            container.Add(this);
        }

        #endregion Constructor

        #region Protected Methods

        /// <summary>
        /// Raises the <see cref="MapAction.MapMouseDown"/> event.  
        /// </summary>
        /// <param name="e">A <see cref="MapMouseEventArgs"/> that contains the event data.</param>
        protected override void OnMapMouseDown(MapMouseEventArgs e)
        {
            // Only a left-button press on an initialized map starts the drag. The anchor and the
            // last point start out equal.
            if (!((IIMap)this.Map).IsInitialized || e.Button != MouseButtons.Left)
                return;

            ActionInProgress = true;
            // Painting stays suspended for the whole drag and resumes on mouse up or Cancel.
            this.Map.SuspendOnPaint = true;
            m_anchor.X = m_last.X = e.X;
            m_anchor.Y = m_last.Y = e.Y;
            OnStatusChanged(CapturingZoomExtent);
        }

        /// <summary>
        /// Raises the <see cref="MapAction.MapMouseMove"/> event.  
        /// </summary>
        /// <param name="e">A <see cref="MapMouseEventArgs"/> that contains the event data.</param>
        protected override void OnMapMouseMove(MapMouseEventArgs e)
        {
            if (!((IIMap)this.Map).IsInitialized || !ActionInProgress)
                return;

            // Only vertical movement changes the zoom, so frames are drawn only when Y changes.
            // After a purely horizontal drag m_last still equals m_anchor, so mouse up leaves the
            // extent alone.
            if (m_last.Y != e.Y)
            {
                m_last.X = e.X;
                m_last.Y = e.Y;

                using (Display display = new Display(this.Map))
                {
                    DrawZoomInOutFeedback(display);
                    this.Map.OutputDisplayObject(display);
                }
            }
        }

        /// <summary>
        /// Raises the <see cref="MapAction.MapMouseUp"/> event.  
        /// </summary>
        /// <param name="e">A <see cref="MapMouseEventArgs"/> that contains the event data.</param>
        protected override void OnMapMouseUp(MapMouseEventArgs e)
        {
            if (!((IIMap)this.Map).IsInitialized || !ActionInProgress)
                return;

            // zoom the map to the new extent
            if (m_anchor != m_last)
                this.Map.SetExtent(GetZoomInOutExtent());

            this.Map.SuspendOnPaint = false;
            ActionInProgress = false;

            OnStatusChanged(Completed);

            if (m_image != null)
            {
                m_image.Dispose();
                m_image = null;
            }
        }

        /// <summary>
        /// Cancels the current action and resets the Map object to its previous state.
        /// </summary>
        public override void Cancel()
        {
            try
            {
                ActionInProgress = false;
                if (m_image != null)
                {
                    m_image.Dispose();
                    m_image = null;
                }
                if (this.Map == null)
                    return;
                this.Map.SuspendOnPaint = false;

                // Repaints so that the normal map replaces any feedback left by an unfinished
                // drag.
                this.Map.Invalidate();
            }
            finally
            {
                base.Cancel();
            }
        }

        /// <summary>
        /// Draw feedback of the zoom in action.  
        /// </summary>
        /// <param name="display">Reference to a valid <see cref="Display"/> object.</param>
        private void DrawZoomInOutFeedback(Display display)
        {
            // Dragging up gives a positive ratio (zoom in) and dragging down a negative one. With
            // a 600x400 client area, dragging 100 px up gives 200 / 400 = 0.5.
            int signedheight = (m_anchor.Y - m_last.Y) * 2;

            int mapHeight = this.Map.ClientRectangle.Height;
            double extentRatio = (double)signedheight / (double)mapHeight;

            // paint the captured image
            // the extent of capturedImage == windowExtent
            if (m_image == null)
            {
                // only capture the map image at the very first paint.
                m_image = display.GetMapImage();
            }

            // zoom in
            if (extentRatio > 0)
            {
                // Zoom in: at 0.5 each side moves in by 150 and 100 px, so the centre 300x200 is
                // stretched to full size.
                if (extentRatio > 0.95)
                    extentRatio = 0.95;
                Rectangle zoomInExtent = this.Map.ClientRectangle;
                zoomInExtent.Inflate(-(Convert.ToInt32(extentRatio * this.Map.ClientRectangle.Width) >> 1), -(Convert.ToInt32(extentRatio * this.Map.ClientRectangle.Height) >> 1));
                using (MapImage captureImageScaleIn = m_image.Scale(zoomInExtent, this.Map.ClientRectangle.Width, this.Map.ClientRectangle.Height))
                {
                    display.DrawMapImage(captureImageScaleIn, this.Map.ClientRectangle.Left, this.Map.ClientRectangle.Top, 0);
                }
            }
                // zoom out: Make sure that the map can only zoom out about (1 / 0.95) times to avoid an infinity extent
            else
            {
                // Zoom out: at -0.5 the image shrinks to 300x200 at (150, 100), and the uncovered
                // border is filled with the back color first.
                if (extentRatio < -0.95)
                    extentRatio = -0.95;
                Rectangle zoomOutExtent = this.Map.ClientRectangle;
                zoomOutExtent.Inflate(Convert.ToInt32(extentRatio * this.Map.ClientRectangle.Width) >> 1, Convert.ToInt32(extentRatio * this.Map.ClientRectangle.Height) >> 1);

                using (MapImage captureImageScaleOut = m_image.Scale(zoomOutExtent.Width, zoomOutExtent.Height))
                {
                    Rectangle tempRect = new Rectangle(this.Map.ClientRectangle.Left, this.Map.ClientRectangle.Top, this.Map.ClientRectangle.Width + 1, this.Map.ClientRectangle.Height + 1);
                    Envelope fillEnvelope = this.Map.ToMap(tempRect);
                    using (SolidBrush backBrush = new SolidBrush(this.Map.BackColor))
                        display.DrawEnvelope(null, backBrush, fillEnvelope);

                    display.DrawMapImage(captureImageScaleOut, zoomOutExtent.X, zoomOutExtent.Y, 0);
                }
            }
        }

        /// <summary>
        /// Defines the zoom in-out extenders according to the mouse movement.  
        /// </summary>
        /// <returns>Specific extender according to the anchor and current mouse point.</returns>
        private Envelope GetZoomInOutExtent()
        {
            // Uses the same ratio and clamps as DrawZoomInOutFeedback; keep the two in step.
            int signedHeight = (m_anchor.Y - m_last.Y) * 2;
            int mapHeight = this.Map.ClientRectangle.Height;
            double extentRatio = (double)signedHeight / (double)mapHeight;
            Envelope zoomInOutExtent = this.Map.GetExtent();
            // zoom in
            if (extentRatio > 0)
            {
                if (extentRatio > 0.95)
                    extentRatio = 0.95;

                // Zoom in: 0.5 becomes -0.25 and the clamp 0.95 becomes -0.475 before being passed
                // to Resize.
                extentRatio = extentRatio * -0.5;
                zoomInOutExtent.Resize(extentRatio * zoomInOutExtent.Width, extentRatio * zoomInOutExtent.Height);
            }
                // zoom out: Make sure that the map can only zoom out about (1 / 0.95) times to avoid an infinity extent
            else
            {
                if (extentRatio < -0.95)
                    extentRatio = -0.95;
                // Maps -0.5 to -1 and the clamp -0.95 to -19, so after halving and negating,
                // Resize gets 0.5 or 9.5. A ratio of -1 would divide by zero here, so the clamp
                // must stay.
                extentRatio = extentRatio / (1 + extentRatio);

                extentRatio = extentRatio * -0.5;
                zoomInOutExtent.Resize(extentRatio * zoomInOutExtent.Width, extentRatio * zoomInOutExtent.Height);
            }
            return zoomInOutExtent;
        }

        /// <summary>
        /// Raises the <see cref="MapAction.MapKeyDown"/> event.  
        /// </summary>
        /// <param name="e">A <see cref="KeyEventArgs"/> that contains the event data. </param>
        protected override void OnMapKeyDown(KeyEventArgs e)
        {
            // Up resizes by 0.7 and Down by 1.3; any other key reapplies the current extent
            // unchanged.
            Envelope mapExtent = this.Map.GetExtent();
            switch (e.KeyCode)
            {
                case Keys.Up:
                    mapExtent.Resize(.7);
                    break;
                case Keys.Down:
                    mapExtent.Resize(1.3);
                    break;
            }
            this.Map.SetExtent(mapExtent);
        }

        #endregion Protected Methods

        #region Public Methods

        /// <summary>
        /// Returns a <see cref="System.String"/> that represents the current <see cref="ZoomInOutMapAction"/>.
        /// </summary>
        /// <returns>A <see cref="System.String"/> that represents the current <see cref="ZoomInOutMapAction"/>.</returns>
        public override String ToString()
        {
            return "ZoomInOutMapAction";
        }
        #endregion Public Methods
    }
}
