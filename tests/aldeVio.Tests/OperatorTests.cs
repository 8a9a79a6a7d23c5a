/*
 * Runs relational, overlay, cut, buffer, simplify, distance and label-point operators from the
 * local operator factory on small hand-built shapes whose answers can be worked out by hand. Op
 * fetches an operator by type, Square and Line build the geometries, and Shape maps the names used
 * by the relation theory to fixed squares and lines. Areas and lengths are compared to nine
 * decimal places against values computed from the coordinates.
 */
using System;
using System.Collections.Generic;
using Xunit;

namespace aldeVio.Tests
{
    public class OperatorTests
    {
        static Operator Op(Operator.OperatorType type)
        {
            return OperatorFactoryLocal.GetInstance().GetOperator(type);
        }

        /// <summary>
        /// Ring with corners (x, y), (x, y+size), (x+size, y+size), (x+size, y), running clockwise
        /// with y pointing up; no vertex repeats the start.
        /// </summary>
        static Polygon Square(double x, double y, double size)
        {
            Polygon p = new Polygon();
            p.StartPath(x, y);
            p.LineTo(x, y + size);
            p.LineTo(x + size, y + size);
            p.LineTo(x + size, y);
            return p;
        }

        /// <summary>
        /// Reads coordinates as x, y pairs: the first pair starts the path and each later pair adds
        /// a segment.
        /// </summary>
        static Polyline Line(params double[] xy)
        {
            Polyline l = new Polyline();
            l.StartPath(xy[0], xy[1]);
            for (int i = 2; i < xy.Length; i += 2)
                l.LineTo(xy[i], xy[i + 1]);
            return l;
        }

        /// <summary>
        /// Measured against "big" (0,0)-(10,10): "small" lies inside, "far" lies apart, "side"
        /// shares the edge x = 10 from y 0 to 5, and "shifted" overlaps a 5 by 5 corner. "across"
        /// runs at y = 5 from outside to outside, "inside" stays within, and any other name gives
        /// the point (5, 5).
        /// </summary>
        static Geometry Shape(string name)
        {
            switch (name)
            {
                case "big": return Square(0, 0, 10);
                case "small": return Square(2, 2, 2);
                case "far": return Square(20, 20, 2);
                case "side": return Square(10, 0, 5);
                case "shifted": return Square(5, 5, 10);
                case "across": return Line(-5, 5, 15, 5);
                case "inside": return Line(1, 1, 3, 3);
            }
            return new Point(5, 5);
        }

        [Theory]
        [InlineData(Operator.OperatorType.Contains, "big", "small", true)]
        [InlineData(Operator.OperatorType.Contains, "small", "big", false)]
        [InlineData(Operator.OperatorType.Within, "small", "big", true)]
        [InlineData(Operator.OperatorType.Within, "big", "far", false)]
        [InlineData(Operator.OperatorType.Disjoint, "big", "far", true)]
        [InlineData(Operator.OperatorType.Disjoint, "big", "side", false)]
        [InlineData(Operator.OperatorType.Intersects, "big", "shifted", true)]
        [InlineData(Operator.OperatorType.Intersects, "small", "far", false)]
        [InlineData(Operator.OperatorType.Overlaps, "big", "shifted", true)]
        [InlineData(Operator.OperatorType.Overlaps, "big", "small", false)]
        [InlineData(Operator.OperatorType.Touches, "big", "side", true)]
        [InlineData(Operator.OperatorType.Touches, "big", "shifted", false)]
        [InlineData(Operator.OperatorType.Crosses, "across", "big", true)]
        [InlineData(Operator.OperatorType.Crosses, "inside", "big", false)]
        public void SimpleRelationHoldsOrNot(Operator.OperatorType type, string a, string b, bool expected)
        {
            OperatorSimpleRelation op = (OperatorSimpleRelation)Op(type);
            Assert.Equal(expected, op.Execute(Shape(a), Shape(b), null, null));
        }

        [Fact]
        public void RelateMatchesPatternThroughShapeRecords()
        {
            OperatorRelate relate = (OperatorRelate)Op(Operator.OperatorType.Relate);
            // T*****FF* requires the interiors to meet and nothing of the second shape to lie in
            // the first's exterior, so it holds for big over small but not the reverse. Nine
            // asterisks match any pair, even a disjoint one.
            Assert.True(relate.Execute(Shape("big"), Shape("small"), null, "T*****FF*", null));
            Assert.False(relate.Execute(Shape("small"), Shape("big"), null, "T*****FF*", null));
            Assert.True(relate.Execute(Shape("big"), Shape("far"), null, "*********", null));
        }

        [Fact]
        public void RelateRejectsMalformedPattern()
        {
            OperatorRelate relate = (OperatorRelate)Op(Operator.OperatorType.Relate);
            // Both a short pattern containing a letter outside the DE-9IM set and a null pattern
            // must throw GeometryException.
            Assert.Throws<GeometryException>(() => relate.Execute(Shape("big"), Shape("small"), null, "T*X", null));
            Assert.Throws<GeometryException>(() => relate.Execute(Shape("big"), Shape("small"), null, null, null));
        }

        [Fact]
        public void UnionOfOverlappingSquaresHasMergedArea()
        {
            OperatorUnion union = (OperatorUnion)Op(Operator.OperatorType.Union);
            Polygon result = (Polygon)union.Execute(new List<Geometry> { Square(0, 0, 10), Square(5, 5, 10) }, null, null).Next();
            // 100 + 100, less the shared 5 by 5 square, gives 175 in a single ring.
            Assert.Equal(175, result.CalculateArea2D(), 9);
            Assert.Equal(1, result.GetPathCount());
        }

        [Fact]
        public void DifferenceLeavesHoleOrientedAgainstShell()
        {
            OperatorDifference difference = (OperatorDifference)Op(Operator.OperatorType.Difference);
            Polygon result = (Polygon)difference.Execute(Square(0, 0, 10), Square(2, 2, 2), null, null);
            // 100 less the 2 by 2 hole gives 96; the shell's ring area is positive and the hole's
            // is negative.
            Assert.Equal(96, result.CalculateArea2D(), 9);
            Assert.Equal(2, result.GetPathCount());
            Assert.True(result.CalculateRingArea2D(0) > 0);
            Assert.True(result.CalculateRingArea2D(1) < 0);
        }

        [Fact]
        public void CutSplitsPolygonAndPolyline()
        {
            OperatorCut cut = (OperatorCut)Op(Operator.OperatorType.Cut);
            List<double> areas = new List<double>();
            // The cutter crosses the square end to end at x = 4, leaving pieces of 4 × 10 = 40 and
            // 6 × 10 = 60. The areas are sorted, so the order the cursor returns them in is not
            // checked.
            GeometryCursor pieces = cut.Execute(true, Square(0, 0, 10), Line(4, -1, 4, 11), null, null);
            for (Geometry g = pieces.Next(); g != null; g = pieces.Next())
                areas.Add(g.CalculateArea2D());
            areas.Sort();
            Assert.Equal(new[] { 40.0, 60.0 }, areas);

            int lines = 0;
            GeometryCursor parts = cut.Execute(true, Line(0, 0, 10, 0), Line(3, -1, 3, 1), null, null);
            for (Geometry g = parts.Next(); g != null; g = parts.Next())
                lines++;
            Assert.Equal(2, lines);

            // A cutter that misses the square yields an empty cursor.
            Assert.Null(cut.Execute(true, Square(0, 0, 10), Line(20, 0, 20, 10), null, null).Next());
        }

        [Fact]
        public void BufferOfPointApproachesCircleArea()
        {
            OperatorBuffer buffer = (OperatorBuffer)Op(Operator.OperatorType.Buffer);
            Polygon result = (Polygon)buffer.Execute(new Point(0, 0), null, 10, null);
            // The area is expected between 98% of π·10² and π·10² itself, about 307.9 to 314.2.
            Assert.InRange(result.CalculateArea2D(), Math.PI * 100 * 0.98, Math.PI * 100);
        }

        [Fact]
        public void SimplifyUntanglesBowtieAndRemovesRepeatedVertices()
        {
            OperatorSimplify simplify = (OperatorSimplify)Op(Operator.OperatorType.Simplify);
            Polygon bowtie = new Polygon();
            bowtie.StartPath(0, 0);
            // Edges (0,0)-(10,10) and (10,0)-(0,10) cross at (5,5), so the bowtie becomes two
            // triangles of 25 each, 50 in all.
            bowtie.LineTo(10, 10);
            bowtie.LineTo(10, 0);
            bowtie.LineTo(0, 10);
            Polygon simple = (Polygon)simplify.Execute(bowtie, null, true, null);
            Assert.Equal(2, simple.GetPathCount());
            Assert.Equal(50, simple.CalculateArea2D(), 9);

            Polygon counterClockwise = new Polygon();
            counterClockwise.StartPath(0, 0);
            counterClockwise.LineTo(10, 0);
            counterClockwise.LineTo(10, 0);
            counterClockwise.LineTo(10, 10);
            counterClockwise.LineTo(0, 10);
            // Simplify is expected to drop the repeated (10,0), leaving 4 vertices, and to give a
            // positive area of 100 although the ring was drawn counter-clockwise.
            Polygon fixedRing = (Polygon)simplify.Execute(counterClockwise, null, true, null);
            Assert.Equal(4, fixedRing.GetPointCount());
            Assert.Equal(100, fixedRing.CalculateArea2D(), 9);
        }

        [Fact]
        public void DistanceAndLabelPoint()
        {
            OperatorDistance distance = (OperatorDistance)Op(Operator.OperatorType.Distance);
            // The facing edges x = 10 and x = 20 lie 10 apart.
            Assert.Equal(10, distance.Execute(Square(0, 0, 10), Square(20, 0, 5), null, null), 9);

            Polygon ring = new Polygon();
            ring.AddEnvelope(new Envelope(0, 0, 10, 10), false);
            // Added reversed, the second envelope is a hole around the centre, so (5,5) falls
            // outside the area and the label point has to land in the band between the rings.
            ring.AddEnvelope(new Envelope(2, 2, 8, 8), true);
            OperatorLabelPoint label = (OperatorLabelPoint)Op(Operator.OperatorType.LabelPoint);
            Point p = (Point)label.Execute(ring, null);
            Assert.True(((OperatorContains)Op(Operator.OperatorType.Contains)).Execute(ring, p, null, null));
        }
    }
}
