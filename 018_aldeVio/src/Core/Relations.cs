/*
 * Answers spatial relation tests by converting engine geometries to NetTopologySuite geometries
 * through NtsBridge, repairing invalid results with GeometryFixer, and calling NTS's DE-9IM
 * predicates. A second route exists: SgGeometryConverter writes a geometry as an SG shape on an
 * integer grid over a chosen extent, and SgShapeApi reads such shapes back into NTS for the same
 * predicates. Answers on that route therefore reflect grid rounding. QuickTest2D can report
 * disjointness from envelopes before either full test runs.
 */
using System;
using System.Collections.Generic;
using NetTopologySuite.Geometries.Utilities;
using N = NetTopologySuite.Geometries;

namespace aldeVio
{
    /// <summary>
    /// The relation tests of the operators, worked out on the DE-9IM matrix.
    /// </summary>
    internal static class RelationalOperations
    {
        public enum Relation
        {
            Contains,
            Within,
            Disjoint,
            Equals,
            Touches,
            Crosses,
            Overlaps
        }

        public static bool Relate(Geometry geom1, Geometry geom2, SpatialReference sr, Relation relation, ProgressTracker progressTracker)
        {
            // A null geometry is an argument error, not a false answer. There is first a debug
            // assertion, but only while the static flag is set.
            if (geom1 == null || geom2 == null)
            {
                if (GeometryException.m_assertOnException)
                    System.Diagnostics.Debug.Assert(false);
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }
            // An empty geometry relates to nothing, so Disjoint is true and every other relation
            // is false.
            if (geom1.IsEmpty() || geom2.IsEmpty())
                return relation == Relation.Disjoint;
            // Both sides are repaired first, so the predicates run on valid geometry.
            N.Geometry a = ToValidNts(geom1), b = ToValidNts(geom2);
            switch (relation)
            {
                case Relation.Contains: return a.Contains(b);
                case Relation.Within: return a.Within(b);
                case Relation.Disjoint: return a.Disjoint(b);
                case Relation.Equals: return a.EqualsTopologically(b);
                case Relation.Touches: return a.Touches(b);
                case Relation.Crosses: return a.Crosses(b);
                // The default branch covers Overlaps and any value not listed above.
                default: return a.Overlaps(b);
            }
        }

        /// <summary>
        /// This overload has no null or empty check. The pattern string is handed to NTS's Relate
        /// as it is.
        /// </summary>
        public static bool Relate(Geometry geom1, Geometry geom2, string de9im)
        {
            return ToValidNts(geom1).Relate(ToValidNts(geom2), de9im);
        }

        internal static N.Geometry ToValidNts(Geometry geom)
        {
            N.Geometry g = NtsBridge.ToNts(geom);
            // Only invalid geometries go through GeometryFixer. Valid ones are returned as
            // converted.
            return g.IsValid ? g : GeometryFixer.Fix(g);
        }
    }

    internal static class OperatorInternalRelationUtils
    {
        /// <summary>
        /// Decides what the envelopes alone tell: 4 (disjoint) when they are apart by more than
        /// the tolerance, else 0 (undecided). The other bits (1 contains, 2 within, 8 touches,
        /// 16 crosses, 32 overlaps) are left to the full test.
        /// </summary>
        public static int QuickTest2D(Geometry geom1, Geometry geom2, double tolerance, int testType)
        {
            // An empty geometry gives 4, which means disjoint.
            if (geom1.IsEmpty() || geom2.IsEmpty())
                return 4;
            Envelope2D env1 = new Envelope2D(), env2 = new Envelope2D();
            geom1.QueryEnvelope(ref env1);
            geom2.QueryEnvelope(ref env2);
            // Only env1 is inflated, by the tolerance on each side. Worked example: for x ranges
            // [0,1] and [1.5,2] with a tolerance of 0.5, env1 becomes [-0.5,1.5] and touches env2,
            // so the result is 0 (undecided).
            env1.Inflate(tolerance, tolerance);
            return env1.IsIntersecting(env2) ? 0 : 4;
        }
    }

    /// <summary>
    /// Owns an SG shape for the length of one relation test.
    /// </summary>
    internal class AutoSgShape
    {
        /// <summary>
        /// The record handed out through the implicit conversion below.
        /// </summary>
        SolriRo.SgShapeRecord m_shape;

        public AutoSgShape(SolriRo.SgShapeRecord shape)
        {
            m_shape = shape;
        }

        public static implicit operator SolriRo.SgShapeRecord(AutoSgShape shape)
        {
            return shape.m_shape;
        }
    }

    /// <summary>
    /// Writes a geometry as an SG shape: integer grid coordinates counted from the extent's lower
    /// left corner, parts separated by the point (-1, 0), entity 1 point, 2 line, 8 area, plus
    /// 256 for more than one part.
    /// </summary>
    internal class SgGeometryConverter
    {
        /// <summary>
        /// The larger side of the extent is mapped onto this many grid units.
        /// </summary>
        const double c_gridSpan = 1e15;

        public SolriRo.SgShapeRecord Convert(Geometry geom, SpatialReference sr, Envelope2D extent, bool bSimplify)
        {
            Geometry g = geom;
            // Envelopes, segments and points are rebuilt through NTS, so the code below can read
            // each of them as a multipoint or a multipath.
            if (g.GetGeometryType() == Geometry.GeometryType.enumEnvelope || Geometry.IsSegment(g.GetGeometryType()) || g.GetGeometryType() == Geometry.GeometryType.enumPoint)
            {
                N.Geometry n = NtsBridge.ToNts(g);
                g = g.GetGeometryType() == Geometry.GeometryType.enumPoint ? NtsBridge.FromNts(n, 0) : NtsBridge.FromNts(n, g.GetDimension());
            }
            // Only lines and areas are repaired. Points have dimension 0 and are skipped.
            if (bSimplify && g.GetDimension() > 0)
                g = NtsBridge.FromNts(RelationalOperations.ToValidNts(g), g.GetDimension());

            SolriRo.SgCoordRefRecord coordRef = new SolriRo.SgCoordRefRecord();
            coordRef.falseX = extent.xmin;
            coordRef.falseY = extent.ymin;
            // The floor of 1e-9 keeps a zero-size extent from dividing by zero. Worked example: an
            // extent 200 wide and 100 high gives xyUnits = 1e15 / 200 = 5e12, so a point 1 unit
            // right of xmin lands at grid x 5e12.
            double span = Math.Max(Math.Max(extent.GetWidth(), extent.GetHeight()), 1e-9);
            coordRef.xyUnits = c_gridSpan / span;

            SolriRo.SgShapeRecord shape = new SolriRo.SgShapeRecord();
            shape.coord_ref = coordRef;
            List<SolriRo.SgSimpleIntPoint> pts = new List<SolriRo.SgSimpleIntPoint>();
            int parts = 0;
            if (g.GetGeometryType() == Geometry.GeometryType.enumMultiPoint)
            {
                MultiPoint mp = (MultiPoint)g;
                // For a multipoint, parts counts its points, so more than one point sets the
                // multipart flag.
                for (int i = 0; i < mp.GetPointCount(); i++, parts++)
                {
                    if (i > 0) pts.Add(Separator());
                    pts.Add(ToGrid(mp.GetXY(i), coordRef));
                }
                shape.entity = 1;
            }
            else
            {
                MultiPath mp = (MultiPath)g;
                for (int p = 0; p < mp.GetPathCount(); p++, parts++)
                {
                    if (p > 0) pts.Add(Separator());
                    for (int i = mp.GetPathStart(p); i < mp.GetPathEnd(p); i++)
                        pts.Add(ToGrid(mp.GetXY(i), coordRef));
                    // A closed path repeats its start point, so the ring closes explicitly on the
                    // grid.
                    if (mp.IsClosedPath(p))
                        pts.Add(ToGrid(mp.GetXY(mp.GetPathStart(p)), coordRef));
                }
                shape.entity = (short)(g.GetDimension() == 2 ? 8 : 2);
            }
            // Bit 256 marks more than one part. The reader removes it with & 255.
            if (parts > 1)
                shape.entity |= 256;
            shape.pt = pts.ToArray();
            shape.numofpts = pts.Count;
            shape.alloc_size = pts.Count;
            return shape;
        }

        static SolriRo.SgSimpleIntPoint Separator()
        {
            SolriRo.SgSimpleIntPoint s = new SolriRo.SgSimpleIntPoint();
            // ToNts starts a new part wherever it reads this point.
            s.x = -1;
            s.y = 0;
            return s;
        }

        static SolriRo.SgSimpleIntPoint ToGrid(Point2D xy, SolriRo.SgCoordRefRecord coordRef)
        {
            SolriRo.SgSimpleIntPoint p = new SolriRo.SgSimpleIntPoint();
            // Rounds to the nearest grid step. Points left of or below the extent's corner give
            // negative values.
            p.x = (long)Math.Round((xy.x - coordRef.falseX) * coordRef.xyUnits);
            p.y = (long)Math.Round((xy.y - coordRef.falseY) * coordRef.xyUnits);
            return p;
        }
    }

    /// <summary>
    /// The SG relation calls over SG shapes; a shape is read back from its grid and the DE-9IM
    /// test is made on it. The Is* calls return 1 when the relation holds, 0 when not.
    /// </summary>
    internal static class SgShapeApi
    {
        static readonly N.GeometryFactory st_factory = new N.GeometryFactory();

        static N.Geometry ToNts(SolriRo.SgShapeRecord shape)
        {
            SolriRo.SgCoordRefRecord cr = shape.coord_ref;
            List<List<N.Coordinate>> parts = new List<List<N.Coordinate>> { new List<N.Coordinate>() };
            for (int i = 0; i < shape.numofpts; i++)
            {
                SolriRo.SgSimpleIntPoint p = shape.pt[i];
                if (p.x == -1 && p.y == 0)
                {
                    parts.Add(new List<N.Coordinate>());
                    continue;
                }
                // The inverse of ToGrid: divide by xyUnits, then add back the false origin.
                parts[parts.Count - 1].Add(new N.Coordinate(p.x / cr.xyUnits + cr.falseX, p.y / cr.xyUnits + cr.falseY));
            }
            // The low byte drops the multipart flag, leaving 1, 2 or 8.
            int kind = shape.entity & 255;
            if (kind == 1)
            {
                // Every part's points go into one multipoint, so the separators carry no meaning
                // here.
                List<N.Point> pts = new List<N.Point>();
                foreach (List<N.Coordinate> part in parts)
                    foreach (N.Coordinate c in part)
                        pts.Add(st_factory.CreatePoint(c));
                return st_factory.CreateMultiPoint(pts.ToArray());
            }
            if (kind == 8)
            {
                // Each part becomes a path of an engine Polygon. The result is converted and
                // repaired through ToValidNts, like any other input. Each part must have at least
                // one point, or part[0] throws.
                Polygon poly = new Polygon();
                foreach (List<N.Coordinate> part in parts)
                {
                    poly.StartPath(part[0].X, part[0].Y);
                    for (int i = 1; i < part.Count; i++)
                        poly.LineTo(part[i].X, part[i].Y);
                }
                return RelationalOperations.ToValidNts(poly);
            }
            List<N.LineString> lines = new List<N.LineString>();
            foreach (List<N.Coordinate> part in parts)
                lines.Add(st_factory.CreateLineString(part.Count == 1 ? new[] { part[0], part[0] } : part.ToArray()));
            return st_factory.CreateMultiLineString(lines.ToArray());
        }

        /// <summary>
        /// Each call rebuilds both shapes from their grids, so nothing is cached between calls.
        /// </summary>
        public static int IsWithin(SolriRo.SgShapeRecord a, SolriRo.SgShapeRecord b) { return ToNts(a).Within(ToNts(b)) ? 1 : 0; }
        public static int IsCrossing(SolriRo.SgShapeRecord a, SolriRo.SgShapeRecord b) { return ToNts(a).Crosses(ToNts(b)) ? 1 : 0; }
        public static int IsDisjoint(SolriRo.SgShapeRecord a, SolriRo.SgShapeRecord b) { return ToNts(a).Disjoint(ToNts(b)) ? 1 : 0; }
        public static int IsEqual(SolriRo.SgShapeRecord a, SolriRo.SgShapeRecord b) { return ToNts(a).EqualsTopologically(ToNts(b)) ? 1 : 0; }
        public static int IsOverlapping(SolriRo.SgShapeRecord a, SolriRo.SgShapeRecord b) { return ToNts(a).Overlaps(ToNts(b)) ? 1 : 0; }
        public static int IsTouching(SolriRo.SgShapeRecord a, SolriRo.SgShapeRecord b) { return ToNts(a).Touches(ToNts(b)) ? 1 : 0; }

        /// <summary>
        /// Tests the 9-character DE-9IM pattern (T, F, 0, 1, 2, *); returns 0 on success with the
        /// answer in relationResult, or a negative SG error for a malformed pattern.
        /// </summary>
        public static int Relation(SolriRo.SgShapeRecord a, SolriRo.SgShapeRecord b, int bStrict2D, string relationString, ref int relationResult)
        {
            // relationResult is left untouched whenever an error code is returned.
            if (relationString == null || relationString.Length != 9)
                return (int)SolriRo.SGErr.SG_INVALID_PARAM_VALUE;
            // Characters are checked without regard to case, and the pattern is uppercased before
            // it reaches NTS, so "t" and "f" are accepted.
            foreach (char c in relationString)
                if ("TF012*".IndexOf(char.ToUpperInvariant(c)) < 0)
                    return (int)SolriRo.SGErr.SG_INVALID_PARAM_VALUE;
            relationResult = ToNts(a).Relate(ToNts(b), relationString.ToUpperInvariant()) ? 1 : 0;
            return 0;
        }
    }
}
