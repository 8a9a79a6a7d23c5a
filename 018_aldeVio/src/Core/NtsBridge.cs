/*
 * Converts the engine's Point, MultiPoint, Envelope, Line, Polyline and Polygon to
 * NetTopologySuite geometries, and converts NetTopologySuite results back as MultiPoint, Polyline
 * or Polygon. Polygons become a MultiPolygon by nesting their rings by area and containment.
 * Conversion back flattens nested collections, keeps only parts of the requested dimension, and
 * orients rings. Callers such as Clip and Fold pass the input's dimension back into FromNts, so
 * the result type follows the input rather than the overlay result.
 */
using System;
using System.Collections.Generic;
using NetTopologySuite.Algorithm;
using N = NetTopologySuite.Geometries;

namespace aldeVio
{
    /// <summary>
    /// Converts the engine's geometries to and from NetTopologySuite, which does the overlay,
    /// relation, buffer and distance work for the operators.
    /// </summary>
    internal static class NtsBridge
    {
        /// <summary>
        /// One default factory builds every geometry made here. It is shared and never changed.
        /// </summary>
        static readonly N.GeometryFactory st_factory = new N.GeometryFactory();

        public static N.Geometry ToNts(Geometry geom)
        {
            switch (geom.GetGeometryType())
            {
                case Geometry.GeometryType.enumPoint:
                    {
                        Point p = (Point)geom;
                        // An empty point becomes an empty NetTopologySuite point rather than one
                        // at the origin.
                        return p.IsEmpty() ? (N.Geometry)st_factory.CreatePoint() : st_factory.CreatePoint(new N.Coordinate(p.GetX(), p.GetY()));
                    }
                case Geometry.GeometryType.enumMultiPoint:
                    {
                        MultiPoint mp = (MultiPoint)geom;
                        N.Point[] pts = new N.Point[mp.GetPointCount()];
                        for (int i = 0; i < pts.Length; i++)
                        {
                            Point2D xy = mp.GetXY(i);
                            pts[i] = st_factory.CreatePoint(new N.Coordinate(xy.x, xy.y));
                        }
                        return st_factory.CreateMultiPoint(pts);
                    }
                case Geometry.GeometryType.enumEnvelope:
                    {
                        Polygon poly = new Polygon();
                        // An envelope is first made into a one-ring engine Polygon, so it follows
                        // the polygon path.
                        poly.AddEnvelope((Envelope)geom, false);
                        return ToNts(poly);
                    }
                case Geometry.GeometryType.enumLine:
                    {
                        Segment s = (Segment)geom;
                        return st_factory.CreateLineString(new[] { new N.Coordinate(s.GetStartX(), s.GetStartY()), new N.Coordinate(s.GetEndX(), s.GetEndY()) });
                    }
                case Geometry.GeometryType.enumPolyline:
                    {
                        MultiPath mp = (MultiPath)geom;
                        List<N.LineString> lines = new List<N.LineString>();
                        for (int i = 0; i < mp.GetPathCount(); i++)
                        {
                            List<N.Coordinate> coords = PathCoordinates(mp, i, mp.IsClosedPath(i));
                            // A one-vertex path is doubled into a two-coordinate line, since a
                            // LineString needs zero or at least two coordinates.
                            if (coords.Count == 1)
                                coords.Add(coords[0].Copy());
                            // Paths with no vertices are dropped.
                            if (coords.Count > 0)
                                lines.Add(st_factory.CreateLineString(coords.ToArray()));
                        }
                        return st_factory.CreateMultiLineString(lines.ToArray());
                    }
                case Geometry.GeometryType.enumPolygon:
                    return RingsToNts((MultiPath)geom);
            }
            // Any other geometry type is rejected as an invalid argument.
            throw new GeometryException(GeometryException.Reason.invalid_argument);
        }

        static List<N.Coordinate> PathCoordinates(MultiPath mp, int path, bool close)
        {
            List<N.Coordinate> coords = new List<N.Coordinate>();
            for (int j = mp.GetPathStart(path); j < mp.GetPathEnd(path); j++)
            {
                Point2D xy = mp.GetXY(j);
                coords.Add(new N.Coordinate(xy.x, xy.y));
            }
            // The first coordinate is appended only when the path does not already end on it, so
            // closed paths are not closed twice.
            if (close && coords.Count > 0 && !coords[0].Equals2D(coords[coords.Count - 1]))
                coords.Add(coords[0].Copy());
            return coords;
        }

        /// <summary>
        /// Rings nest by the even-odd rule: a ring inside an even number of larger rings is an
        /// outer ring, inside an odd number a hole of the innermost one.
        /// </summary>
        static N.Geometry RingsToNts(MultiPath mp)
        {
            List<N.LinearRing> rings = new List<N.LinearRing>();
            for (int i = 0; i < mp.GetPathCount(); i++)
            {
                List<N.Coordinate> coords = PathCoordinates(mp, i, true);
                // A closed ring needs at least four coordinates, that is three vertices plus the
                // closing one. Shorter paths are skipped.
                if (coords.Count < 4)
                    continue;
                rings.Add(st_factory.CreateLinearRing(coords.ToArray()));
            }
            // Sorting by absolute area, largest first, means every ring that can contain another
            // is placed before it.
            rings.Sort((a, b) => Math.Abs(Area.OfRing(b.CoordinateSequence)).CompareTo(Math.Abs(Area.OfRing(a.CoordinateSequence))));
            List<N.Polygon> shellPolys = new List<N.Polygon>();
            List<List<N.LinearRing>> holes = new List<List<N.LinearRing>>();
            List<N.LinearRing> placed = new List<N.LinearRing>();
            List<int> depth = new List<int>();
            List<int> owner = new List<int>();
            foreach (N.LinearRing ring in rings)
            {
                // The first vertex is used to test which earlier rings contain this ring.
                N.Coordinate probe = ring.GetCoordinateN(0);
                int d = 0, innermostShell = -1;
                for (int k = 0; k < placed.Count; k++)
                {
                    if (PointLocation.IsInRing(probe, placed[k].Coordinates))
                    {
                        d++;
                        // Larger rings come first, so the last containing ring at even depth is
                        // the smallest enclosing shell.
                        if (depth[k] % 2 == 0)
                            innermostShell = owner[k];
                    }
                }
                placed.Add(ring);
                depth.Add(d);
                // For example, with A containing B and B containing C: A has depth 0 and becomes
                // shell 0, B has depth 1 and becomes a hole of shell 0, and C has depth 2 and
                // becomes shell 1.
                if (d % 2 == 0)
                {
                    owner.Add(shellPolys.Count);
                    shellPolys.Add(st_factory.CreatePolygon(ring));
                    holes.Add(new List<N.LinearRing>());
                }
                else
                {
                    owner.Add(innermostShell);
                    holes[innermostShell].Add(ring);
                }
            }
            N.Polygon[] polys = new N.Polygon[shellPolys.Count];
            for (int i = 0; i < polys.Length; i++)
                polys[i] = st_factory.CreatePolygon((N.LinearRing)shellPolys[i].ExteriorRing, holes[i].ToArray());
            return st_factory.CreateMultiPolygon(polys);
        }

        /// <summary>
        /// Converts back to the engine's type of the given dimension (-1: the result's own). Outer
        /// rings come out clockwise and holes counterclockwise, without the closing vertex.
        /// </summary>
        public static Geometry FromNts(N.Geometry g, int dimension)
        {
            if (dimension < 0)
                dimension = g.IsEmpty ? 2 : (int)g.Dimension;
            switch (dimension)
            {
                case 0:
                    {
                        MultiPoint mp = new MultiPoint();
                        // Parts of any other dimension are skipped. Dimension 0 keeps only
                        // non-empty points.
                        foreach (N.Geometry part in Parts(g))
                            if (part is N.Point p && !p.IsEmpty)
                                mp.Add(p.X, p.Y);
                        return mp;
                    }
                case 1:
                    {
                        Polyline pl = new Polyline();
                        foreach (N.Geometry part in Parts(g))
                            if (part is N.LineString ls && !ls.IsEmpty)
                                AddPath(pl, ls.Coordinates, false);
                        return pl;
                    }
                default:
                    {
                        Polygon pg = new Polygon();
                        foreach (N.Geometry part in Parts(g))
                        {
                            if (part is N.Polygon p && !p.IsEmpty)
                            {
                                AddRing(pg, p.ExteriorRing.Coordinates, false);
                                foreach (N.LineString hole in p.InteriorRings)
                                    AddRing(pg, hole.Coordinates, true);
                            }
                        }
                        return pg;
                    }
            }
        }

        static IEnumerable<N.Geometry> Parts(N.Geometry g)
        {
            // Nested collections are flattened recursively into their simple parts.
            if (g is N.GeometryCollection gc)
            {
                foreach (N.Geometry child in gc.Geometries)
                    foreach (N.Geometry part in Parts(child))
                        yield return part;
            }
            else
                yield return g;
        }

        static void AddRing(Polygon pg, N.Coordinate[] coords, bool hole)
        {
            bool ccw = Orientation.IsCCW(coords);
            // Rings are reversed when needed: counterclockwise outer rings and clockwise holes are
            // flipped.
            if (ccw != hole)
            {
                // The array is copied before reversing, so the NetTopologySuite geometry's own
                // coordinates are not changed.
                coords = (N.Coordinate[])coords.Clone();
                Array.Reverse(coords);
            }
            AddPath(pg, coords, true);
        }

        static void AddPath(MultiPath mp, N.Coordinate[] coords, bool dropClosing)
        {
            int n = coords.Length;
            // The repeated closing coordinate is removed only for rings. Engine polygons close
            // themselves.
            if (dropClosing && n > 1 && coords[0].Equals2D(coords[n - 1]))
                n--;
            // coords must be non-empty; callers only pass non-empty parts.
            mp.StartPath(coords[0].X, coords[0].Y);
            for (int i = 1; i < n; i++)
                mp.LineTo(coords[i].X, coords[i].Y);
        }
    }
}
