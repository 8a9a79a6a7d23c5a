/*
 * Provides the geometry helpers the operators share: merged extents, tolerances, clipping, folding
 * into a periodic extent, geodesic meridian crossings, densifying and coordinate projection.
 * Clipping and folding go through NtsBridge: the geometry is made valid in NetTopologySuite,
 * intersected with rectangles, and converted back with the input's dimension. Projection copies
 * vertices into an n×2 coordinate array, transforms them in stages (projected to geographic,
 * geographic transformation or unit scaling, geographic to projected), and writes them back onto a
 * clone. PEgeogToProj writes back onto the geometry it is given instead of a clone.
 */
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.PE;
using N = NetTopologySuite.Geometries;

namespace aldeVio
{
    internal static class InternalUtils
    {
        /// <summary>
        /// The first envelope is queried here; the second overload merges the other geometry's
        /// envelope into it.
        /// </summary>
        public static Envelope2D GetMergedExtent(Geometry geom1, Geometry geom2)
        {
            Envelope2D env = new Envelope2D();
            geom1.QueryEnvelope(ref env);
            return GetMergedExtent(geom2, env);
        }

        public static Envelope2D GetMergedExtent(Geometry geom, Envelope2D env)
        {
            Envelope2D env2 = new Envelope2D();
            geom.QueryEnvelope(ref env2);
            env2.Merge(env);
            return env2;
        }

        /// <summary>
        /// The spatial reference's XY tolerance, or without one a tolerance proportional to the
        /// magnitude of the coordinates.
        /// </summary>
        public static double CalculateToleranceFromGeometry(SpatialReference sr, Envelope2D env, bool bConservative)
        {
            // Magnitude is the largest absolute coordinate of the extent. An empty extent counts
            // as 1.
            double magnitude = env.IsEmpty() ? 1.0 : Math.Max(Math.Max(Math.Abs(env.xmin), Math.Abs(env.xmax)), Math.Max(Math.Abs(env.ymin), Math.Abs(env.ymax)));
            // The tolerance scales with magnitude and never goes below the value for magnitude 1.
            // For example, coordinates up to 1000 give about 1000 × 2.22e-16 × 64 ≈ 1.4e-11.
            double tolerance = Math.Max(magnitude, 1.0) * 2.220446049250313e-16 * 64;
            if (sr != null)
                tolerance = Math.Max(tolerance, sr.GetTolerance(VertexDescription.Semantics.POSITION));
            return bConservative ? tolerance * 2 : tolerance;
        }

        public static string GetWKT(PeCoordsys coordSys)
        {
            // A null coordinate system passes through as null.
            return coordSys == null ? null : coordSys.toString();
        }

        /// <summary>
        /// Cuts off what lies above or below the pannable extent; returns the same instance when
        /// nothing lies outside.
        /// </summary>
        public static Geometry ClipGeometryFromTopAndBottom(Geometry geom, SpatialReference sr)
        {
            // Only the pannable extent's y bounds are used; x is left unbounded by the wide window
            // below.
            Envelope2D pannable = ((SpatialReferenceImpl)sr)._GetPannableExtent();
            Envelope2D env = new Envelope2D();
            geom.QueryEnvelope(ref env);
            // Empty geometries and those already between ymin and ymax come back as the same
            // instance.
            if (env.IsEmpty() || (env.ymin >= pannable.ymin && env.ymax <= pannable.ymax))
                return geom;
            // The window is made wider than any x in the geometry, so only the top and bottom are
            // cut. For example, x from -170 to 200 gives wide = 401.
            double wide = Math.Max(Math.Abs(env.xmin), Math.Abs(env.xmax)) * 2 + 1;
            return Clip(geom, new Envelope2D(-wide, pannable.ymin, wide, pannable.ymax));
        }

        static Geometry Clip(Geometry geom, Envelope2D window)
        {
            // The NetTopologySuite envelope takes its arguments as (x1, x2, y1, y2), hence the
            // xmin, xmax, ymin, ymax order.
            N.Geometry box = new N.GeometryFactory().ToGeometry(new N.Envelope(window.xmin, window.xmax, window.ymin, window.ymax));
            N.Geometry clipped = RelationalOperations.ToValidNts(geom).Intersection(box);
            if (geom.GetGeometryType() == Geometry.GeometryType.enumPoint)
                return clipped.IsEmpty ? new Point() : geom;
            // Other types are rebuilt with the input's dimension, so a clipped polygon stays a
            // Polygon even if the intersection degenerates.
            return NtsBridge.FromNts(clipped, geom.GetDimension());
        }

        public static Geometry FoldInto360DegreeRange(Geometry geom, SpatialReferenceImpl sr, int flags, bool bClipped)
        {
            // Both variants fold into the reference's pannable extent in the same way.
            return Fold(geom, sr._GetPannableExtent());
        }

        public static Geometry FoldInto360DegreePCSRange(Geometry geom, SpatialReferenceImpl sr, int flags, bool bClipped)
        {
            return Fold(geom, sr._GetPannableExtent());
        }

        /// <summary>
        /// Moves the parts lying east or west of the pannable extent by whole periods into it,
        /// cutting at the period borders; returns the same instance when nothing lies outside.
        /// </summary>
        static Geometry Fold(Geometry geom, Envelope2D pannable)
        {
            Envelope2D env = new Envelope2D();
            geom.QueryEnvelope(ref env);
            double width = pannable.GetWidth();
            // Empty geometries, geometries inside the x range, and a zero or NaN width all return
            // the input unchanged.
            if (env.IsEmpty() || (env.xmin >= pannable.xmin && env.xmax <= pannable.xmax) || !(width > 0))
                return geom;
            if (geom.GetGeometryType() == Geometry.GeometryType.enumPoint)
            {
                Point p = (Point)geom.Clone();
                // A point is shifted by whole widths into [xmin, xmin + width). With xmin = -180
                // and width 360, x = 200 gives 200 − floor(380/360)·360 = -160.
                p.SetX(p.GetX() - Math.Floor((p.GetX() - pannable.xmin) / width) * width);
                return p;
            }
            // first and last are the period indices of the strips the geometry's x range touches.
            // With xmin -180, width 360 and x from 170 to 200, they are 0 and 1.
            int first = (int)Math.Floor((env.xmin - pannable.xmin) / width);
            int last = (int)Math.Floor((env.xmax - pannable.xmin) / width);
            List<N.Geometry> pieces = new List<N.Geometry>();
            N.Geometry source = RelationalOperations.ToValidNts(geom);
            N.GeometryFactory factory = source.Factory;
            for (int k = first; k <= last; k++)
            {
                double x0 = pannable.xmin + k * width;
                // Each strip spans one period and reaches one unit past the geometry's y range, so
                // no part is lost along the top or bottom edge.
                N.Geometry strip = factory.ToGeometry(new N.Envelope(x0, x0 + width, env.ymin - 1, env.ymax + 1));
                N.Geometry piece = source.Intersection(strip);
                if (piece.IsEmpty)
                    continue;
                // The piece in strip k is moved back by k periods into the base strip.
                N.Utilities.AffineTransformation shift = N.Utilities.AffineTransformation.TranslationInstance(-k * width, 0);
                pieces.Add(shift.Transform(piece));
            }
            // Point pieces are only collected together. Line and area pieces are unioned, so parts
            // split at a period border join again after the shift.
            N.Geometry folded = geom.GetDimension() == 0 ? factory.BuildGeometry(pieces) : NetTopologySuite.Operation.Union.UnaryUnionOp.Union(pieces);
            return NtsBridge.FromNts(folded, geom.GetDimension());
        }

        /// <summary>
        /// Adds a vertex where a segment crosses the meridian x, at the latitude where the
        /// segment's geodesic reaches it.
        /// </summary>
        public static MultiPath InsertGeodeticPoints(MultiPath mp, SpatialReferenceImpl sr, GeodeticCurve.Type curveType, bool bStartNewPath, double x)
        {
            // A fresh empty geometry of the same kind receives the copied vertices and the
            // inserted crossings.
            MultiPath result = (MultiPath)mp.CreateInstance();
            for (int path = 0; path < mp.GetPathCount(); path++)
            {
                int start = mp.GetPathStart(path), end = mp.GetPathEnd(path);
                int n = end - start;
                int segCount = mp.IsClosedPath(path) && mp.GetGeometryType() == Geometry.GeometryType.enumPolyline ? n : n - 1;
                result.StartPath(mp.GetXY(start));
                // Polygons also visit the segment from the last vertex back to the first.
                // Polylines stop at the last vertex.
                for (int i = 0; i < n - 1 || (mp.GetGeometryType() == Geometry.GeometryType.enumPolygon && i < n); i++)
                {
                    // The modulo makes b wrap to the path's first vertex on a polygon's closing
                    // segment.
                    Point2D a = mp.GetXY(start + i), b = mp.GetXY(start + (i + 1) % n);
                    // The product is negative only when a and b lie strictly on opposite sides of
                    // x. A vertex exactly on x adds nothing.
                    if ((a.x - x) * (b.x - x) < 0)
                        result.LineTo(new Point2D(x, GeodesicLatitudeAt(sr, curveType, a, b, x)));
                    // On a polygon's closing segment b is the start vertex, so it is not added
                    // again.
                    if (i + 1 < n)
                        result.LineTo(b);
                }
                if (mp.IsClosedPath(path))
                    result.ClosePathWithLine();
            }
            return result;
        }

        static double GeodesicLatitudeAt(SpatialReferenceImpl sr, GeodeticCurve.Type curveType, Point2D a, Point2D b, double x)
        {
            SpatialReferenceImpl gcs = (SpatialReferenceImpl)sr.GetGCS();
            PeSpheroid spheroid = ((PeGeogcs)gcs.m_peCoordSysVal.m_peCoordSys).getDatum().getSpheroid();
            // e2 is the squared eccentricity computed from the flattening: (2 − f)·f.
            double f = spheroid.getFlattening(), axis = spheroid.getAxis(), e2 = (2.0 - f) * f;
            // Coordinates are multiplied by this unit-to-base factor before each PE call, and
            // results are divided by it afterwards.
            double rpu = gcs.GetUnit().GetUnitToBaseFactor();
            PeDouble dist = new PeDouble(), az = new PeDouble(), lon = new PeDouble(), lat = new PeDouble();
            // Gives the geodesic length from a to b and the azimuth at a. Both are used by the
            // bisection below.
            PeLineType.geodetic_distance(axis, e2, a.x * rpu, a.y * rpu, b.x * rpu, b.y * rpu, dist, az, null, (int)curveType);
            double lo = 0, hi = dist.val;
            // Bisects the distance along the geodesic from a. While the point at mid is still on
            // a's side of x, the crossing lies farther on. Sixty halvings narrow the interval to
            // dist/2^60.
            for (int iter = 0; iter < 60; iter++)
            {
                double mid = (lo + hi) * 0.5;
                PeLineType.geodetic_coordinate(axis, e2, a.x * rpu, a.y * rpu, mid, az.val, lon, lat, (int)curveType);
                if ((lon.val / rpu - x) * (a.x - x) > 0)
                    lo = mid;
                else
                    hi = mid;
            }
            // The latitude is taken at the midpoint of the final interval.
            PeLineType.geodetic_coordinate(axis, e2, a.x * rpu, a.y * rpu, (lo + hi) * 0.5, az.val, lon, lat, (int)curveType);
            return lat.val / rpu;
        }

        /// <summary>
        /// Projects the geometry's vertices in place from the reference's geographic system to
        /// the reference itself.
        /// </summary>
        public static void PEgeogToProj(SpatialReferenceImpl sr, Geometry geom)
        {
            MultiVertexGeometryImpl impl = (MultiVertexGeometryImpl)geom._GetImpl();
            int n = impl.GetPointCount();
            // An empty geometry is left untouched.
            if (n == 0)
                return;
            double[,] coords = new double[n, 2];
            for (int i = 0; i < n; i++)
            {
                Point2D xy = impl.GetXY(i);
                coords[i, 0] = xy.x;
                coords[i, 1] = xy.y;
            }
            // The whole array is transformed in one call, from the reference's geographic system
            // to its projection.
            PeCSTransformations.geogToProj((PeProjcs)sr.GetPECoordSys(), n, coords);
            for (int i = 0; i < n; i++)
                impl.SetXY(i, new Point2D(coords[i, 0], coords[i, 1]));
        }

        /// <summary>
        /// Projects src's vertices into dst, an empty geometry of src's kind.
        /// </summary>
        public static bool ProjectMultiPathVertices(ProjectionTransformation transform, MultiPath src, MultiPath dst, ProgressTracker progressTracker)
        {
            // The projected copy's contents replace dst's. The return value is true.
            MultiPath projected = (MultiPath)Project(transform, src);
            projected.CopyTo(dst);
            return true;
        }

        internal static Geometry Densify(MultiPath mp)
        {
            Envelope2D env = new Envelope2D();
            mp.QueryEnvelope(ref env);
            // The step is one sixty-fourth of the envelope's larger side; for example, a 640-wide
            // envelope gives 10.
            double step = Math.Max(env.GetWidth(), env.GetHeight()) / 64;
            // A zero or NaN step, as with a single point or coincident vertices, returns the input
            // unchanged.
            if (!(step > 0))
                return mp;
            OperatorDensifyByLength densify = (OperatorDensifyByLength)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.DensifyByLength);
            return densify.Execute(mp, step, null);
        }

        /// <summary>
        /// Projects a copy of the geometry's vertices through the transformation.
        /// </summary>
        internal static Geometry Project(ProjectionTransformation transform, Geometry geom)
        {
            SpatialReferenceImpl input = (SpatialReferenceImpl)transform.GetInputSR();
            SpatialReferenceImpl output = (SpatialReferenceImpl)transform.GetOutputSR();
            Geometry result = (Geometry)geom.Clone();
            List<Point2D> pts = new List<Point2D>();
            Point point = result as Point;
            // Anything that is not a Point must be a multi-vertex geometry for this cast.
            MultiVertexGeometryImpl impl = point == null ? (MultiVertexGeometryImpl)result._GetImpl() : null;
            if (point != null)
                pts.Add(point.GetXY());
            else
                for (int i = 0; i < impl.GetPointCount(); i++)
                    pts.Add(impl.GetXY(i));
            int n = pts.Count;
            double[,] coords = new double[n, 2];
            for (int i = 0; i < n; i++)
            {
                coords[i, 0] = pts[i].x;
                coords[i, 1] = pts[i].y;
            }
            SpatialReference.CSType inType = input.GetCoordinateSystemType(), outType = output.GetCoordinateSystemType();
            // If either side is a local system, only units change. For example, an input unit
            // factor of 1 and an output factor of 0.3048 multiply coordinates by about 3.28.
            if (inType == SpatialReference.CSType.Local || outType == SpatialReference.CSType.Local)
            {
                double f = input.GetUnit().GetUnitToBaseFactor() / output.GetUnit().GetUnitToBaseFactor();
                for (int i = 0; i < n; i++)
                {
                    coords[i, 0] *= f;
                    coords[i, 1] *= f;
                }
            }
            else
            {
                // Projected input is first brought into its geographic system, so the middle stage
                // always works on geographic coordinates.
                if (inType == SpatialReference.CSType.Projected)
                    PeCSTransformations.projToGeog((PeProjcs)input.GetPECoordSys(), n, coords);
                double inGcsUnit = input.GetGCS().GetUnit().GetUnitToBaseFactor();
                double outGcsUnit = output.GetGCS().GetUnit().GetUnitToBaseFactor();
                CompositeGeographicTransformationImpl geogTran = transform.m_geogTran as CompositeGeographicTransformationImpl;
                // A non-empty composite geographic transformation also takes care of unit
                // conversion between the two GCS units. Without one, coordinates are only rescaled
                // when the units differ.
                if (geogTran != null && geogTran.Count() > 0)
                    geogTran.Transform(coords, n, inGcsUnit, outGcsUnit);
                else if (inGcsUnit != outGcsUnit)
                {
                    for (int i = 0; i < n; i++)
                    {
                        coords[i, 0] *= inGcsUnit / outGcsUnit;
                        coords[i, 1] *= inGcsUnit / outGcsUnit;
                    }
                }
                // Projected output is produced from the geographic coordinates as the last step.
                if (outType == SpatialReference.CSType.Projected)
                    PeCSTransformations.geogToProj((PeProjcs)output.GetPECoordSys(), n, coords);
            }
            // Results go onto the clone, so the input geometry keeps its coordinates.
            if (point != null)
                point.SetXY(coords[0, 0], coords[0, 1]);
            else
                for (int i = 0; i < n; i++)
                    impl.SetXY(i, new Point2D(coords[i, 0], coords[i, 1]));
            return result;
        }
    }
}
