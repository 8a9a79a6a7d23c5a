using System.Collections.Generic;
using System.Drawing;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    ///<summary>
    /// Represents a fill symbol that can be used to fill polygon by specified fill color
    /// and stroke polygon's boundary using a specific stroke color and width.
    ///</summary>
    public class SimpleFillSymbol : FillSymbol
    {
        #region Constructors

        ///<summary>
        /// Creates an instance of <see cref="SimpleFillSymbol"/> initialized <see cref="LineSymbol"/> property with
        /// its default constructor.
        ///</summary>
        public SimpleFillSymbol()
        {
            LineSymbol = new LineSymbol();
        }

        ///<summary>
        /// Creates an instance of <see cref="SimpleFillSymbol"/> initialized <see cref="LineSymbol"/> and <see cref="FillSymbol"/>
        /// with specified parameters.
        ///</summary>
        ///<param name="fillColor">Fill color used for filling areas</param>
        ///<param name="lineColor">Color used for stroking boundries of an area</param>
        ///<param name="lineWidth">Width of the stroke used for boundry of an area</param>
        public SimpleFillSymbol(Color fillColor, Color lineColor, float lineWidth)
            : base(fillColor)
        {
            LineSymbol = new LineSymbol(lineColor, lineWidth);
        }

        internal SimpleFillSymbol(System.IntPtr lineHandle, System.IntPtr fillHandle)
            : base(fillHandle)
        {
            LineSymbol = new LineSymbol(lineHandle);
        }

        #endregion

        #region Public Properties

        ///<summary>
        /// Gets or sets the color of the boundry of an area.
        ///</summary>
        public Color LineColor
        {
            get
            {
                return LineSymbol.LineColor;
            }
            set
            {
                LineSymbol.LineColor = value;
            }
        }
        ///<summary>
        /// Gets or sets the width of the boundry of an area.
        ///</summary>
        public float LineWidth
        {
            get
            {
                return LineSymbol.LineWidth;
            }
            set
            {
                LineSymbol.LineWidth = value;
            }
        }

          ///<summary>
        /// Gets the fringe size needed for rendering the fill symbol.
        ///</summary>
        ///<value>The fringe size.</value>
        public override int FringeSize
        {
            get { return LineSymbol.FringeSize; }
        }

        #endregion

        #region Internal Properties
        /// <summary>
        /// Draws the outline and provides the pen, while the base class fills the interior.
        /// </summary>
        private LineSymbol LineSymbol { get; set; }

        protected internal System.Drawing.Pen Pen { get { return LineSymbol.Pen; } }
        #endregion

        #region Public Methods

        /// <summary>
        /// Fills the geometry and draws its boundary.
        /// </summary>
        /// <param name="mapSurface">The map surface to draw on</param>
        /// <param name="geometry">The geometry to draw</param>
        public override void Draw(MapSurface mapSurface, IGeometry geometry)
        {
            // Fills first and then strokes, so the boundary is drawn on top of the fill.
            base.Draw(mapSurface, geometry);
            LineSymbol.Draw(mapSurface, geometry);
        }

        ///<summary>
        /// Draws an area specified by collection of coordinates.
        ///</summary>
        ///<param name="mapSurface"></param>
        ///<param name="coordinates"></param>
        public override void DrawArea(MapSurface mapSurface, ICollection<Coordinate> coordinates)
        {
            base.DrawArea(mapSurface, coordinates);
            LineSymbol.DrawLine(mapSurface, coordinates);
        }
        #endregion

        #region Protected Methods

        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!disposing)
                {
                    return;
                }

                // LineSymbol is set to null after disposal, so Pen and the Line properties throw
                // if they are used afterward.
                if(LineSymbol != null)
                {
                    LineSymbol.Dispose();
                }
                LineSymbol = null;
            }
            finally
            {
                base.Dispose(disposing);
            }
        }
        #endregion

    }
}
