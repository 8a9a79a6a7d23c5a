/*
 * Draws a GPS position as a filled, outlined arrow polygon rotated by Angle around the point's
 * screen position. A five-point template is scaled by MarkerSize once, on the first draw. Each
 * draw then rotates the scaled points with integer fixed-point math and moves them to the pixel
 * location. The inherited fill symbol's brush and pen paint the result.
 */
using System;
using System.Drawing;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile.Gps
{
    /// <summary>
    /// Represents an arrow symbol which can be used to symbol gps position.
    /// </summary>
    public class ArrowSymbol : SimpleMarkerSymbol, IOrientableSymbol
    {
        #region Constructors

        public ArrowSymbol()
        {
        }

        /// <summary>
        /// The style is set to Circle, but the DrawPoint override here ignores it and draws the
        /// arrow.
        /// </summary>
        public ArrowSymbol(Color lineColor, short lineWidth, Color fillColor, short pointSize)
            : base(lineColor, lineWidth, fillColor, pointSize, SimpleMarkerStyle.Circle)
        {

        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets or sets the angle of the symbol. Angle is
        /// counted starting from top (north, 0) clockwise.
        /// </summary>
        /// <value>Angle</value>
        public double Angle
        {
            get { return _angle; }
            set { _angle = value; }
        }
      #endregion

        #region Public Methods
        /// <summary>
        /// Unlike the base marker, this converts the coordinate straight to client pixels and draws
        /// on the surface's Graphics; OffsetX and OffsetY are not applied.
        /// </summary>
        public override void DrawPoint(MapSurface mapSurface, Coordinate coordinate)
        {
            if (mapSurface == null)
            {
                throw new ArgumentNullException("mapSurface");
            }

            Point pntCenter = mapSurface.Map.ToClient(coordinate);
            ComputeDrawingPoints(pntCenter);
            mapSurface.Graphics.FillPolygon(SimpleFillSymbol.Brush, _drawingPoints);
            mapSurface.Graphics.DrawPolygon(SimpleFillSymbol.Pen, _drawingPoints);
        }
        #endregion

        #region Private Methods
       private void ComputeDrawingPoints(Point location)
        {
            // Scaled points are built only once, so they keep the MarkerSize in effect at the
            // first draw.
            if (_scalePoints == null)
            {
                Initialize();
            }

            // Fixed-point rotation: sine and cosine are scaled by 2^16, and each product is
            // shifted back by 16 bits. For example, at 90 degrees (0,-9) maps to (9,0).
            double angle = _angle*RadianRatio;
            int cosine = Convert.ToInt32(Math.Cos(angle)*FRACTION);
            int sine = Convert.ToInt32(Math.Sin(angle)*FRACTION);

            // Each call overwrites the shared _drawingPoints buffer that the fill and outline then
            // read.
            for (int i = 0; i < (_points.Length); i++)
            {
                int r = (_scalePoints[i].X*cosine - _scalePoints[i].Y*sine) >> fractionBits;
                int s = (_scalePoints[i].X*sine + _scalePoints[i].Y*cosine) >> fractionBits;
                _drawingPoints[i].X = r + location.X;
                _drawingPoints[i].Y = s + location.Y;
            }
        }

        private void Initialize()
        {
            if (_scalePoints == null)
            {
                _scalePoints = new Point[_points.Length];
                _drawingPoints = new Point[_points.Length];
            }

            for (int i = 0; i < (_points.Length); i++)
            {
                // MarkerSize 20 leaves the template unchanged. With integer division, MarkerSize 5
                // turns (0,-9) into (0,-2) and (-5,7) into (-1,1).
                _scalePoints[i] = new Point(_points[i].X*MarkerSize/20, _points[i].Y*MarkerSize/20);
            }
        }
#endregion
        #region Data members

        /// <summary>
        /// Degrees-to-radians factor, since Angle is given in degrees.
        /// </summary>
        const double RadianRatio = 0.017453292519943295;
        const double FRACTION = 65536;
        const int fractionBits = 16;
        private Point[] _scalePoints;
        private Point[] _drawingPoints;
        private double _angle;

        /// <summary>
        /// Arrow template in pixels for MarkerSize 20, with the tip at (0,-9) pointing up on screen
        /// at angle 0. The points (-1,3) and (1,3) form the notch between the wings.
        /// </summary>
        private Point[] _points = new[]
                                      {
                                          new Point(-5,7),
                                          new Point(-1,3),
                                          new Point(1,3),
                                          new Point(5,7),
                                          new Point(0,-9)
                                      };

        #endregion
    }
}
