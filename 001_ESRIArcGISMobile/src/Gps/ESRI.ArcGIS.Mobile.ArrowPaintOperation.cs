using System;

using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.Gps {
	/// <summary>
	/// Draws an orientable arrow on specific given coordinates to the display.
	/// </summary>
	internal class ArrowPaintOperation : PointPaintOperation, IOrientablePointPaintOperation {
		private const double radianRatio = Math.PI / 180.0;
		private double _angle;
		/// <summary>
		/// Arrow outline at a nominal point size of 20, tip at (0,-9); it is scaled by PointSize/20
		/// on the first draw.
		/// </summary>
		private System.Drawing.Point[] _points = new System.Drawing.Point[] {new System.Drawing.Point(-5, 7), new System.Drawing.Point(-1, 3), new System.Drawing.Point(1, 3), new System.Drawing.Point(5, 7), new System.Drawing.Point(0, -9)};
		private System.Drawing.Point[] _scalePoints;
		private System.Drawing.Point[] _drawingPoints;

		/// <summary>
		/// Default constructor.
		/// </summary>
		public ArrowPaintOperation() {
		}

		/// <summary>
		/// Initializes a new instance with the given line and fill settings.
		/// </summary>
		/// <param name="lineColor">Line Color</param>
		/// <param name="lineWidth">Line Width</param>
		/// <param name="lineTransparency">Line Transparency</param>
		/// <param name="fillColor">Fill Color</param>
		/// <param name="fillTransparency">Fill Transparency</param>
		/// <param name="pointSize">Point Size</param>
		public ArrowPaintOperation(System.Drawing.Color lineColor, short lineWidth, short lineTransparency, System.Drawing.Color fillColor, short fillTransparency, short pointSize) : base(lineColor, lineWidth, lineTransparency, fillColor, fillTransparency, pointSize, PointPaintStyle.Circle) {
		}

		/// <summary>
		/// Angle in degrees where 0 means pointing to the top of the map.
		/// </summary>
		public double Angle {
			get { return (_angle); }
			set { _angle = value; }
		}

		/// <summary>
		/// Draws an arrow to the display at the given coordinate.
		/// </summary>
		public override void DrawPoint(Display display, Coordinate coordinate) {
			if (display == null)
				throw new ArgumentNullException("display");
			
			System.Drawing.Point point = display.ToClient(coordinate);
			this.ComputeDrawingPoints(point);
			// The fill comes before the outline, so the outline stays visible over the fill.
			display.Graphics.FillPolygon(Brush, _drawingPoints);
			display.Graphics.DrawPolygon(Pen, _drawingPoints);
		}

		private void ComputeDrawingPoints(System.Drawing.Point location) {
			// The scaled points are computed once, from the PointSize at the time of the first
			// draw.
			if (_scalePoints == null)
				this.Initialize();

			double radianAngle = _angle * radianRatio;
			// Cos and sin are fixed-point with 16 fraction bits, so the shift by 16 below undoes
			// the scale; at 90 degrees cos is 0 and sin is 65536.
			int cosAngle = Convert.ToInt32(Math.Cos(radianAngle) * 65536);
			int sinAngle = Convert.ToInt32(Math.Sin(radianAngle) * 65536);
			
			for(int i = 0; i < _points.Length; i++) {
				// At 90 degrees the tip (0,-9) gives dx = -9 and dy = 0. The shift rounds negative
				// values toward minus infinity.
				int dx = (_scalePoints[i].Y * sinAngle + _scalePoints[i].X * cosAngle) >> 16;				
				int dy = (_scalePoints[i].Y * cosAngle - _scalePoints[i].X * sinAngle) >> 16;						
				_drawingPoints[i].X = dx + location.X;
				_drawingPoints[i].Y = dy + location.Y;
			}
		}
		
		private void Initialize () {
			if (_scalePoints == null) {
				_scalePoints = new System.Drawing.Point[_points.Length];
				_drawingPoints = new System.Drawing.Point[_points.Length];
			}
			for(int i = 0; i < _points.Length; i++) {
				// Integer division truncates: with PointSize 10, (-5,7) becomes (-2,3).
				_scalePoints[i] = new System.Drawing.Point(_points[i].X * this.PointSize / 20, _points[i].Y * this.PointSize/20);
			}
		}
	}
}
