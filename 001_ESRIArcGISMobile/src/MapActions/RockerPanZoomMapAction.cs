using System;
using System.ComponentModel;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile.MapActions
{
	/// <summary>
	/// This map action provides rocker functionality for a map, allowing you to pan
	/// and zoom in/out by clicking on the map. To use the action, add it to the toolbar's
	/// map action collection and set the Map property to your map.
	/// </summary>
	public class RockerPanZoomMapAction : MapAction
	{
		/// <summary>The status info sent in the StatusChanged event when capturing the extent
		/// for zoom-in or zoom-out. This event does not use the info.</summary>
		public const Int32 CapturingZoomExtent = 1300;

		#region Fields

		/// <summary>Handles the timeout events.</summary>
		private System.Threading.Timer _timer;

		//The rocker pan and zoom state information
		private RockerZoomType _zoomType = RockerZoomType.ZoomIn;
		/// <summary>
		/// Zoom type of the zoom in progress, or None when idle; a quick second click can flip it
		/// away from _zoomType.
		/// </summary>
		private RockerZoomType _currentZoomType;
		private Point _anchor = new Point();
		private Point _last = new Point();
		private Envelope _feedbackExtent;
		private Color _shadowColor;
		private MapImage _imageNormal;
		private MapImage _imageDark;

		//Drawing resources
		private SolidBrush _rectangleBorderBrush;
		private SolidBrush _arrowBrush;
		private Pen _rectangleBorderPen;

		//Fields supporting the zoom-in/zoom-out delay
		private Int32 _timeout;
		private Boolean _autoZoom;
		private Int32 _previousTickCount;
		#endregion

		#region Constructors

		/// <summary>
		/// Initializes a new instance of the <see cref="RockerPanZoomMapAction"/> class.
		/// </summary>
		public RockerPanZoomMapAction()
			: base(true)
		{
			// Alpha 96 of 255 gives a partly transparent black, so the dimmed map still shows
			// under the zoom-out preview.
			_shadowColor = PaintOperation.FromArgb(96, Color.Black);

			_rectangleBorderBrush = new SolidBrush(Color.DarkBlue);
			_arrowBrush = new SolidBrush(Color.White);
			_rectangleBorderPen = new Pen(Color.White);

			// Goes through the setter so _timeout is set; the field starts false, so the setter
			// sees a change and picks 2000 ms.
			this.AutoZoom = true;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="RockerPanZoomMapAction"/> class, using
		/// the specified container. Place the action in the container when designing forms 
		/// to include the action in the Designer UI.
		/// </summary>
		/// <param name="container">The container.</param>
		public RockerPanZoomMapAction(IContainer container)
			: this()
		{
			if (container == null)
			{
				throw new ArgumentNullException("container");
			}
			container.Add(this);
		}
		#endregion

		#region Overrides

		/// <summary>
		/// Disposes the unmanaged and (optionally) the managed resources used by this object.
		/// </summary>
		/// <param name="disposing"><c>True</c> to dispose managed resources; otherwise, <c>false</c>.</param>
		/// <remarks>Called by the public Dispose method and the Finalize method.</remarks>
		protected override void Dispose(Boolean disposing)
		{
			try
			{
				if (!disposing)
				{
					return;
				}

				// The timer is stopped first so a late tick cannot run FinishZoom or Cancel
				// against brushes and images being freed.
				StopTimer();

				if (_rectangleBorderBrush != null)
				{
					_rectangleBorderBrush.Dispose();
				}
				_rectangleBorderBrush = null;

				if (_arrowBrush != null)
				{
					_arrowBrush.Dispose();
				}
				_arrowBrush = null;

				if (_rectangleBorderPen != null)
				{
					_rectangleBorderPen.Dispose();
				}
				_rectangleBorderPen = null;

				if (_imageDark != null)
				{
					_imageDark.Dispose();
				}
				// _imageNormal is not released here.
				_imageDark = null;
			}
			finally
			{
				// The base disposal runs even if freeing a resource throws.
				base.Dispose(disposing);
			}
		}
		#endregion

		#region Public properties

		/// <summary>Gets or sets the zoom type (in or out).</summary>
		/// <value>The zoom type.</value>
		public RockerZoomType ZoomAction
		{
			get { return _zoomType; }
			set
			{
				if (_zoomType != value)
				{
					// Cancels any pending feedback so a rectangle drawn for the old type is never
					// applied with the new one.
					this.Cancel();
					_zoomType = value;
				}
			}
		}

		/// <summary>Gets or sets a value indicating whether the zoom is changed automatically. When false,
		/// the timeout cancels the pending zoom instead of applying it, and it lasts 10 seconds instead of 2.</summary>
		/// <value><c>true</c> if [auto zoom]; otherwise, <c>false</c>.</value>
		[DefaultValue(true)]
		public Boolean AutoZoom
		{
			get { return _autoZoom; }
			set
			{
				if (_autoZoom == value)
				{
					return;
				}

				_autoZoom = value;
				if (_autoZoom)
				{
					_timeout = 2000;
				}
				else
				{
					_timeout = 10000;
				}
			}
		}
		#endregion

		#region Timer for zoom or pan

		/// <summary>Create a timer to auto-execute the pan or zoom.</summary>
		private void StartTimer()
		{
			if (_timer != null)
			{
				// Due time _timeout with period -1 gives one shot; reusing the timer restarts the
				// countdown with each click or arrow key.
				_timer.Change(_timeout, -1);
				return;
			}

			// The callback runs on a thread-pool thread, not the UI thread, so OnTimerTicked must
			// not touch the map directly.
			_timer = new System.Threading.Timer(new TimerCallback(OnTimerTicked), null, _timeout, -1);
		}

		/// <summary>Stops the timer used to automatically zoom.</summary>
		private void StopTimer()
		{
			if (_timer == null)
			{
				return;
			}

			_timer.Dispose();
			_timer = null;
		}

		/// <summary>Called when the timer ticks.</summary>
		/// <param name="state">The timer state (unused).</param>
		private void OnTimerTicked(Object state)
		{
			// Runs on a timer thread, so FinishZoom marshals the extent change to the map thread
			// through Invoke.
			if (this.AutoZoom)
			{
				this.FinishZoom();
			}
			else
			{
				this.Cancel();
			}
		}

		/// <summary>Finishes the zoom by changing the extent.</summary>
		public void FinishZoom()
		{
			// The type is kept before being reset to None, because the invoked delegate still
			// needs to know in or out.
			RockerZoomType zoomTypePrior = _currentZoomType;
			StopTimer();
			_currentZoomType = RockerZoomType.None;
			if (_feedbackExtent == null)
			{
				return;
			}

			// Invoke blocks until the UI thread has run the delegate, so _feedbackExtent is
			// cleared before SetExtent runs and SetExtent raises Completed.
			this.Map.Invoke(new ThreadStart(() =>
			{
				Envelope zoomExtent;
				if (zoomTypePrior == RockerZoomType.ZoomIn)
				{
					zoomExtent = _feedbackExtent;
				}
				else
				{
					zoomExtent = GetZoomOutExtent(_feedbackExtent);
				}
				_feedbackExtent = null;

				SetExtent(zoomExtent);
			}));

			// The cached preview images are released only after the extent has changed.
			CleanupImages();
		}

		/// <summary>
		/// Gets the zoom out extent.
		/// </summary>
		/// <param name="feedbackExtent">The feedback extent.</param>
		/// <returns></returns>
		private Envelope GetZoomOutExtent(Envelope feedbackExtent)
		{
			// Works on a copy so _feedbackExtent is not changed by the client conversion.
			Envelope targetExtent = new Envelope(feedbackExtent);
			this.Map.ToClient(targetExtent);

			Double clientAspect = this.Map.ClientRectangle.Width / (Double)this.Map.ClientRectangle.Height;
			Double targetAspect = targetExtent.Width / targetExtent.Height;
			// Trims the wider side so the box matches the window shape, centred. Example: client
			// 400x300 (1.33) and box 200x100 (2.0) gives width 133, shifted 33.5 in from XMin.
			if (targetAspect > clientAspect)
			{
				Double newWidth = targetExtent.Height * clientAspect;
				targetExtent.XMin += (targetExtent.Width - newWidth) * 0.5;
				targetExtent.XMax = targetExtent.XMin + newWidth;
			}
			else
			{
				Double newHeight = targetExtent.Width / clientAspect;
				targetExtent.YMin += (targetExtent.Height - newHeight) * 0.5;
				targetExtent.YMax = targetExtent.YMin + newHeight;
			}

			Double originalCenterX = targetExtent.XCenter;
			Double originalCenterY = targetExtent.YCenter;
			Double originalWidth = targetExtent.Width;

			// The current extent is grown by the ratio of the map to the box, and its centre moves
			// by the box's offset times that ratio, so the whole current view then fits where the
			// box was.
			targetExtent = this.Map.GetExtent();
			// A zero-width box would divide by zero, so the map stays where it is.
			if (originalWidth == 0)
			{
				return targetExtent;
			}

			Double centerX = targetExtent.XCenter;
			Double centerY = targetExtent.YCenter;
			// Example: map width 1000 and box width 700 give scale of about 1.43, which is a zoom
			// out.
			Double scale = targetExtent.Width / originalWidth;

			targetExtent.Resize(scale);
			targetExtent.CenterAt(centerX + (centerX - originalCenterX) * scale,
				centerY + (centerY - originalCenterY) * scale);

			return targetExtent;
		}

		/// <summary>
		/// Raises the <see cref="MapAction.ActiveChanging"/> event.
		/// </summary>
		/// <param name="active">if set to <c>true</c> [active].</param>
		/// <remarks>When overriding OnActiveChanging in a derived class, be sure to invoke the
		/// base class implementation after your code (to ensure any subscribers are
		/// notified).</remarks>
		protected override void OnActiveChanging(Boolean active)
		{
			try
			{
				if (active)
				{
					// Activation starts the timer at once, so with no click an idle action times
					// out; with AutoZoom off this ends in Cancel.
					this.ActionInProgress = true;
					StartTimer();
				}
				else
				{
					StopTimer();
					this.ActionInProgress = false;
					_feedbackExtent = null;
					CleanupImages();
				}
			}
			finally
			{
				base.OnActiveChanging(active);
			}
		}
		#endregion

		#region Rocker action
		/// <summary>Sets the feedback extent to the current map extent if none is set yet.</summary>
		private void SetInitialExtent()
		{
			if (_feedbackExtent != null)
			{
				return;
			}
			_feedbackExtent = this.Map.GetExtent();
		}

		/// <summary>
		/// Resizes the feedback.
		/// </summary>
		private void ResizeFeedback()
		{
			if (_feedbackExtent == null)
			{
				return;
			}
			// Each further click shrinks the box to 70% of its size, e.g. 1000 wide becomes 700,
			// then 490.
			_feedbackExtent.Resize(0.7);
		}

		/// <summary>Starts the zoom action.</summary>
		public void StartZoomAction()
		{
			if (!this.ActionInProgress)
			{
				return;
			}
			if (_currentZoomType == RockerZoomType.None)
			{
				if (_zoomType == RockerZoomType.None)
				{
					return;
				}
				_currentZoomType = _zoomType;
			}

			// True when this is the first click, since no feedback box exists yet.
			Boolean firstClickMade = (_feedbackExtent == null);
			//Restart the timer
			StartTimer();

			//initial feedback size
			SetInitialExtent();

			if (!firstClickMade)//changing size
			{
				//A second click in a 'short' duration turns this into an "undo" of sorts
				if (Environment.TickCount - _previousTickCount < 250)
				{
					_currentZoomType = (_currentZoomType == RockerZoomType.ZoomIn) ? RockerZoomType.ZoomOut : RockerZoomType.ZoomIn;
				}
				ResizeFeedback();
			}
			else
			{
				//Used to track a zoom when it is intended and when a double-click
				this.OnStatusChanged(CapturingZoomExtent);
				_previousTickCount = Environment.TickCount;
			}

			//refresh
			this.Map.Invalidate();
		}
		#endregion

		#region Mouse movement, mouse clicks

		/// <summary>
		/// This method is called when the <see cref="MapAction.Map"/> control has a MouseDown event.
		/// Suspends map painting and records the anchor point of the pan.
		/// </summary>
		/// <param name="e">The <see cref="ESRI.ArcGIS.Mobile.MapActions.MapMouseEventArgs"/> instance containing the event data.</param>
		protected override void OnMapMouseDown(MapMouseEventArgs e)
		{
			if (!this.Map.IsValid)
			{
				return;
			}
			// While a zoom box is pending, dragging does not pan.
			if (_feedbackExtent != null)
			{
				return;
			}
			// Painting is held off during the drag so only the shifted background image shows
			// until mouse up.
			this.Map.SuspendOnPaint = true;
			_anchor.X = _last.X = e.X;
			_anchor.Y = _last.Y = e.Y;
		}

		/// <summary>
		/// This method is called when mouse moves over the <see cref="MapAction.Map"/> object.
		/// </summary>
		/// <param name="e">The <see cref="ESRI.ArcGIS.Mobile.MapActions.MapMouseEventArgs"/> instance containing the event data.</param>
		protected override void OnMapMouseMove(MapMouseEventArgs e)
		{
			if (!this.Map.IsValid || !this.ActionInProgress)
			{
				return;
			}
			if (_feedbackExtent != null)
			{
				return;
			}
			_last.X = e.X;
			_last.Y = e.Y;

			// Move the map along with the mouse.
			this.Map.OffsetBackgroundImage(_last.X - _anchor.X, _last.Y - _anchor.Y);
		}

		/// <summary>
		/// Called when the mouse is released after a movement on the map.
		/// </summary>
		/// <param name="e">The <see cref="ESRI.ArcGIS.Mobile.MapActions.MapMouseEventArgs"/> instance containing the event data.</param>
		protected override void OnMapMouseUp(MapMouseEventArgs e)
		{
			if (!this.Map.IsValid || !this.ActionInProgress)
			{
				return;
			}
			if (_feedbackExtent != null)
			{
				return;
			}

			Envelope extent = null;
			if (_anchor != _last)
			{
				extent = this.Map.GetExtent();
				// Screen Y grows downward and map Y upward, so the Y delta is reversed; dragging
				// right moves the extent left.
				extent.Offset(this.Map.ToMap(_anchor.X - _last.X), this.Map.ToMap(_last.Y - _anchor.Y));
			}
			// Painting resumes even when nothing moved; SetExtent ignores the null extent in that
			// case.
			this.Map.SuspendOnPaint = false;

			SetExtent(extent);
		}
		#endregion

		#region Keyboard commands

		/// <summary>
		/// Called when a key is pressed on the map.
		/// </summary>
		/// <param name="e">The <see cref="System.Windows.Forms.KeyEventArgs"/> instance containing the event data.</param>
		/// <remarks>You can use this routine to act on particular keystrokes (such as up arrows) when
		/// the action is active.</remarks>
		protected override void OnMapKeyDown(KeyEventArgs e)
		{
			if (!this.ActionInProgress)
			{
				return;
			}

			// move by the map distance of 10 pixels
			Double moveDistance = this.Map.ToMap(10);

			switch (e.KeyCode)
			{
				case Keys.Up:
					if (_feedbackExtent != null)
					{ // move the feedback
						StartTimer();
						_feedbackExtent.OffsetY(moveDistance);
						// Once the box leaves the view, the map pans half a screen to follow it;
						// otherwise a repaint is enough.
						if (_feedbackExtent.YMax > this.Map.GetExtent().YMax)
						{ // moving up 1/2 screen
							this.Map.Pan(0, this.Map.ClientRectangle.Height >> 1);
						}
						else
						{
							this.Map.Invalidate();
						}
					}
					else
					{
						this.Map.Pan(0, this.Map.ClientRectangle.Height >> 1);
					}
					break;
				case Keys.Down:
					if (_feedbackExtent != null)
					{ // move the feedback
						StartTimer();
						_feedbackExtent.OffsetY(-moveDistance);
						if (_feedbackExtent.YMin < this.Map.GetExtent().YMin)
						{ // moving down 1/2 screen
							// Unary minus binds tighter than the shift, so this is (-Height) >> 1;
							// for negative odd values it rounds away from zero.
							this.Map.Pan(0, -this.Map.ClientRectangle.Height >> 1);
						}
						else
						{
							this.Map.Invalidate();
						}
					}
					else
					{
						this.Map.Pan(0, -this.Map.ClientRectangle.Height >> 1);
					}
					break;
				case Keys.Left:
					if (_feedbackExtent != null)
					{ // move the feedback
						StartTimer();
						_feedbackExtent.OffsetX(-moveDistance);
						if (_feedbackExtent.XMin < this.Map.GetExtent().XMin)
						{ // moving left 1/2 screen
							this.Map.Pan(this.Map.ClientRectangle.Width >> 1, 0);
						}
						else
						{
							this.Map.Invalidate();
						}
					}
					else
					{
						this.Map.Pan(this.Map.ClientRectangle.Width >> 1, 0);
					}
					break;
				case Keys.Right:
					if (_feedbackExtent != null)
					{ // move the feedback
						StartTimer();
						_feedbackExtent.OffsetX(moveDistance);
						if (_feedbackExtent.XMax > this.Map.GetExtent().XMax)
						{ // moving right 1/2 screen
							this.Map.Pan(-this.Map.ClientRectangle.Width >> 1, 0);
						}
						else
						{
							this.Map.Invalidate();
						}
					}
					else
					{
						this.Map.Pan(-this.Map.ClientRectangle.Width >> 1, 0);
					}
					break;
				case Keys.Return:
					this.StartZoomAction();
					this.Map.Invalidate();
					break;
			}
		}
		#endregion

		#region Perform action

		/// <summary>Sets the map to the new extent</summary>
		/// <param name="extent"></param>
		protected void SetExtent(Envelope extent)
		{
			if (this.Map == null)
			{
				return;
			}

			if (extent == null)
			{
				return;
			}

			this.Map.SetExtent(extent);
			// Completed is raised only when no zoom box is pending.
			if (_feedbackExtent == null)
			{
				this.OnStatusChanged(Completed);
			}
		}
		#endregion

		#region Map paint

		/// <summary>
		/// Raises the foreground drawing event to render non-map drawing such as on top of annotation or markers.
		/// </summary>
		/// <param name="e">The <see cref="ESRI.ArcGIS.Mobile.MapActions.MapPaintEventArgs"/> instance containing the event data.</param>
		protected override void OnMapPaint(MapPaintEventArgs e)
		{
			try
			{
				if (!this.Map.IsValid)
				{
					return;
				}
				if (_feedbackExtent == null)
				{
					return;
				}

				if (_currentZoomType == RockerZoomType.ZoomIn)
				{
					DrawFeedbackBorder(e.Display);
				}
				else
				{
					DrawZoomOutFeedback(e.Display);
				}
			}
			finally
			{
				base.OnMapPaint(e);
			}
		}

		/// <summary>
		/// Draw the feedback of the map aciton 
		/// </summary>
		/// <param name="display"></param>
		private void DrawFeedbackBorder(Display display)
		{
			if (_feedbackExtent == null)
			{
				return;
			}

			Int32 borderWidth = 6;
			Rectangle innerRect = this.Map.ToClient(_feedbackExtent);
			Rectangle outerRect = this.Map.ToClient(_feedbackExtent);
			innerRect.Inflate(-borderWidth, -borderWidth);

			Point[] pts = new Point[11];
			pts[0] = new Point(outerRect.X, outerRect.Y);
			pts[10] = pts[0];
			pts[1] = new Point(outerRect.Right, outerRect.Y);
			pts[2] = new Point(outerRect.Right, outerRect.Bottom);
			pts[3] = new Point(outerRect.X, outerRect.Bottom);
			pts[4] = new Point(outerRect.X, outerRect.Y);
			pts[5] = new Point(innerRect.X, innerRect.Y);
			pts[6] = new Point(innerRect.X, innerRect.Bottom);
			pts[7] = new Point(innerRect.Right, innerRect.Bottom);
			pts[8] = new Point(innerRect.Right, innerRect.Y);
			pts[9] = new Point(innerRect.X, innerRect.Y);

			display.Graphics.FillPolygon(_rectangleBorderBrush, pts);
			display.Graphics.DrawRectangle(_rectangleBorderPen, innerRect);
			display.Graphics.DrawRectangle(_rectangleBorderPen, outerRect);

			// Now draw the arrowheads, initially with the outer arrowheads pointing
			// inward.

			Int32 centerX = outerRect.Left + (outerRect.Width >> 1);
			Int32 centerY = outerRect.Top + (outerRect.Height >> 1);

			pts = new Point[4];
			pts[0] = new Point(outerRect.Left + 1, centerY);
			pts[3] = pts[0]; // close the polygon
			pts[1] = new Point(innerRect.Left - 1, centerY + 4);
			pts[2] = new Point(innerRect.Left - 1, centerY - 4);
			display.Graphics.FillPolygon(_arrowBrush, pts);

			pts[0] = new Point(outerRect.Right - 1, centerY);
			pts[3] = pts[0]; // close the polygon
			pts[1] = new Point(innerRect.Right + 1, centerY - 4);
			pts[2] = new Point(innerRect.Right + 1, centerY + 4);
			display.Graphics.FillPolygon(_arrowBrush, pts);

			// These four triangles point outward, spanning the 6-pixel band at the middle of each
			// side.
			pts[0] = new Point(centerX, outerRect.Top + 1);
			pts[3] = pts[0]; // close the polygon
			pts[1] = new Point(centerX + 4, innerRect.Top - 1);
			pts[2] = new Point(centerX - 4, innerRect.Top - 1);
			display.Graphics.FillPolygon(_arrowBrush, pts);

			pts[0] = new Point(centerX, outerRect.Bottom - 1);
			pts[3] = pts[0]; // close the polygon
			pts[1] = new Point(centerX - 4, innerRect.Bottom + 1);
			pts[2] = new Point(centerX + 4, innerRect.Bottom + 1);
			display.Graphics.FillPolygon(_arrowBrush, pts);
		}

		private void DrawZoomOutFeedback(Display display)
		{
			// Get the output rectangle
			Rectangle destRect = this.Map.ToClient(_feedbackExtent);

			// Preserve the aspect ratio
			int clientAspect = (this.Map.ClientRectangle.Width << 16) / this.Map.ClientRectangle.Height;
			int w = destRect.Width;
			int h = destRect.Height;
			// Shrinks whichever side is too long so the preview keeps the window's shape, then
			// centres it in the box.
			if ((clientAspect * h) > (w << 16))
			{
				h = (w << 16) / clientAspect;
			}
			else if (((w << 16) / clientAspect) > h)
			{
				w = (clientAspect * h) >> 16;
			}
			int left = ((destRect.Left + destRect.Right - w) >> 1);
			int top = ((destRect.Top + destRect.Bottom - h) >> 1);
			destRect = new Rectangle(left, top, w, h);

			// Cache the images
			if (_imageNormal == null)
			{
				// The map image is taken once per zoom and reused on repaints; CleanupImages frees
				// it when the zoom ends or is cancelled.
				_imageNormal = display.GetMapImage();

				_imageDark = new MapImage(_imageNormal);
				_imageDark.FillColor(_shadowColor);
			}

			// Get the shrunken image to draw
			MapImage scaled = _imageNormal.Scale(w, h);
			try
			{
				// Draw both images
				if (scaled != null)
				{
					// The whole view is dimmed first, then the scaled live image is drawn in the
					// box, then the frame on top.
					display.DrawMapImage(_imageDark, 0, 0, 0);
					display.DrawMapImage(scaled, destRect.Left, destRect.Top, 0);
				}
				this.DrawFeedbackBorder(display);
			}
			finally
			{
				// Clear the scaled image
				if (scaled != null)
				{
					scaled.Dispose();
				}
			}
		}
		#endregion

		private void CleanupImages()
		{
			if (_imageNormal != null)
			{
				_imageNormal.Dispose();
				_imageNormal = null;
			}
			if (_imageDark != null)
			{
				_imageDark.Dispose();
				_imageDark = null;
			}
		}

		/// <summary>
		/// Cancels the map action as if the user cancelled the action explicitly.
		/// </summary>
		public override void Cancel()
		{
			if (_feedbackExtent == null)
			{
				return;
			}
			try
			{
				if (this.Map == null || !this.Map.IsValid)
				{
					return;
				}
				// Cleared before the repaint so OnMapPaint draws no box; on another thread the
				// repaint is posted to the UI thread without waiting.
				_feedbackExtent = null;

				if (this.Map.InvokeRequired)
				{
					this.Map.BeginInvoke(new ThreadStart(() => this.Map.Invalidate()));
				}
				else
				{
					this.Map.Invalidate();
				}
			}
			finally
			{
				// Runs even on the early return for an invalid map, so the base cancel and image
				// cleanup always happen once a box existed.
				base.Cancel();
				CleanupImages();
				_currentZoomType = RockerZoomType.None;
			}
		}

		/// <summary>
		/// Returns a <see cref="System.String"/> that represents this instance.
		/// </summary>
		/// <returns>
		/// A <see cref="System.String"/> that represents this instance.
		/// </returns>
		public override String ToString()
		{
			return "RockerMapAction";
		}
	}
}
