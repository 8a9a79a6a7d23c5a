/*
 * Checks the geometry types on shapes built from flat coordinate lists. It covers envelope
 * arithmetic, polygon and line measures, relations and distances between shapes, Esri shape export
 * and import, and editing of parts and rings. Ring turns number pairs into a coordinate collection
 * and Square uses it for axis-aligned polygons, which serve as inputs for most of the tests.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.Mobile.Geometries;
using Xunit;

namespace ESRI.ArcGIS.Mobile.Tests
{
    /// <summary>
    /// The geometry model: envelopes, polygons and lines, and the relations answered by the
    /// geometry engine (aldeVio).
    /// </summary>
    public class GeometryTests
    {
        private static CoordinateCollection Ring(params double[] xy)
        {
            CoordinateCollection ring = new CoordinateCollection();
            // Reads the arguments as x, y pairs, so xy must have an even length; no closing point
            // is added.
            for (int i = 0; i < xy.Length; i += 2)
            {
                ring.Add(new Coordinate(xy[i], xy[i + 1]));
            }
            return ring;
        }

        private static Polygon Square(double x, double y, double size)
        {
            // The four corners run from (x, y) up, across and down, with none repeated; Square(0,
            // 0, 10) spans 0 to 10 on both axes.
            return new Polygon(Ring(x, y, x, y + size, x + size, y + size, x + size, y));
        }

        [Fact]
        public void EnvelopeUnionTakesInBothAndIgnoresEmpty()
        {
            Envelope envelope = new Envelope(0, 0, 10, 5);
            // The union takes the smaller minimum and the larger maximum of each bound: (0,0,10,5)
            // with (5,-2,12,3) gives (0,-2,12,5), which is 12 wide and 7 high.
            envelope.Union(new Envelope(5, -2, 12, 3));
            Assert.Equal(0, envelope.XMin);
            Assert.Equal(-2, envelope.YMin);
            Assert.Equal(12, envelope.XMax);
            Assert.Equal(5, envelope.YMax);
            Assert.Equal(12, envelope.Width);
            Assert.Equal(7, envelope.Height);

            // An empty envelope adds nothing to the union.
            envelope.Union(new Envelope());
            Assert.Equal(12, envelope.XMax);

            Envelope empty = new Envelope();
            Assert.True(empty.IsEmpty);
            // Unioned with one coordinate, an empty envelope becomes that point.
            empty.Union(new Coordinate(3, 4));
            Assert.False(empty.IsEmpty);
            Assert.Equal(3, empty.XMin);
            Assert.Equal(4, empty.YMax);
        }

        [Fact]
        public void EnvelopeIntersectsContainsAndClip()
        {
            Envelope a = new Envelope(0, 0, 10, 10);
            Assert.True(a.Intersects(new Envelope(5, 5, 15, 15)));
            // Sharing only the corner (10,10) still counts as intersecting, while a gap of 0.5
            // does not.
            Assert.True(a.Intersects(new Envelope(10, 10, 20, 20)));
            Assert.False(a.Intersects(new Envelope(10.5, 0, 20, 10)));
            Assert.True(a.Contains(new Coordinate(5, 5)));
            Assert.False(a.Contains(new Coordinate(-1, 5)));
            Assert.True(a.Contains(new Envelope(1, 1, 2, 2)));
            Assert.True(new Envelope(1, 1, 2, 2).Within(a));

            // Clip cuts the envelope itself down.
            Envelope clip = new Envelope(a).Clip(new Envelope(5, -5, 15, 5));
            Assert.Equal(5, clip.XMin);
            Assert.Equal(0, clip.YMin);
            Assert.Equal(10, clip.XMax);
            Assert.Equal(5, clip.YMax);
            // Clipping to a disjoint envelope leaves it empty.
            Assert.True(new Envelope(a).Clip(new Envelope(20, 20, 30, 30)).IsEmpty);

            Coordinate center = a.GetCenter();
            Assert.Equal(5, center.X);
            Assert.Equal(5, center.Y);
        }

        [Fact]
        public void PolygonAreaAndPerimeter()
        {
            Polygon square = Square(0, 0, 10);
            // The last argument is the number of decimal places compared.
            Assert.Equal(100, square.Area, 9);
            Assert.Equal(40, square.Perimeter, 9);

            Polygon withHole = Square(0, 0, 10);
            withHole.AddHole(Ring(2, 2, 4, 2, 4, 4, 2, 4));
            // The 2 by 2 hole takes 4 from the 10 by 10 square: 100 - 4 = 96.
            Assert.Equal(96, withHole.Area, 9);

            Envelope extent = square.GetExtent();
            Assert.Equal(0, extent.XMin);
            Assert.Equal(10, extent.YMax);
        }

        [Fact]
        public void PolylineLength()
        {
            Polyline line = new Polyline(Ring(0, 0, 3, 4, 3, 10));
            // The segment (0,0)-(3,4) of length 5 and the segment (3,4)-(3,10) of length 6 add up
            // to 11.
            Assert.Equal(11, line.Length, 9);
        }

        [Fact]
        public void RelationsThroughTheEngine()
        {
            Polygon big = Square(0, 0, 10);
            Polygon inside = Square(2, 2, 2);
            Polygon overlapping = Square(5, 5, 10);
            Polygon far = Square(20, 20, 1);
            Polygon touching = Square(10, 0, 5);

            Assert.True(inside.Within(big));
            Assert.True(big.Relate(inside, GeometricRelationshipType.Contain));
            Assert.True(big.Intersects(overlapping));
            Assert.True(big.Relate(overlapping, GeometricRelationshipType.Overlap));
            Assert.False(big.Within(overlapping));
            Assert.True(big.Disjoint(far));
            Assert.False(big.Intersects(far));
            // This square shares the edge x = 10 with big, so the two only touch.
            Assert.True(big.Touches(touching));

            Point point = new Point(3, 3);
            Assert.True(point.Within(big));
            Assert.True(new Point(30, 30).Disjoint(big));

            Polyline crossing = new Polyline(Ring(-5, 5, 15, 5));
            // The line at y = 5 runs from x = -5 to 15, entering and leaving big.
            Assert.True(crossing.Crosses(big));
        }

        [Fact]
        public void DistanceAndBuffer()
        {
            Polygon a = Square(0, 0, 10);
            Polygon b = Square(13, 0, 2);
            // The nearest edges are x = 10 and x = 13, which lie 3 apart.
            Assert.Equal(3, a.Distance(b), 9);
            Assert.Equal(0, a.Distance(Square(5, 5, 1)));

            Polygon buffer = new Point(0, 0).BufferGeometry(1);
            // The buffer approximates a circle of radius 1, so its area is expected between 3 and
            // just over π.
            Assert.InRange(buffer.Area, 3.0, Math.PI + 0.01);
        }

        [Fact]
        public void EsriShapeRoundTrip()
        {
            Polygon square = Square(1, 2, 3);
            byte[] shape = square.ExportToEsriShape();
            Geometry copy = Geometry.CreateFromEsriShape(shape);
            Assert.IsType<Polygon>(copy);
            Assert.True(copy.EquivalentTo(square));
            Assert.Equal(9, ((Polygon)copy).Area, 9);

            Multipoint points = new Multipoint(Ring(1, 2, 3, 4, 5, 6));
            Multipoint pointsCopy = Assert.IsType<Multipoint>(Geometry.CreateFromEsriShape(points.ExportToEsriShape()));
            // Three points round-trip as one part of three coordinates.
            Assert.Equal(1, pointsCopy.Parts.Count);
            Assert.Equal(3, pointsCopy.Coordinates.Count);
            Assert.True(pointsCopy.EquivalentTo(points));
        }

        [Fact]
        public void RemovingAPartBeforeTheCurrentOneKeepsTheCurrentPart()
        {
            Polyline line = new Polyline(Ring(0, 0, 5, 5));
            line.AddPart(Ring(10, 10, 20, 20));
            line.RemovePartAt(0);
            line.AddCoordinate(new Coordinate(30, 10));
            // Once part 0 is removed, the former second part is current, so the new coordinate
            // joins it: 2 + 1 = 3.
            Assert.Equal(3, line.Parts[0].Count);

            Polygon polygon = Square(0, 0, 10);
            polygon.AddPart(Ring(20, 20, 20, 30, 30, 30, 30, 20));
            polygon.RemovePartAt(0);
            polygon.AddCoordinate(new Coordinate(25, 25));
            // The coordinate goes into the remaining part instead of starting a new one.
            Assert.Equal(1, polygon.PartCount);
        }

        [Fact]
        public void ReplaceSegmentAroundARingKeepsTheSegmentBetweenItsEnds()
        {
            // A closed ring A B C D A; the segment from D (3) round to B (1) is replaced by X.
            CoordinateCollection ring = Ring(0, 0, 0, 10, 10, 10, 10, 0, 0, 0);
            ring.ReplaceSegment(3, 1, new[] { new Coordinate(5, -5) });
            // Indices 3 to 1 wrap past the end of the ring. The endpoints D and B stay, the two
            // copies of A between them are replaced by X, and the ring is left as B C D X with no
            // repeated closing point.
            Assert.Equal(new[] { 0.0, 10, 10, 10, 10, 0, 5, -5 }, ring.SelectMany(c => new[] { c.X, c.Y }).ToArray());
        }
    }
}
