using System;
using System.Windows.Forms;
using System.Drawing;


using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile.WinForms
{
    using Symbol = ESRI.ArcGIS.Mobile.FeatureCaching.Symbol;
    /// <summary>
    /// Provides zoom-out capability over a map; the map is zoomed-out 
    /// so as to locate the current extent inside the original one.
    /// </summary>
	public class ZoomOutMapAction : MapAction
	{
        /// <summary>
        /// Indicates that the action is in the process of capturing the new extent.
        /// </summary>
        public const int CapturingZoomExtent = 1300;

		/// <summary>
		/// Constructor
		/// </summary>
		public ZoomOutMapAction() : base(true)
		{

            // The shaded surround and the scaled preview are drawn only when this is set to false.
            SimpleFeedback = true;
		}

	    /// <summary>
        /// Releases the unmanaged resources used by the object and optionally releases the managed resources.
	    /// </summary>
        /// <param name="disposing">
        /// true to release both managed and unmanaged resources; false to release only unmanaged resources.
        /// </param>
	    protected override void Dispose(bool disposing)
	    {
	        try
	        {
	            // On the finalizer path only the base class is released; the pen and brush are
	            // left alone.
	            if (!disposing)
	            {
	                return;
	            }

	            if (_outlinePen != null)
	            {
	                _outlinePen.Dispose();
	            }
	            _outlinePen = null;
	            if (_shadowBrush != null)
	            {
	                _shadowBrush.Dispose();
	            }
	            _shadowBrush = null;
	        }
	        finally
	        {
	            base.Dispose(disposing);
	        }
	    }

        /// <summary>
        /// An alpha of 127 gives a roughly half-transparent shade outside the drag box.
        /// </summary>
        private SolidBrush _shadowBrush = new SolidBrush(Symbol.CreateColorWithAlpha(Color.Black, 127));
        private Pen	_outlinePen	= new Pen(Color.Black, 2.0f);
		private Point _anchor = new Point();
		private Point _last	= new Point();

        /// <summary>
        /// Gets or sets a boolen value indicating whether 
        /// to provide simple feedback or not (hiding everything outside the zoom-in rectangle)
        /// </summary>
        public bool SimpleFeedback { get; set; }

		/// <summary>
		/// Called when the mouse buttons are pressed over the map.
		/// </summary>
		protected override void OnMapMouseDown(MapMouseEventArgs e)
		{
            // Only a left-button press starts a drag.
            if (!Map.IsInitialized || e.Button != System.Windows.Forms.MouseButtons.Left)
            {
                return;
            }

            this.ActionInProgress = true;

            _anchor.X = _last.X = e.X;
            _anchor.Y = _last.Y = e.Y;

            OnStatusChanged(CapturingZoomExtent);
		}

		/// <summary>
		/// Called when the mouse is moved over the map.
		/// </summary>
		protected override void OnMapMouseMove(MapMouseEventArgs e)
		{
            if (!Map.IsInitialized || !this.ActionInProgress)
            {
                return;
            }

			// An unchanged position skips the repaint.
			if (_last.X	== e.X && _last.Y == e.Y)
			{
				return;
			}

			_last.X = e.X;
			_last.Y = e.Y;
            Map.Invalidate();
        }

		/// <summary>
		/// Called when the mouse button is released over the map.
		/// </summary>
		protected override void OnMapMouseUp(MapMouseEventArgs e)
		{
            if (!Map.IsInitialized || !this.ActionInProgress)
            {
                return;
            }

            this.ActionInProgress = false;

			// A click, or a purely horizontal or vertical drag, gives a box with no width or
			// height, which has no aspect ratio; in that case no zoom is applied.
			bool zoomOutAllowed = (_anchor.X != _last.X && _anchor.Y != _last.Y);
			if (zoomOutAllowed)
			{
                Map.Extent = ComputeZoomOutExtent();
            }

			// paint only if extent hasn't been set ...
			if (!zoomOutAllowed)
			{
                Map.Invalidate();
			}

			OnStatusChanged(MapAction.Completed);
		}

		/// <summary>
		/// Called when paint event has occurred over the map.
		/// </summary>
		protected override void OnMapPaint(MapPaintEventArgs e)
		{
            // Both points still at the origin means no drag has happened yet.
            if (_anchor.IsEmpty && _last.IsEmpty)
            {
                return;
            }

			if (!ActionInProgress)
			{
				return;
			}

            DrawZoomOutFeedback(e);

	        base.OnMapPaint(e);
        }

		/// <summary>
		/// Cancel action.
		/// </summary>
		public override void Cancel()
		{
		    try
		    {
                this.ActionInProgress = false;
		        if (Map == null)
		        {
		            return;
		        }
		        Map.Invalidate();
		    }
		    finally
		    {
		        base.Cancel();
		    }
		}

        private void DrawZoomOutFeedback(PaintEventArgs e)
		{
			Rectangle	rect = new Rectangle(
                Math.Min(_anchor.X, _last.X),
                Math.Min(_anchor.Y, _last.Y),
                Math.Abs(_anchor.X - _last.X),
                Math.Abs(_anchor.Y - _last.Y));
			if (!SimpleFeedback)
			{
				// Everything outside the box is shaded and the whole current map is drawn shrunk
				// into the box, previewing where the current view will sit.
				Region region = new Region(Map.ClientRectangle);
				region.Exclude(rect);
                e.Graphics.FillRegion(_shadowBrush, region);
				using(Bitmap bitmap = Map.ToBitmap())
				{
					e.Graphics.DrawImage( bitmap, rect, Map.ClientRectangle, GraphicsUnit.Pixel );
				}
			}
           e.Graphics.DrawRectangle(_outlinePen, rect);
		}

        private Envelope ComputeZoomOutExtent()
		{
		    Envelope parameter = Map.ToMap(new Rectangle(
                Math.Min(_anchor.X, _last.X),
                Math.Min(_anchor.Y, _last.Y),
				Math.Abs(_last.X - _anchor.X),
                Math.Abs(_last.Y - _anchor.Y)));

		    // The dragged box is trimmed about its centre to the client's aspect ratio. Example: a
		    // 400x200 client (ratio 2) and a 100x100 map box give a 100x50 box.
		    double ratioRect = (double)Map.ClientRectangle.Width / Map.ClientRectangle.Height;
		    double ratio = parameter.Width / parameter.Height;
			if (ratio > ratioRect)
			{
				// extends height
				double deltaHeight = parameter.Height * ratioRect;
				parameter.XMin += (parameter.Width - deltaHeight) * 0.5f;
				parameter.XMax = parameter.XMin + deltaHeight;

			}
			else 
			{
				// extends width
				double deltaWidth = parameter.Width / ratioRect;
				parameter.YMin += (parameter.Height - deltaWidth) * 0.5f;
				parameter.YMax = parameter.YMin + deltaWidth;
			}

			double anchorX = parameter.XCenter;
			double anchorY = parameter.YCenter;
			double anchorWidth = parameter.Width;

			// The box centre and width are read before parameter is reused for the current extent.
			parameter = Map.Extent;

			// A zero-width box would divide by zero, so the extent is returned unchanged.
			if (anchorWidth == 0)
			{
				return parameter;
			}

			double currentX = parameter.XCenter;
			double currentY = parameter.YCenter;

			// Example: a current width of 200 and a box width of 100 give a factor of 2. A current
			// centre of 0 with a box centre of 20 moves the new centre to -40.
			double zoomFactor = parameter.Width / anchorWidth;
            parameter.Resize(zoomFactor);
            parameter.CenterAt(
				(currentX + (currentX - anchorX) * zoomFactor),
				(currentY + (currentY - anchorY) * zoomFactor));

            return parameter;
		}

		/// <summary>
		/// Provides a description of the <see cref="ZoomOutMapAction"/> class.
		/// </summary>
		/// <returns></returns>
		public override string ToString()
		{
			return "ZoomOutMapAction";
		}
	}

    /// <summary>
    /// Provides zoom-in/out capability on a display
    /// </summary>
	public class ZoomInOutMapAction : MapAction
	{
        /// <summary>
        /// Indicates that the action is in the process of capturing the new extent.
        /// </summary>
		public const int CapturingZoomExtent = 1300;

		/// <summary>
		/// Constructor
		/// </summary>
		public ZoomInOutMapAction() : base(true)
		{
		}

        private Point _anchor = new Point();
		private Point _last	= new Point();

		/// <summary>
		/// Called when the mouse buttons are pressed over the map.
		/// </summary>
		protected override void OnMapMouseDown(MapMouseEventArgs e)
		{
            if (!Map.IsInitialized || e.Button != System.Windows.Forms.MouseButtons.Left)
            {
                return;
            }

			this.ActionInProgress = true;

            _anchor.X = _last.X = e.X;
            _anchor.Y = _last.Y = e.Y;

			OnStatusChanged(CapturingZoomExtent);
		}

		/// <summary>
		/// Called when the mouse is moved over the map.
		/// </summary>
		protected override void OnMapMouseMove(MapMouseEventArgs e)
		{
            // This check runs in debug builds only.
            System.Diagnostics.Debug.Assert(Map != null, "Map should be assigned");

		    if (!Map.IsInitialized || !this.ActionInProgress)
			{
				return;
			}

			if (_last.X	== e.X && _last.Y == e.Y)
			{
				return;
			}

			_last.X = e.X;
			_last.Y = e.Y;
			Map.Invalidate();
		}

		/// <summary>
		/// Called when the mouse button is released over the map.
		/// </summary>
		protected override void OnMapMouseUp(MapMouseEventArgs e)
		{
            if (!Map.IsInitialized || !this.ActionInProgress)
            {
                return;
            }

			this.ActionInProgress = false;

			bool zoomInOutAllowed = (_anchor.X != _last.X && _anchor.Y != _last.Y);
			if (zoomInOutAllowed)
			{
                Map.Extent = ComputeZoomInOutExtent();
			}

			// paint only if extent hasn't been set ...
			if (!zoomInOutAllowed)
			{
				Map.Invalidate();
			}

			OnStatusChanged(MapAction.Completed);
		}

		/// <summary>
		/// Called when paint event has occurred over the map.
		/// </summary>
		protected override void OnMapPaint(MapPaintEventArgs e)
		{
            // The base paint runs even if drawing the feedback throws.
            try
            {
                DrawZoomInOutFeedback(e);
            }
            finally
            {
                base.OnMapPaint(e);
            }
        }

		/// <summary>
		/// Cancel action.
		/// </summary>
		public override void Cancel()
		{
		    try
		    {
                this.ActionInProgress = false;
		        if (Map == null)
		        {
		            return;
		        }
		        Map.Invalidate();
		    }
		    finally
		    {
		        base.Cancel();
		    }
		}

		// Paint the feedback only during the operation
        private void DrawZoomInOutFeedback(MapPaintEventArgs e)
		{
			if (!ActionInProgress)
			{
				return;
			}

			// The vertical drag is doubled and measured against client height; dragging up gives a
			// positive value and zooms out. Example: a 400 px high client and a 100 px drag up
			// give a factor of 0.5.
			int deltaY = (_anchor.Y - _last.Y) << 1;

		    double factor = deltaY / (double) Map.ClientRectangle.Height;

		    Rectangle clientRect = Map.ClientRectangle;
		    if (factor > 0f)
			{
				// ZOOM OUT
				if (factor > 0.95)
				{
					factor = 0.95;
				}

				// Inflate adds the amount to each side, so halving it grows the total size by
				// factor times the client size: a width of 600 at 0.5 grows by 150 per side.
				clientRect.Inflate( Convert.ToInt32((factor * Map.ClientRectangle.Width))>>1, Convert.ToInt32((factor * Map.ClientRectangle.Height))>>1);
                using (Bitmap bitmap = Map.ToBitmap())
				{
					e.Graphics.DrawImage(bitmap, clientRect, Map.ClientRectangle, GraphicsUnit.Pixel );
				}
			} 
			else if (factor < 0f)  
			{
				// ZOOM IN
				if (factor < -0.95)
				{
					factor = -0.95;
				}
                using (Bitmap bitmap = Map.ToBitmap())
				{
					using (SolidBrush drawBrush = new SolidBrush( Map.BackColor ) )
					{
						// The shrunken image leaves a margin, so the client area is first filled
						// with the background colour.
						e.Graphics.FillRectangle(drawBrush, Map.ClientRectangle );
					}

                    clientRect.Inflate(Convert.ToInt32((factor*Map.ClientRectangle.Width)) >> 1, Convert.ToInt32((factor*Map.ClientRectangle.Height)) >> 1);
                    e.Graphics.DrawImage(bitmap, clientRect, Map.ClientRectangle, GraphicsUnit.Pixel);
				}
			}
		}

        private Envelope ComputeZoomInOutExtent()
		{
            int deltaHeight = (_anchor.Y - _last.Y) << 1;
            double heightRatio = deltaHeight / (double)Map.ClientRectangle.Height;
            Envelope parameter = Map.Extent;
            if (heightRatio > 0)
			{
				// ZOOM-OUT
				if (heightRatio > 0.95)
				{
					// The clamp keeps the drag from asking for more than a 0.95 ratio; after it,
					// the ratio becomes -0.475.
					heightRatio = 0.95;
				}
				heightRatio *= -0.5;
                parameter.Resize(heightRatio*parameter.Width, heightRatio*parameter.Height);
			}
			else
			{
				// ZOOM-IN
				if (heightRatio < -0.95)
				{
					heightRatio = -0.95;
				}
					
				// The -0.95 clamp keeps 1 + heightRatio at 0.05 or more, so the division neither
				// reaches zero nor flips sign. Example: -0.5 becomes -1, then 0.5; -0.95 becomes
				// -19, then 9.5.
				heightRatio = heightRatio / (1 + heightRatio);
				heightRatio *= -0.5;
				parameter.Resize(heightRatio*parameter.Width, heightRatio*parameter.Height);
			}
            return parameter;
		}

		/// <summary>
		/// Treat key down event, giving an implementation to zooming within the map using the cursor keys,
		/// up and down for zooming in and out respectively.
		/// </summary>
		protected override void	OnMapKeyDown( KeyEventArgs e )
		{
            Envelope extent = Map.Extent;
            switch (e.KeyCode)
			{
				// The Up key multiplies by 0.7 and the Down key by 1.3; any other key reassigns
				// the unchanged extent.
				case Keys.Up:
					extent.Resize(.7);
					break;
				case Keys.Down:
					extent.Resize(1.3);
					break;
			}
			Map.Extent = extent;
		}

		/// <summary>
		/// Provides a description of the <see cref="ZoomInOutMapAction"/> class.
		/// </summary>
		/// <returns></returns>
		public override string ToString()
		{
			return "ZoomInOutMapAction";
		}
	}
}
