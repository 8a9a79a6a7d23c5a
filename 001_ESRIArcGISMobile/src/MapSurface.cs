using System;
using System.Drawing;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Represents an available area to draw in the map
    /// </summary>
    public class MapSurface
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="T:ESRI.ArcGIS.Mobile.MapSurface"/> class
        /// </summary>
        /// <param name="map">A reference map</param>
        /// <param name="graphics">A graphics of the map surface</param>
        internal MapSurface(IMap map, Graphics graphics)
        {
            // Map must be set before ClientRectangle is read, because NativeMap casts Map to IIMap
            // to reach the native handle.
            Map = map;
            Graphics = graphics;
            // The rectangle is read once here, so a later resize of the map is not reflected in
            // this instance.
            ClientRectangle = NativeMethods.Map_GetRectangle(this.NativeMap);
        }

        /// <summary>
        /// Gets the graphics of the map surface
        /// </summary>
        public Graphics Graphics { get; private set; }

        /// <summary>
        /// Gets the map of the map surface
        /// </summary>
        public IMap Map { get; private set; }

        /// <summary>
        /// Throws InvalidCastException if Map does not also implement IIMap, so every member that
        /// talks to the native map depends on this cast.
        /// </summary>
        private NativeMapHandle NativeMap { get { return ((IIMap)Map).NativeMap; } }

        /// <summary>
        /// Gets a value indicating if the drawing of the map was canceled
        /// </summary>
        public bool DrawingCanceled { get { return NativeMethods.Map_GetDrawingCanceled(NativeMap); } }

        /// <summary>
        /// Gets the screen rectangle of the map surface
        /// </summary>
        public Rectangle ClientRectangle { get; private set; }

        /// <summary>
        /// Converts map coordinates to screen points in the collection's enumeration order; an
        /// empty collection gives an empty array.
        /// </summary>
        private Point[] ConvertCoordinates(ICollection<Coordinate> coordinates)
        {
            Point[] points = new Point[coordinates.Count];
            int counter = 0;
            foreach (Coordinate coordinate in coordinates)
            {
                points[counter] = NativeMethods.Map_ConvertPointToScreen(this.NativeMap, coordinate.X, coordinate.Y);
                counter++;
            }
            return points;
        }

        #region [Public Methods]

        /// <summary>
        /// Draws a point on the MapSurface
        /// </summary>
        /// <param name="pen">The pen to outline the point</param>
        /// <param name="brush">The brush to fill the point</param>
        /// <param name="size">The size of the point</param>
        /// <param name="coordinate">The position to draw the point at</param>
        public void DrawPoint(Pen pen, SolidBrush brush, int size, Coordinate coordinate)
        {
            // A null or empty coordinate, or a negative size, draws nothing and raises no error.
            if (coordinate == null || coordinate.IsEmpty || size < 0) return;
            // The size is in screen pixels and is turned into a map distance, so a point keeps the
            // same on-screen size at any scale.
            double realMapsize = NativeMethods.Map_ConvertDistanceToMap(NativeMap, size);
            // A size that maps to zero or less (for example size 0) is skipped rather than drawn
            // as an empty ellipse.
            if (realMapsize <= 0) return;
            Envelope env = new Envelope(coordinate, coordinate);
            // Grows the zero-area envelope around the coordinate to realMapsize in both
            // directions, so the point is drawn as a circle.
            env.Resize(realMapsize, realMapsize);
            DrawEllipse(pen, brush, env);
        }

        /// <summary>
        /// Draws a point on the MapSurface
        /// </summary>
        /// <param name="pen">The pen to outline the point</param>
        /// <param name="brush">The brush to fill the point</param>
        /// <param name="size">The size of the point</param>
        /// <param name="point">The position to draw the point at</param>
        public void DrawPoint(Pen pen, SolidBrush brush, int size, Geometries.Point point)
        {
            // Unlike the Coordinate overload, a null Point throws instead of returning silently.
            if (point == null) throw new ArgumentNullException("point");
            DrawPoint(pen, brush, size, point.Coordinate);
        }

        /// <summary>
        /// Draws muiltple points on the MapSurface
        /// <remarks>
        /// This method calls DrawPoint for each point in the collection
        /// </remarks>
        /// </summary>
        /// <param name="pen">The pen to outline the point</param>
        /// <param name="brush">The brush to fill the point</param>
        /// <param name="size">The size of the point</param>
        /// <param name="points">The Multipoint with all the points</param>
        public void DrawMultipoint(Pen pen, SolidBrush brush, int size, Multipoint points)
        {
            if (points == null) throw new ArgumentNullException("points");
            IList<CoordinateCollection> parts = points.Parts;
            foreach (CoordinateCollection part in parts)
            {
                foreach (Coordinate coordinate in part)
                {
                    // Each coordinate goes through the single-point path, so empty coordinates
                    // inside a part are skipped individually.
                    DrawPoint(pen, brush, size, coordinate);
                }
            }
        }

        /// <summary>
        /// Draws muiltple points on the MapSurface
        /// <remarks>
        /// This method calls DrawPoint for each point in the collection
        /// </remarks>
        /// </summary>
        /// <param name="pen">The pen to outline the point</param>
        /// <param name="brush">The brush to fill the point</param>
        /// <param name="size">The size of the point</param>
        /// <param name="coordinates">The coordinates of the points</param>
        public void DrawMultipoint(Pen pen, SolidBrush brush, int size, ICollection<Coordinate> coordinates)
        {
            if (coordinates == null) throw new ArgumentNullException("coordinates");
            foreach (Coordinate coordinate in coordinates)
            {
                DrawPoint(pen, brush, size, coordinate);
            }
        }

        /// <summary>
        /// Draws a line on the MapSurface
        /// </summary>
        /// <param name="pen">The pen to draw the line with</param>
        /// <param name="startCoordinate">The start location of the line</param>
        /// <param name="endCoordinate">The end location of the line</param>
        public void DrawLine(Pen pen, Coordinate startCoordinate, Coordinate endCoordinate)
        {
            if (startCoordinate == null) throw new ArgumentNullException("startCoordinate");
            if (endCoordinate == null) throw new ArgumentNullException("endCoordinate");
            // The null checks above throw, but a null pen or an empty end point only skips
            // drawing.
            if (pen == null || startCoordinate.IsEmpty || endCoordinate.IsEmpty) return;
            Point p1 = NativeMethods.Map_ConvertPointToScreen(this.NativeMap, startCoordinate.X, startCoordinate.Y);
            Point p2 = NativeMethods.Map_ConvertPointToScreen(this.NativeMap, endCoordinate.X, endCoordinate.Y);
            this.Graphics.DrawLine(pen, p1.X, p1.Y, p2.X, p2.Y);
        }

        /// <summary>
        /// Draws a rectangle on the Mapsurface
        /// </summary>
        /// <param name="pen">The pen to draw the outline of the rectangle</param>
        /// <param name="brush">The brush to fill the rectangle</param>
        /// <param name="envelope">The Envelope with the cordinates of the rectangle</param>
        public void DrawEnvelope(Pen pen, SolidBrush brush, Envelope envelope)
        {
            if (envelope == null) throw new ArgumentNullException("envelope");
            // An envelope is drawn when at least one of pen or brush is given; the fill goes first
            // so the outline stays on top.
            if (envelope.IsEmpty || (pen == null && brush == null)) return;
            Rectangle rect = NativeMethods.Map_ConvertRectToScreen(this.NativeMap, envelope);
            if (brush != null) this.Graphics.FillRectangle(brush, rect);
            // The rectangle's size is used as is, so GDI+ outlines one pixel wider and taller than
            // the filled area.
            if (pen != null) this.Graphics.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height);
        }

        /// <summary>
        /// Draws a ellipse on the MapSurface
        /// </summary>
        /// <param name="pen">The pen to outline the ellipse</param>
        /// <param name="brush">The brush to fill the ellipse</param>
        /// <param name="envelope">The Envelope with the coordinates of the ellipse</param>
        public void DrawEllipse(Pen pen, SolidBrush brush, Envelope envelope)
        {
            if (envelope == null) throw new ArgumentNullException("envelope");
            // Same order as DrawEnvelope: the fill is drawn first so the outline is not painted
            // over.
            if (envelope.IsEmpty || (pen == null && brush == null)) return;
            Rectangle rect = NativeMethods.Map_ConvertRectToScreen(this.NativeMap, envelope);
            if (brush != null) this.Graphics.FillEllipse(brush, rect);
            if (pen != null) this.Graphics.DrawEllipse(pen, rect);
        }

        /// <summary>
        /// Draws a polyline on the MapSurface
        /// </summary>
        /// <param name="pen">The pen to draw the line with</param>
        /// <param name="polyline">The Polyline with the line coordinates</param>
        public void DrawPolyline(Pen pen, Polyline polyline)
        {
            if (polyline == null) throw new ArgumentNullException("polyline");
            if (polyline.IsEmpty || pen == null) return;
            for (int idx = 0; idx < polyline.PartCount; idx++)
            {
                CoordinateCollection part = polyline.GetPart(idx);
                // Parts with fewer than two coordinates are skipped, because Graphics.DrawLines
                // needs at least two points.
                if (part.Count >= 2)
                {
                    this.Graphics.DrawLines(pen, ConvertCoordinates(part));
                }
            }
        }

        /// <summary>
        /// Draws a polyline on the MapSurface
        /// </summary>
        /// <param name="pen">The pen to draw the line with</param>
        /// <param name="coordinates">The coordinates of the line</param>
        public void DrawPolyline(Pen pen, ICollection<Coordinate> coordinates)
        {
            if (coordinates == null) throw new ArgumentNullException("coordinates");
            if (pen == null) return;
            // Fewer than two coordinates draw nothing, since Graphics.DrawLines needs at least two
            // points.
            if (coordinates.Count < 2) return;
            this.Graphics.DrawLines(pen, ConvertCoordinates(coordinates));
        }

        /// <summary>
        /// Draws a polygon on the MapSurface
        /// </summary>
        /// <param name="pen">The pen to outline the polygon</param>
        /// <param name="brush">The brush to fill the polygon</param>
        /// <param name="polygon">The Polygon with the outline of the polygon</param>
        public void DrawPolygon(Pen pen, SolidBrush brush, Polygon polygon)
        {
            if (polygon == null) throw new ArgumentNullException("polygon");
            if (polygon.IsEmpty || (pen == null && brush == null)) return;
            // FillPolygon returns at once for a null brush, so only the outline is drawn in that
            // case.
            FillPolygon(brush, polygon);
            if (pen != null)
            {
                foreach (CoordinateCollection part in polygon.Parts)
                {
                    // Each part is outlined on its own, so rings stay separate outlines and are
                    // not joined to each other.
                    if (part.Count >= 2)
                    {
                        this.Graphics.DrawPolygon(pen, ConvertCoordinates(part));
                    }
                }
            }
        }

        /// <summary>
        /// Merges every ring into one point array filled in a single call, so with the default
        /// alternate fill mode inner rings show as holes. Parts that are not rings are left out.
        /// </summary>
        private void FillPolygon(SolidBrush brush, Polygon polygon)
        {
            if (brush == null) return;
            int count = 0;
            for (int i = 0; i < polygon.Parts.Count; i++)
            {
                if (polygon.Parts[i].IsARing)
                {
                    count += polygon.Parts[i].Count;
                    // After the first ring the running total no longer equals that ring's count,
                    // so each later ring reserves one extra slot for a point that links back to
                    // the first point. For rings of 5 and 4 points this gives 5, then 5+4+1 = 10.
                    if (count != polygon.Parts[i].Count)
                    {
                        count++;
                    }
                }
            }
            // Fewer than two points cannot be filled, so nothing is drawn.
            if (count < 2) return;
            Point[] points = new Point[count];
            int counter = 0;
            int ptcounter = 0;
            for (; counter < polygon.Parts.Count; counter++)
            {
                if (polygon.Parts[counter].IsARing)
                {
                    for (int ptidx = 0; ptidx < polygon.Parts[counter].Count; ptidx++)
                    {
                        Coordinate c = polygon.Parts[counter][ptidx];
                        points[ptcounter] = NativeMethods.Map_ConvertPointToScreen(this.NativeMap, c.X, c.Y);
                        ptcounter++;
                    }
                    // This is the mirror of the count rule above: from the second ring on,
                    // points[0] is appended so every ring connects back to the start of the first
                    // ring.
                    if (ptcounter != polygon.Parts[counter].Count)
                    {
                        points[ptcounter] = points[0];
                        ptcounter++;
                    }
                }
            }
            this.Graphics.FillPolygon(brush, points);
        }

        /// <summary>
        /// Draws a polygon on the MapSurface
        /// </summary>
        /// <param name="pen">The pen to outline the polygon</param>
        /// <param name="brush">The brush to fill the polygon</param>
        /// <param name="shell">The coordinates of the outline of the polygon</param>
        public void DrawPolygon(Pen pen, SolidBrush brush, ICollection<Coordinate> shell)
        {
            if (shell == null) throw new ArgumentNullException("shell");
            if (pen == null && brush == null) return;
            // The shell is filled and outlined as one closed ring; fewer than two coordinates draw
            // nothing.
            if (shell.Count < 2) return;
            if (brush != null) this.Graphics.FillPolygon(brush, ConvertCoordinates(shell));
            if (pen != null) this.Graphics.DrawPolygon(pen, ConvertCoordinates(shell));
        }

        /// <summary>
        /// Draws a IGeometry on the MapSurface
        /// </summary>
        /// <param name="pen">The pen to draw the IGeometry with</param>
        /// <param name="brush">The brush to fill the IGeometry</param>
        /// <param name="pointSize">The Size of the point</param>
        /// <param name="geometry">The IGeometry to draw</param>
        public void DrawGeometry(Pen pen, SolidBrush brush, int pointSize, IGeometry geometry)
        {
            if (geometry == null) throw new ArgumentNullException("geometry");
            if (geometry.IsEmpty) return;
            // Geometry types not listed here are silently ignored.
            switch (geometry.GeometryType)
            {
                case GeometryType.Point:
                    // The Point case passes the coordinate directly, so it does not repeat the
                    // null check of the Point overload.
                    DrawPoint(pen, brush, pointSize, ((Geometries.Point)geometry).Coordinate);
                    break;
                case GeometryType.Multipoint:
                    DrawMultipoint(pen, brush, pointSize, ((Multipoint)geometry));
                    break;
                case GeometryType.Polyline:
                    DrawPolyline(pen, ((Polyline)geometry));
                    break;
                case GeometryType.Polygon:
                    DrawPolygon(pen, brush, ((Polygon)geometry));
                    break;
                case GeometryType.Envelope:
                    DrawEnvelope(pen, brush, ((Envelope)geometry));
                    break;
            }
        }

        /// <summary>
        /// Draws text on the MapSurface
        /// </summary>
        /// <param name="text">The text to draw</param>
        /// <param name="font">The Font of the text</param>
        /// <param name="textColor">The color of the text</param>
        /// <param name="edgeColor">The edge color of the text</param>
        /// <param name="coordinate">The location to draw the text at</param>
        /// <param name="align">The Alignment of the text</param>
        public void DrawText(string text, Font font, Color textColor, Color edgeColor, Coordinate coordinate, TextAlignment align)
        {
            if (coordinate == null) throw new ArgumentNullException("coordinate");
            if (coordinate.IsEmpty) return;
            Point pt = NativeMethods.Map_ConvertPointToScreen(this.NativeMap, coordinate.X, coordinate.Y);
            // The text is measured in screen units so it can be offset from the anchor pixel
            // according to the alignment.
            SizeF size = this.Graphics.MeasureString(text, font);
            float x = pt.X, y = pt.Y;
            // The anchor starts at the text's top-left corner; for example, BottomCenter with an
            // 80x20 box moves it 40 left and 20 up. TopLeft and unlisted values fall into the
            // default case and use no offset.
            switch (align)
            {
                case TextAlignment.BottomCenter:
                    x -= size.Width / 2f;
                    y -= size.Height;
                    break;
                case TextAlignment.BottomLeft:
                    y -= size.Height;
                    break;
                case TextAlignment.BottomRight:
                    x -= size.Width;
                    y -= size.Height;
                    break;
                case TextAlignment.MiddleCenter:
                    x -= size.Width / 2f;
                    y -= size.Height / 2f;
                    break;
                case TextAlignment.MiddleLeft:
                    y -= size.Height / 2f;
                    break;
                case TextAlignment.MiddleRight:
                    x -= size.Width;
                    y -= size.Height / 2f;
                    break;
                case TextAlignment.TopCenter:
                    x -= size.Width / 2f;
                    break;
                case TextAlignment.TopRight:
                    x -= size.Width;
                    break;
                default:
                    break;
            }
            // The edge is drawn as four copies shifted one pixel each way before the main text,
            // giving a one-pixel halo behind it. Color.Empty turns the halo off.
            if (edgeColor != Color.Empty)
            {
                using (SolidBrush b2 = new SolidBrush(edgeColor))
                {
                    this.Graphics.DrawString(text, font, b2, x - 1, y);
                    this.Graphics.DrawString(text, font, b2, x + 1, y);
                    this.Graphics.DrawString(text, font, b2, x, y - 1);
                    this.Graphics.DrawString(text, font, b2, x, y + 1);
                }
            }
            using (SolidBrush b1 = new SolidBrush(textColor))
            {
                this.Graphics.DrawString(text, font, b1, x, y);
            }

        }

        /// <summary>
        /// Measures the size of the text
        /// </summary>
        /// <param name="text">The text to measure</param>
        /// <param name="font">The Font of the text</param>
        /// <returns>A TextSize of the measurement</returns>
        public TextSize MeasureText(string text, Font font)
        {
            // Without a font the result is TextSize.Empty instead of an exception.
            if (font == null) return TextSize.Empty;
            SizeF size = this.Graphics.MeasureString(text, font);
            TextSize retVal = TextSize.Empty;
            // The measured pixel sizes are cut down to whole pixels before being turned into map
            // distances.
            retVal.Width = NativeMethods.Map_ConvertDistanceToMap(this.NativeMap, (int)size.Width);
            retVal.Height = NativeMethods.Map_ConvertDistanceToMap(this.NativeMap, (int)size.Height);
            return retVal;
        }
        #endregion
    }

    /// <summary>
    /// TextSize defines a rectangular size
    /// </summary>
    public struct TextSize
    {
        /// <summary>
        /// Represents an empty textsize value.
        /// </summary>
        public static readonly TextSize Empty;
        private double _width;
        private double _heigth;

        /// <summary>
        /// Gets or sets the width of the psize
        /// </summary>
        public double Width
        {
            get { return _width; }
            set { _width = value; }
        }

        /// <summary>
        /// Gets or sets the height of the size
        /// </summary>
        public double Height
        {
            get { return _heigth; }
            set { _heigth = value; }
        }

        /// <summary>
        /// Gets a value indicating if the size is empty with 0 width and 0 height
        /// </summary>
        public bool IsEmpty
        {
            get
            {
                // Only a size where both values are zero counts as empty; a zero width with a
                // nonzero height does not.
                return this.Width == 0 && this.Height == 0;
            }
        }
    }
}
