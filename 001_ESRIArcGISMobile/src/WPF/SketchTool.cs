using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

using ESRI.ArcGIS.Mobile.Geometries;
using System.Windows.Forms;

using Geometry = ESRI.ArcGIS.Mobile.Geometries.Geometry;
using Keys = System.Windows.Forms.Keys;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile.WPF
{
    /// <summary>
    /// Represents the sketch tool.
    /// </summary>
    public abstract class SketchTool : UIElement
    {
        /// <summary>
        /// Represents the feedback ellipse thickness.
        /// </summary>
        private const double _feedbackEllipseThickness = 3d;

        /// <summary>
        /// Represents the first feedback pen.
        /// </summary>
        private Pen _feedbackPen;

        /// <summary>
        /// Represents the second feedback pen.
        /// </summary>
        private Pen _feedbackPen1;

        /// <summary>
        /// Represents the third feedback pen.
        /// </summary>
        private Pen _feedbackPen2;

        /// <summary>
        /// Represents the another feedback pen.
        /// </summary>
        private Pen _feedbackPenRed;

        /// <summary>
        /// Represents the another feedback pen.
        /// </summary>
        private Pen _feedbackPenBlue;

        /// <summary>
        /// Represents the current mouse point.
        /// </summary>
        private System.Windows.Point _currentMousePoint;

        /// <summary>
        /// Represents the current cursor point.
        /// </summary>
        private System.Windows.Point _currentCursorPoint;

        /// <summary>
        /// Represents the feedback circle offset in client coordinates unit.
        /// </summary>
        private double _feedbackCircleOffsetClient;

        /// <summary>
        /// Initializes a new instance of the <see cref="SketchTool"/> class.
        /// </summary>
        protected SketchTool()
        {
            // Pen for the anchor-to-cursor feedback lines.
            _feedbackPen = new Pen(Brushes.Goldenrod, _feedbackEllipseThickness);
            var tGroup = new TransformGroup();
            // The transform is applied in the brush's 0..1 bounding-box space, centred on 0.5,0.5.
            tGroup.Children.Add(new ScaleTransform(0.309d, 1.098d, 0.5d, 0.5d));
            tGroup.Children.Add(new SkewTransform(0d, 0d, 0.5d, 0.5d));
            tGroup.Children.Add(new RotateTransform(-58.54d, 0.5d, 0.5d));
            tGroup.Children.Add(new TranslateTransform(-0.334d, -0.163d));
            // Stops are listed out of offset order; WPF sorts gradient stops by offset, so the
            // white stop at 0.401 falls between the two black ones.
            var brush = new LinearGradientBrush(new GradientStopCollection(3)
                        { // Black = R:0,G:0,B:0; White = R:255,G:255,B:255
                            new GradientStop(Colors.Black, 0.0d),
                            new GradientStop(Colors.Black, 1.0d),
                            new GradientStop(Colors.White, 0.4010d)
                        });
            brush.MappingMode = BrushMappingMode.RelativeToBoundingBox;
            brush.EndPoint = new System.Windows.Point(0.482d, 1.0d);
            brush.StartPoint = new System.Windows.Point(0.518d, 0.0d);
            brush.Opacity = 0.5d;
            brush.RelativeTransform = tGroup;
            _feedbackPen1 = new Pen(brush, _feedbackEllipseThickness);

            {
                // Only the 0.93..1.0 band of the radius shades: black, then white at 0.952, then
                // black, giving a thin rim on the circle.
                var rBrush = new RadialGradientBrush(new GradientStopCollection(3) 
                            { // Black = R:0,G:0,B:0; White = R:255,G:255,B:255
                                new GradientStop(Colors.White, 0.952d),
                                new GradientStop(Colors.Black, 1.0d),
                                new GradientStop(Colors.Black, 0.93d)
                            });
                rBrush.Opacity = 0.5d;
                _feedbackPen2 = new Pen(rBrush, _feedbackEllipseThickness);
                _feedbackPenRed = new Pen(Brushes.Red, 10d);
                _feedbackPenBlue = new Pen(Brushes.Blue, 10d);
                _feedbackPenBlue.DashStyle = DashStyles.DashDot;

                // Tolerance is 25, the square of 5; DeleteVertexSketchTool compares it with the
                // distance from GetNearestVertex.
                Tolerance = Math.Pow(5d, 2d);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether sketch tool is activated.
        /// </summary>
        protected bool IsActivated { get; set; }

        /// <summary>
        /// Gets the map the graphic layer of the sketch tool is attached to.
        /// </summary>
        private IMap Map
        {
            // Throws until the tool has been attached, because GraphicLayer is null before that.
            get { return GraphicLayer.Map; }
        }

        /// <summary>
        /// Gets the graphic layer my attached to the sketch tool.
        /// </summary>
        protected internal GraphicLayer GraphicLayer { get; private set; }

        /// <summary>
        /// Gets the tolerance for the sketch tool
        /// </summary>
        protected double Tolerance { get; private set; }

        /// <summary>
        /// Gets a value indicated whether a sketching has been started.
        /// </summary>
        protected bool IsSketchingStarted { get; private set; }

        /// <summary>
        /// Gets or sets the selected geometry by sketch tool.
        /// </summary>
        protected Geometry SelectedGeometry
        {
            get { return GraphicLayer.SelectedGeometry; }
            set { GraphicLayer.SelectedGeometry = value; }
        }

        /// <summary>
        /// Gets the first anchor coordinate to draw feedback line from anchor point to the mouse location.
        /// </summary>
        /// <returns>The first anchor coordinate or null if not exists.</returns>
        protected virtual Coordinate GetFirstAnchorCoordinate()
        {
            // Null means no anchor line is drawn; subclasses override it to supply a point.
            return null;
        }

        /// <summary>
        /// Gets the second anchor coordinate to draw feedback line from anchor point to the mouse location.
        /// </summary>
        /// <returns>The first anchor coordinate or null if not exists.</returns>
        protected virtual Coordinate GetSecondAnchorCoordinate()
        {
            return null;
        }

        /// <summary>
        /// Gets the <see cref="DrawingContext"/> context from <see cref="UIElement.OnRender"/>
        /// </summary>
        /// <param name="drawingContext">The drawing context.</param>
        protected override void OnRender(DrawingContext drawingContext)
        {
            DrawFeedback(drawingContext);
        }

        /// <summary>
        /// Get the <see cref="MouseEventArgs"/> when the user moves the mouse
        /// </summary>
        /// <param name="e">MapMouseEventArgs that contains the event data.</param>
        protected virtual void OnMapMouseMove(MapMouseEventArgs e)
        {
        }

        /// <summary>
        /// Get the <see cref="MouseEventArgs"/> when the user presses mouse button
        /// </summary>
        /// <param name="e">MapMouseEventArgs that contains the event data.</param>
        protected virtual void OnMapMouseButtonDown(MapMouseEventArgs e)
        {
        }

        /// <summary>
        /// Get the <see cref="MouseEventArgs"/> when the user releases mouse button.
        /// </summary>
        /// <param name="e">MapMouseEventArgs that contains the event data.</param>
        protected virtual void OnMapMouseButtonUp(MapMouseEventArgs e)
        {
        }

        /// <summary>
        /// Get the <see cref="MouseEventArgs"/> when the user leaves the map.
        /// </summary>
        /// <param name="e">MapMouseEventArgs that contains the event data.</param>
        protected virtual void OnMapMouseLeave(MapMouseEventArgs e)
        {
        }

        /// <summary>
        /// Get the <see cref="MouseEventArgs"/> when the user enters the map.
        /// </summary>
        /// <param name="e">MapMouseEventArgs that contains the event data.</param>
        protected virtual void OnMapMouseEnter(MapMouseEventArgs e)
        {
        }

        /// <summary>
        /// Finds a net geometry under cursor, geometry should be hit by point, returns null if geometry does not exiests.
        /// </summary>
        /// <param name="point">A client point.</param>
        /// <returns>Net geometry under cursor.</returns>
        protected virtual Geometry FindGeometry(Point point)
        {
            var windowsPoint = new System.Windows.Point(point.X, point.Y);
            return GraphicLayer.FindGeometry(windowsPoint);
        }

        /// <summary>
        /// Attaches a sketch tool to a <see cref="GraphicLayer"/>.
        /// </summary>
        /// <param name="graphicLayer">The <see cref="GraphicLayer"/> that the tool attaches to.</param>
        /// <exception cref="InvalidOperationException">Raised when <see cref="GraphicLayer"/> hasn't be added to layouts.</exception>
        public virtual void AttachToSketchGraphicLayer(GraphicLayer graphicLayer)
        {
            // do nothing if we already started sketching
            if (IsSketchingStarted)
                return;
            // The map is needed for the event subscriptions below and for SetFeedbackSize.
            if (graphicLayer.Map == null)
                throw new InvalidOperationException("GraphicLayer should be added to the Map control");

            GraphicLayer = graphicLayer;
            // Guards against adding this tool twice when it is already a child of the layer.
            if (!graphicLayer.Children.Contains(this))
                graphicLayer.Children.Add(this);
            // Sizes the snapping circle once now; the size is then kept current on every extent
            // change.
            SetFeedbackSize();

            GraphicLayer.Map.MouseLeftButtonDown += SkTool_MouseLeftButtonDown;
            GraphicLayer.Map.MouseLeftButtonUp += SketchTool_MouseLeftButtonUp;
            GraphicLayer.Map.MouseMove += SkTool_MouseMove;
            GraphicLayer.Map.MouseEnter += SketchTool_MouseEnter;
            GraphicLayer.Map.MouseLeave += SketchTool_MouseLeave;
            Map.ExtentChanged += Map_ExtentChanged;
            // Set last so the mouse handlers ignore events until attachment is complete; a second
            // attach call returns early at the top.
            IsSketchingStarted = true;
        }

        private void Map_ExtentChanged(object sender, System.EventArgs e)
        {
            SetFeedbackSize();
        }

        /// <summary>
        /// In map units the tolerance must be converted on each zoom; in pixels it is fixed. Any
        /// other unit keeps the previous size.
        /// </summary>
        private void SetFeedbackSize()
        {
            if (Map == null || Map.SnappingEnvironment == null)
                return;
            switch (Map.SnappingEnvironment.ToleranceUnits)
            {
                case SnapToleranceUnits.MapUnits:
                    _feedbackCircleOffsetClient = Map.ToClient(Map.SnappingEnvironment.ToleranceInMapUnits);
                    break;
                case SnapToleranceUnits.Pixel:
                    _feedbackCircleOffsetClient = Map.SnappingEnvironment.ToleranceInClientUnits;
                    break;
            }
        }

        /// <summary>
        /// Detaches a sketch tool from a <see cref="GraphicLayer"/>.
        /// </summary>
        public virtual void DetachFromSketchGraphicLayer()
        {
            // do nothing if we already start sketching
            if (!IsSketchingStarted)
                return;
            // Cleared first, so a handler that fires during detach returns early.
            IsSketchingStarted = false;
            if (GraphicLayer.Children.Contains(this))
                GraphicLayer.Children.Remove(this);

            GraphicLayer.Map.MouseLeftButtonDown -= SkTool_MouseLeftButtonDown;
            GraphicLayer.Map.MouseLeftButtonUp -= SketchTool_MouseLeftButtonUp;
            GraphicLayer.Map.MouseMove -= SkTool_MouseMove;
            GraphicLayer.Map.MouseEnter -= SketchTool_MouseEnter;
            GraphicLayer.Map.MouseLeave -= SketchTool_MouseLeave;
            Map.ExtentChanged -= Map_ExtentChanged;
        }
        
        void SketchTool_MouseEnter(object sender, System.Windows.Input.MouseEventArgs e)
        {
            if (!IsActivated)
                return;
            // Only events whose source is the map itself are forwarded; events bubbling up from
            // child elements are ignored.
            if (!IsSketchingStarted || !e.Source.Equals(Map))
                return;
            var point = e.GetPosition((IInputElement)VisualParent);
            // The cast truncates toward zero, so 10.7 becomes 10; the map API takes integer client
            // points.
            var deviceLocation = new Point((int)point.X, (int)point.Y);
            MapMouseEventArgs args = new MapMouseEventArgs(MouseButtons.None, -1, deviceLocation.X, deviceLocation.Y, -1, Map.ToMap(deviceLocation));
            OnMapMouseEnter(args);
            if (args.Handled)
                e.Handled = true;
        }

        void SketchTool_MouseLeave(object sender, System.Windows.Input.MouseEventArgs e)
        {
            if (!IsActivated)
                return;
            if (!IsSketchingStarted || !e.Source.Equals(Map))
                return;
            var point = e.GetPosition((IInputElement)VisualParent);
            var deviceLocation = new Point((int)point.X, (int)point.Y);
            MapMouseEventArgs args = new MapMouseEventArgs(MouseButtons.None, -1, deviceLocation.X, deviceLocation.Y, -1, Map.ToMap(deviceLocation));
            OnMapMouseLeave(args);
            if (args.Handled)
                e.Handled = true;
        }

        private void SkTool_MouseMove(object sender, System.Windows.Input.MouseEventArgs e)
        {
            if (!IsActivated)
                return;
            if (!IsSketchingStarted || !e.Source.Equals(Map))
                return;
            _currentMousePoint = e.GetPosition((IInputElement)VisualParent);
            // The cursor point keeps the raw mouse position for the tolerance circle, while
            // _currentMousePoint may move to the snapped spot.
            _currentCursorPoint.X = _currentMousePoint.X;
            _currentCursorPoint.Y = _currentMousePoint.Y;
            var deviceLocation = new Point((int)_currentMousePoint.X, (int)_currentMousePoint.Y);
            var mapLocation = Map.ToMap(deviceLocation);

            // snap
            if (Map.SnappingEnvironment.Active && Map.SnappingEnvironment.ShowToleranceRadius && Control.ModifierKeys != Keys.Shift)
            {
                var snappedLocation = new Coordinate(mapLocation);
                Map.SnappingEnvironment.Snap(snappedLocation, false);
                // Client coordinates are recomputed only when the snap actually moved the point,
                // so there is no extra round-trip.
                if (mapLocation.CompareTo(snappedLocation) != 0)
                {
                    mapLocation.Assign(snappedLocation);
                    deviceLocation = Map.ToClient(mapLocation);
                }
            }
            
            _currentMousePoint.X = Convert.ToDouble(deviceLocation.X);
            _currentMousePoint.Y = Convert.ToDouble(deviceLocation.Y);
            // Redraws the feedback for the new raw and snapped positions.
            InvalidateVisual();
            MapMouseEventArgs args = new MapMouseEventArgs(MouseButtons.None, -1, deviceLocation.X, deviceLocation.Y, -1, mapLocation);
            OnMapMouseMove(args);
            if (args.Handled)
                e.Handled = true;
        }

        private void SkTool_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            if (!IsActivated)
                return;
            if (!IsSketchingStarted || !e.Source.Equals(Map))
                return;
            // Uses the last snapped position from MouseMove rather than the click position, so
            // clicks land on the snap target.
            var deviceLocation = new Point((int)_currentMousePoint.X, (int)_currentMousePoint.Y);
            MapMouseEventArgs args = new MapMouseEventArgs(MouseButtons.Left, e.ClickCount, deviceLocation.X, deviceLocation.Y, -1, Map.ToMap(deviceLocation));
            OnMapMouseButtonDown(args);
            if (args.Handled)
                e.Handled = true;
        }

        private void SketchTool_MouseLeftButtonUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            if (!IsActivated)
                return;
            if (!IsSketchingStarted || !e.Source.Equals(Map))
                return;
            var deviceLocation = new Point((int)_currentMousePoint.X, (int)_currentMousePoint.Y);
            MapMouseEventArgs args = new MapMouseEventArgs(MouseButtons.Left, e.ClickCount, deviceLocation.X, deviceLocation.Y, -1, Map.ToMap(deviceLocation));
            OnMapMouseButtonUp(args);
            if (args.Handled)
                e.Handled = true;
        }
        
        /// <summary>
        /// Shows feedback for a sketch tool.
        /// </summary>
        /// <param name="drawingContext">The drawing context.</param>
        protected void DrawFeedback(DrawingContext drawingContext)
        {
            if (!IsActivated)
                return;
            // Drawing order puts the tolerance circles under the anchor lines.
            DrawPositionFeedback(drawingContext);
            Coordinate coord = GetFirstAnchorCoordinate();
            if (coord != null)
            {
                Point pt = Map.ToClient(coord);
                drawingContext.DrawLine(_feedbackPen, new System.Windows.Point(Convert.ToDouble(pt.X), Convert.ToDouble(pt.Y)), _currentMousePoint);
            }
            coord = GetSecondAnchorCoordinate();
            if (coord != null)
            {
                Point pt = Map.ToClient(coord);
                drawingContext.DrawLine(_feedbackPen, new System.Windows.Point(Convert.ToDouble(pt.X), Convert.ToDouble(pt.Y)), _currentMousePoint);
            }
        }

        /// <summary>
        /// Shows feedback user when cursor in the range of feedback circle around the mouse.
        /// </summary>
        /// <param name="drawingContext">The drawing context.</param>
        private void DrawPositionFeedback(DrawingContext drawingContext)
        {
            if (!IsActivated)
                return;
            if (!Map.SnappingEnvironment.Active || !Map.SnappingEnvironment.ShowToleranceRadius)
                return;
            // Each shape is drawn twice, radial pen first, then linear pen, layering the two
            // gradient strokes.
            drawingContext.DrawEllipse(null, _feedbackPen2, _currentCursorPoint, _feedbackCircleOffsetClient, _feedbackCircleOffsetClient);
            drawingContext.DrawEllipse(null, _feedbackPen1, _currentCursorPoint, _feedbackCircleOffsetClient, _feedbackCircleOffsetClient);
            // The small rings mark the snapped point, which differs from the circle centre when a
            // snap occurred.
            drawingContext.DrawEllipse(null, _feedbackPen2, _currentMousePoint, 4d, 4d);
            drawingContext.DrawEllipse(null, _feedbackPen1, _currentMousePoint, 1d, 1d);
        }

        /// <summary>
        /// De-activates tool.
        /// </summary>
        public virtual void Deactivate()
        {
            // Invalidated before the flag is cleared; the render itself runs later, when
            // DrawFeedback sees IsActivated false and draws nothing.
            InvalidateVisual(); // clear the feed back
            IsActivated = false;
        }

        /// <summary>
        /// Activates tool.
        /// </summary>
        public virtual void Activate()
        {
            IsActivated = true;
        }
    }
}
