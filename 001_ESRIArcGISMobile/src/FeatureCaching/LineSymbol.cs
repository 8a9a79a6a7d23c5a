using System;
using System.Drawing;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// A symbol that outlines a geometry.
    /// </summary>
	/// <remarks>
    /// The pen specifies how the outline appears.
    /// </remarks>
	public class LineSymbol : Symbol
	{
        /// <summary>
        /// Constructs an outline symbol with the given pen.
        /// </summary>
        /// <param name="pen">The pen that specifies how the outline appears.</param>
		protected LineSymbol(Pen pen)
		{
			// The symbol owns this pen: Dispose releases it, and the colour and width properties
			// read and write it directly, so they throw once it has been released.
			Pen = pen;
		}

        /// <summary>
        /// Constructs a line symbol with a 1 pixel black pen.
        /// </summary>
		public LineSymbol()
            :this(new Pen(Color.Black, 1f))
		{
		}

        /// <summary>
        /// Constructs a line symbol with the given pen.
        /// </summary>
        /// <param name="lineColor">The color of the pen.</param>
        /// <param name="lineWidth">The width of the pen.</param>
		public LineSymbol(Color lineColor, float lineWidth)
            : this(new Pen(lineColor, lineWidth))
		{
		}

        /// <summary>
        /// Constructs a line symbol from a native paint operation.
        /// </summary>
        /// <param name="paintOpHandle">A pointer to a native paint operation.</param>
        internal LineSymbol(IntPtr paintOpHandle)
            :this()
        {
            // Polyline: Line color
            LineColor = NativeMethods.PolylinePaintOpSchema_GetLineColor(paintOpHandle);

            // Polyline: Pen size
            LineWidth = NativeMethods.PolylinePaintOpSchema_GetPenSize(paintOpHandle);
        }

        /// <summary>
        /// Releases the unmanaged resources used by this object and optionally releases the managed resources.
        /// </summary>
        /// <param name="disposing">True to release both managed and unmanaged resources; false to release only unmanaged resources.</param>
        /// <remarks>
        /// By default, the <see cref="Dispose()"/> method disposes of all resources. However, if you inherit from this class and add 
        /// additional resources that need to be disposed of, you should override this method, dispose of those additional resources,
        /// make sure you call <code>base.Dispose(disposing)</code>.
        /// </remarks>
		protected override void Dispose(bool disposing)
		{
			// The finally block makes sure the base class is disposed even if releasing the pen
			// throws.
			try
			{
				// On the finalizer path the pen is managed and may already be finalized, so only
				// unmanaged cleanup in the base runs.
				if (!disposing)
				{
					return;
				}

				if (Pen != null)
                {
                    Pen.Dispose();
                }
				// Clearing the reference makes a second Dispose call skip the pen rather than
				// dispose it again.
				Pen = null;
			}
			finally
			{
				base.Dispose(disposing);
			}
		}

        /// <summary>
        /// The amount to expand the screen by to ensure a symbol under the pen width is displayed.
        /// </summary>
		public override int FringeSize
		{
			get
			{
				// Rounds the pen width to the nearest whole pixel, with ties going to the even
				// value: a width of 2.5 gives 2 and 3.5 gives 4.
				return Convert.ToInt32(LineWidth);
			}
		}

        /// <summary>
        /// The color of the pen used to display lines.
        /// </summary>
		public Color LineColor
		{
			get
			{
				return Pen.Color;
			}
			set
			{
				Pen.Color = value;
			}
		}

        /// <summary>
        /// The width of the pen used to display lines. This value is in local device pixels.
        /// </summary>
		public float LineWidth
		{
			get
			{
				return Pen.Width;
			}
			set
			{
				Pen.Width = value;
			}
		}

        /// <summary>
        /// The <see cref="Pen"/> used to display lines and polygon borders.
        /// </summary>
        protected internal Pen Pen { get; private set; }

        /// <summary>
        /// Draws the specified geometry to the <see cref="MapSurface"/>.
        /// </summary>
        /// <param name="mapSurface">The <see cref="MapSurface"/> to draw to.</param>
        /// <param name="geometry">The geometry to draw.</param>
        public override void Draw(MapSurface mapSurface, IGeometry geometry)
        {
            // A null geometry or surface draws nothing instead of throwing.
            if (geometry == null)
            {
                return;
            }
            if (mapSurface == null)
            {
                return;
            }

            Polyline polyline = geometry as Polyline;
            if (polyline != null)
            {
                // Returning here keeps a polyline from also being tested as a polygon.
                mapSurface.DrawPolyline(Pen, polyline);
                return;
            }

            Polygon polygon = geometry as Polygon;
            // Geometries that are neither polylines nor polygons, such as points, are silently
            // ignored by a line symbol.
            if (polygon == null)
            {
                return;
            }
            // The null brush means only the polygon outline is drawn, with no fill; the cast picks
            // the brush overload.
            mapSurface.DrawPolygon(Pen, (SolidBrush)null, polygon);
        }

        /// <summary>
        /// Draws a polyline between two coordinates.
        /// </summary>
        /// <param name="mapSurface">The map graphics object to draw to.</param>
        /// <param name="coordinate1">The starting coordinate of the polyline.</param>
        /// <param name="coordinate2">The ending coordinate of the polyline.</param>
        public override void DrawLine(MapSurface mapSurface, Coordinate coordinate1, Coordinate coordinate2)
        {
            if (mapSurface == null)
            {
                return;
            }
            // The coordinates are passed through unchecked; only a null surface is screened out.
            mapSurface.DrawLine(Pen, coordinate1, coordinate2);
        }

        /// <summary>
        /// Draws a set of line segments between a collection of <see cref="Coordinate"/>s.
        /// </summary>
        /// <param name="mapSurface">The map surface to draw to.</param>
        /// <param name="coordinates">The set of coordinates that define the start and end points of lines to be drawn.</param>
        public override void DrawLine(MapSurface mapSurface, System.Collections.Generic.ICollection<Coordinate> coordinates)
        {
            if (mapSurface == null)
            {
                return;
            }
            // The coordinate collection is passed on unchecked, so a null or empty collection is
            // handled by the map surface.
            mapSurface.DrawPolyline(Pen, coordinates);
        }
	}
}
