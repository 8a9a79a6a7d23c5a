using System;
using System.Drawing;
using System.ComponentModel;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Native;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile.MapActions
{
    /// <summary>
    /// <P>
    /// A <see cref="T:ESRI.ArcGIS.Mobile.MapActions.MapAction"></see> that lets the user construct an <see cref="T:ESRI.ArcGIS.Mobile.Geometries.Envelope"></see> object by dragging a rectangle on a map.
    /// </P>
    /// </summary>
    public class DragRectangleMapAction : MapAction
    {
        #region Public events

        /// <summary>The action is capturing the envelope.</summary>
        public const int Capturing = 1300;
        /// <summary>The action has captured an envelope.</summary>
        public const int CapturedEnvelope = 1301;
        /// <summary>The action has captured a point.</summary>
        public const int CapturedPoint = 1302;

        #endregion

        #region Private Fields

        /// <summary>
        /// After mouse-up exactly one result is set: either the envelope, or the coordinate and
        /// point. The other is made empty.
        /// </summary>
        private Envelope m_envelope;
        private Coordinate m_coordinate;
        private Point m_point;

        /// <summary>
        /// Screen pixel positions: the anchor is where the button went down, and m_last is the
        /// latest pointer position.
        /// </summary>
        private Point m_anchor = new Point();
        private Point m_last = new Point();
        private Pen m_outlinePen = new System.Drawing.Pen(Color.Black, 2);

        #endregion
        #region Constructors

        /// <summary>
        /// Initializes a new instance of the DragRectangleMapAction class.
        /// </summary>
        public DragRectangleMapAction()
        {
            m_envelope = new Envelope();
            m_envelope.SetEmpty();

            m_coordinate = new Coordinate();
            m_coordinate.SetEmpty();

            m_point = Point.Empty;
        }

        /// <summary>
		/// Initializes a new instance of the DragRectangleMapAction class with a given container.
        /// </summary>
        /// <param name="container">Container whose components will be the result of the drag rectangle action.</param>
        /// <exception cref="T:System.ArgumentNullException">if <i>container</i> is null.</exception>
        public DragRectangleMapAction(IContainer container) : this()
        {
            if (container == null)
                throw new ArgumentNullException("container");

            m_envelope = new Envelope();
            m_envelope.SetEmpty();

            // Adding the action to the container means the container disposes it along with its
            // other components.
            container.Add(this);
        }

        #endregion
        #region Properties and Accessors

        /// <summary>
        /// Gets the resulting envelope of the action.
        /// </summary>
        public Envelope Envelope
        {
            get
            {
                return m_envelope;
            }
        }

        /// <summary>
        /// Gets the resulting coordinate of the action.
        /// </summary>
        public Coordinate Coordinate
        {
            get
            {
                return m_coordinate;
            }
        }

        /// <summary>
        /// Gets the resulting point of the action.
        /// </summary>
        public Point Point
        {
            get
            {
                return m_point;
            }
        }

        #endregion

        #region Event related methods

		/// <summary>
		/// Called when the mouse button is down.
		/// </summary>
		/// <param name="e">Arguments for the Win Forms event related to the mouse.</param>
		/// <remarks>This method does nothing if the left mouse button is not being pressed, or if the map is not initialized.</remarks>
		/// <remarks>None of the events <see cref="T:ESRI.ArcGIS.Mobile.MapActions.MapAction"></see>'s Cancelling, Cancelled, Completing, Completed are fired as a result of calling this method. They are reserved for cancelling or completing the action.</remarks>
        protected override void OnMapMouseDown(MapMouseEventArgs e)
        {
            // Only a left-button press starts a drag. Painting stays suspended until mouse-up or
            // Cancel, which both reset SuspendOnPaint.
            if (!((IIMap)Map).IsInitialized)
                return;

            if (e.Button != System.Windows.Forms.MouseButtons.Left)
                return;

            ActionInProgress = true;
            Map.SuspendOnPaint = true;

            // Both points start at the press position, so a release without any movement compares
            // equal and yields a point, not an envelope.
            m_anchor.X = m_last.X = e.X;
            m_anchor.Y = m_last.Y = e.Y;

            OnStatusChanged(DragRectangleMapAction.Capturing);
        }

		/// <summary>
		/// Called when a move of the mouse occurs.
		/// </summary>
		/// <param name="e">Arguments for the Win Forms event related to the mouse.</param>
		/// <remarks>This method draws the rectangle being dragged as feedback on the map. It does nothing if the map is not initialized or no drag is in progress.</remarks>
		/// <remarks>None of the events <see cref="T:ESRI.ArcGIS.Mobile.MapActions.MapAction"></see>'s Cancelling, Cancelled, Completing, Completed are fired as a result of calling this method. They are reserved for cancelling or completing the action.</remarks>
        protected override void OnMapMouseMove(MapMouseEventArgs e)
        {
            if (!((IIMap)Map).IsInitialized)
                return;

            if (!ActionInProgress)
                return;

            m_last.X = e.X;
            m_last.Y = e.Y;

            // Each move draws onto a new Display, which is disposed even if drawing throws.
            Display graphics = new Display(Map);
            try
            {
                DrawEnvelopeFeedback(graphics);
                Map.OutputDisplayObject(graphics);
            }
            finally
            {
                graphics.Dispose();
            }
        }

		/// <summary>
		/// Called when the mouse button is up.
		/// </summary>
		/// <param name="e">Arguments for the Win Forms event related to the mouse.</param>
		/// <remarks>This method does nothing if no drag is in progress, or if the map is not initialized.
		/// <para>The action is completed at the moment this method has been called as long as the map is initialized. Otherwise the action's work will be discarded.</para></remarks>
        protected override void OnMapMouseUp(MapMouseEventArgs e)
        {
            if (!((IIMap)Map).IsInitialized)
                return;

            if (!ActionInProgress)
                return;

            // Any difference of one pixel or more counts as a drag and produces an envelope.
            if (m_anchor != m_last)
            {
                m_envelope = GetExtent();

                m_coordinate.SetEmpty();
                m_point = Point.Empty;
            }
            else
            {
                // For a tap, the screen anchor is converted to map coordinates.
                m_coordinate = Map.ToMap(m_anchor);
                m_point = m_anchor;

                m_envelope.SetEmpty();
            }

            Map.SuspendOnPaint = false;

            ActionInProgress = false;
            Map.Invalidate();
            // Completed fires before CapturedEnvelope or CapturedPoint, and all results are
            // already stored when any of these is raised.
            OnStatusChanged(DragRectangleMapAction.Completed);

            if (m_anchor != m_last)
                OnStatusChanged(DragRectangleMapAction.CapturedEnvelope);
            else
                OnStatusChanged(DragRectangleMapAction.CapturedPoint);
        }

        #endregion

        #region Private methods

        private void DrawEnvelopeFeedback(Display display)
        {
            // Min and Abs keep the width and height positive when dragging up or left. Example:
            // anchor (50,40) and last (20,10) give Rectangle(20,10,30,30).
            Rectangle rect = new Rectangle(Math.Min(m_anchor.X, m_last.X),
                Math.Min(m_anchor.Y, m_last.Y),
                Math.Abs(m_anchor.X - m_last.X),
                Math.Abs(m_anchor.Y - m_last.Y)
                );

            display.Graphics.DrawRectangle(m_outlinePen, rect);
        }

        private Envelope GetExtent()
        {
            Envelope extent = new Envelope();

            // The +1 on the far edges makes the rectangle include the last pixel row and column.
            // Example: x from 20 to 50 becomes 20..51.
            NativeMethods.Map_ConvertRectToMap(((IIMap)Map).NativeMap.Handle, extent,
                new CoreEnvelope(Math.Min(m_anchor.X, m_last.X),
                                  Math.Min(m_anchor.Y, m_last.Y),
                                  Math.Max(m_anchor.X, m_last.X) + 1,
                                  Math.Max(m_anchor.Y, m_last.Y) + 1), false
                                  );
            double ratio;

            // The extent is then adjusted toward the client's aspect ratio. Example: client
            // 400x200 gives ratio 2; an extent 100 wide and 80 high has 80*2 = 160 > 100, so
            // ResizeY gets (100/2 - 80)*0.5 = -15.
            ratio = (double)Map.ClientRectangle.Width / (double)Map.ClientRectangle.Height;

            if ((extent.Height * ratio) > extent.Width)
                extent.ResizeY((extent.Width / ratio - extent.Height) * 0.5);
            else if ((extent.Width / ratio) > extent.Height)
                extent.ResizeX((extent.Height * ratio - extent.Width) * 0.5);

            return extent;
        }
        #endregion

        /// <summary>
        /// Returns a string that represents the current object.
        /// </summary>
        /// <returns>A string that represents the current object.</returns>
        public override string ToString()
        {
            return "DragRectangleMapAction";
        }

        /// <summary>
        /// Cancels the map action.
        /// </summary>
        /// <remarks>The action cannot be reverted.</remarks>
        public override void Cancel()
        {
            // base.Cancel runs in the finally block, so it runs even when Map is null or
            // Invalidate throws.
            try
            {
                ActionInProgress = false;

                if (Map == null)
                    return;

                Map.SuspendOnPaint = false;
                Map.Invalidate();
            }
            finally
            {
                base.Cancel();
            }
        }
    }
}
