using System;
using System.Drawing;

using ESRI.ArcGIS.Mobile.Geometries;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// Represents a symbol for drawing markers that can draw various symbols to represent point: circle, square.
    /// </summary>
    public class SimpleMarkerSymbol : Symbol
    {
        #region Constructors

        /// <summary>
        /// Create an instance of <see cref="SimpleMarkerSymbol"/>.
        /// Initializes the parent stroke/fill symbol with <see cref="SimpleFillSymbol"/>.
        /// Default marker style is <see cref="SimpleMarkerStyle.Circle"/> and marker size is 5.
        /// Use MarkerSize/MarkerStyle property to change the style/size.
        /// </summary>
        public SimpleMarkerSymbol()
        {
            // The fill symbol supplies both the pen and the brush for every marker, and this
            // symbol disposes it.
            _simpleFillSymbol = new SimpleFillSymbol();

            MarkerSize = 5;
            MarkerStyle = SimpleMarkerStyle.Circle;
        }

        ///<summary>
        /// Create an instance of <see cref="SimpleMarkerSymbol"/> with specified
        /// parameters: marker stroke color, fill color and point size, and marker style.
        ///</summary>
        ///<param name="lineColor">Color of the stroke of the marker</param>
        ///<param name="lineWidth">Width of the stroke of the marker</param>
        ///<param name="fillColor">Fill color of the marker</param>
        ///<param name="pointSize">Size of the marker</param>
        ///<param name="pointStyle">One of the <see cref="SimpleMarkerStyle"/> for drawing marker symbol</param>
        public SimpleMarkerSymbol(Color lineColor, short lineWidth, Color fillColor, short pointSize,
            SimpleMarkerStyle pointStyle)
        {
            _simpleFillSymbol = new SimpleFillSymbol(fillColor, lineColor, lineWidth);

            MarkerSize = pointSize;
            MarkerStyle = pointStyle;
        }

        #endregion

        #region Dispose

        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!disposing)
                {
                    return;
                }

                if (_simpleFillSymbol != null)
                {
                    _simpleFillSymbol.Dispose();
                }
                _simpleFillSymbol = null;
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        #endregion

        #region Public Properties

        ///<summary>
        /// Gets or sets the Offset X used for drawing marker in screen coordinates
        /// Default value is 0.
        ///</summary>
        public int OffsetX { get; set; }

        ///<summary>
        /// Gets or sets the Offset Y used for drawing marker in screen coordinates
        /// Default value is 0.
        ///</summary>
        public int OffsetY { get; set; }

        /// <summary>
        /// Gets the fringe size needed for rendering the marker symbol.
        /// </summary>
        /// <value>The fringe size.</value>
        public override int FringeSize
        {
            get
            {
                // Adds the stroke fringe once for each side, so a size of 5 with a fringe of 2
                // gives 5 + 4 = 9.
                return MarkerSize + (_simpleFillSymbol.FringeSize << 1);
            }
        }

        #endregion

        #region Protected Properties

        /// <summary>
        /// Gets parent fill/stroke symbol
        /// </summary>
        /// <value>The simple fill symbol.</value>
        protected SimpleFillSymbol SimpleFillSymbol
        {
            get
            {
                return _simpleFillSymbol;
            }
        }

        #endregion

        #region Public Methods
        ///<summary>
        /// Gets or sets marker size used for drawing markers.
        /// Default value for all markers is 5.
        ///</summary>
        public int MarkerSize { get; set; }
        ///<summary>
        /// Gets or sets <see cref="SimpleMarkerStyle"/> used for drawing markers.
        ///</summary>
        public SimpleMarkerStyle MarkerStyle { get; set; }
        ///<summary>
        /// Draws geometry/symbol on map surface base on specified geometry. Supports only point or multipoint.
        /// All lines or polygons will be ignored by this method. To draw lines or polygons use <see cref="LineSymbol"/> or FillSymbol.
        ///</summary>
        ///<param name="mapSurface"></param>
        ///<param name="geometry"></param>
        public override void Draw(MapSurface mapSurface, IGeometry geometry)
        {
            if (geometry == null)
            {
                return;
            }

            switch (geometry.GeometryType)
            {
                case GeometryType.Null:
                    break;
                case GeometryType.Point:
                    // The casts assume GeometryType matches the runtime type; a mismatch gives
                    // null and a NullReferenceException.
                    var point = geometry as Geometries.Point;
                    DrawPoint(mapSurface, point.Coordinate);
                    break;
                case GeometryType.Multipoint:
                    var multiPoint = geometry as Multipoint;
                    // Only the first part of a multipoint is drawn.
                    DrawMultipoint(mapSurface, multiPoint.Parts[0]);
                    break;
            }
        }

        ///<summary>
        /// Draws a marker on map surface at a specified coordinate using <see cref="MarkerStyle"/>.
        ///</summary>
        ///<param name="mapSurface"></param>
        ///<param name="coordinate"></param>
        public override void DrawPoint(MapSurface mapSurface, Coordinate coordinate)
        {
            if (mapSurface == null)
            {
                throw new ArgumentNullException("mapSurface");
            }

            // A null coordinate throws here instead of returning, unlike the empty check.
            if (coordinate.IsEmpty)
            {
                return;
            }

            UpdateMarkerEnvelope(mapSurface, coordinate);

            if (MarkerStyle == SimpleMarkerStyle.Square)
            {
                mapSurface.DrawEnvelope(_simpleFillSymbol.Pen, _simpleFillSymbol.Brush, _SymbolExtent);
            }
            else
            {
                mapSurface.DrawEllipse(_simpleFillSymbol.Pen, _simpleFillSymbol.Brush, _SymbolExtent);
            }
        }

        ///<summary>
        /// Draws multiple markers on map surface at a specified collection of coordinates using <see cref="MarkerStyle"/>.
        ///</summary>
        ///<param name="mapSurface"></param>
        ///<param name="coordinates"></param>        
        public override void DrawMultipoint(MapSurface mapSurface, ICollection<Coordinate> coordinates)
        {
            // Locks the collection for the whole drawing pass so that other code locking the same
            // collection cannot change it during the loop.
            lock (coordinates)
            {
                foreach (Coordinate coordinate in coordinates)
                {
                    UpdateMarkerEnvelope(mapSurface, coordinate);

                    if (MarkerStyle == SimpleMarkerStyle.Square)
                    {
                        mapSurface.DrawEnvelope(_simpleFillSymbol.Pen, _simpleFillSymbol.Brush, _SymbolExtent);
                    }
                    else
                    {
                        mapSurface.DrawEllipse(_simpleFillSymbol.Pen, _simpleFillSymbol.Brush, _SymbolExtent);
                    }
                }
            }
        }

        /// <summary>
        /// Reuses one envelope for every marker to avoid an allocation per point, so the envelope
        /// is valid only until the next marker is drawn.
        /// </summary>
        private void UpdateMarkerEnvelope(MapSurface mapSurface, Coordinate coordinate)
        {
            // MarkerSize in pixels is converted to map units and passed as both the width and
            // height of the envelope around the coordinate.
            double halfMapWidth = mapSurface.Map.ToMap(MarkerSize);

            if (_SymbolExtent == null)
            {
                _SymbolExtent = new Envelope(coordinate, halfMapWidth, halfMapWidth);
            }
            else
            {
                _SymbolExtent.Initialize(coordinate, halfMapWidth, halfMapWidth);
            }

            // The map conversion is skipped when neither offset is set, which is the usual case.
            if (OffsetX == 0 && OffsetY == 0)
            {
                return;
            }

            double mapOffsetX = 0;
            if (OffsetX != 0)
            {
                mapOffsetX = mapSurface.Map.ToMap(OffsetX);
            }

            double mapOffsetY = 0;
            if (OffsetY != 0)
            {
                mapOffsetY = mapSurface.Map.ToMap(OffsetY);
            }

            _SymbolExtent.Offset(mapOffsetX, mapOffsetY);
        }
        #endregion

        #region Private Members

        private SimpleFillSymbol _simpleFillSymbol;
        private Envelope _SymbolExtent;

        #endregion
    }
}
