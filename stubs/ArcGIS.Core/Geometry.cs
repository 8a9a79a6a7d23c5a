// Stand-in for the desktop GIS host SDK's geometry model (ArcGIS.Core.Geometry): points, segments,
// polylines, polygons, envelopes and spatial references that hold the coordinates put in them, the
// builders that make them, and a planar geometry engine (area, length, distance, buffer, centroid).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace ArcGIS.Core.Geometry
{
    public enum GeometryType { Unknown, Point, Envelope, Multipoint, Polyline, Polygon, Multipatch, GeometryBag }

    public enum SegmentType { Line, Bezier, EllipticArc }

    public struct Coordinate2D
    {
        public Coordinate2D(double x, double y) { X = x; Y = y; }
        public Coordinate2D(MapPoint p) { X = p.X; Y = p.Y; }
        public double X { get; set; }
        public double Y { get; set; }
        public MapPoint ToMapPoint() => new MapPoint(X, Y, null);
    }

    public class SpatialReference
    {
        internal SpatialReference(int wkid, string wkt) { Wkid = wkid; Wkt = wkt ?? ""; }
        public int Wkid { get; }
        public int LatestWkid => Wkid;
        public string Wkt { get; }
        public string Name => Wkid == 4326 ? "GCS_WGS_1984" : Wkid == 3857 ? "WGS_1984_Web_Mercator_Auxiliary_Sphere" : "WKID_" + Wkid.ToString(CultureInfo.InvariantCulture);
        public bool IsGeographic => Wkid == 4326 || Wkid == 4269 || Wkid == 4617 || Wkt.StartsWith("GEOGCS", StringComparison.OrdinalIgnoreCase);
        public bool IsProjected => !IsGeographic && (Wkid != 0 || Wkt.StartsWith("PROJCS", StringComparison.OrdinalIgnoreCase));
        public bool IsUnknown => Wkid == 0 && Wkt.Length == 0;
        public bool IsEqual(SpatialReference other) => other != null && (Wkid != 0 ? Wkid == other.Wkid : Wkt == other.Wkt);
        public static bool AreEqual(SpatialReference a, SpatialReference b, bool compareVerticalCRS = false, bool compareTolerances = false)
            => ReferenceEquals(a, b) || (a != null && a.IsEqual(b));
        public string ToJson() => "{\"wkid\":" + Wkid.ToString(CultureInfo.InvariantCulture) + "}";
        public override string ToString() => Name;
    }

    public static class SpatialReferences
    {
        public static SpatialReference WGS84 { get; } = new SpatialReference(4326, "");
        public static SpatialReference WebMercator { get; } = new SpatialReference(3857, "");
    }

    public class SpatialReferenceBuilder : IDisposable
    {
        public static SpatialReference CreateSpatialReference(int wkid)
            => wkid == 4326 ? SpatialReferences.WGS84 : wkid == 3857 ? SpatialReferences.WebMercator : new SpatialReference(wkid, "");
        public static SpatialReference CreateSpatialReference(string wkt) => new SpatialReference(0, wkt);
        public static SpatialReference CreateSpatialReference(int xyWkid, int verticalWkid) => CreateSpatialReference(xyWkid);
        public void Dispose() { }
    }

    public abstract class Geometry
    {
        protected Geometry(SpatialReference sr) { SpatialReference = sr; }
        public SpatialReference SpatialReference { get; }
        public abstract GeometryType GeometryType { get; }
        public abstract Envelope Extent { get; }
        public abstract bool IsEmpty { get; }
        public abstract int PointCount { get; }
        public virtual bool HasZ => false;
        public virtual bool HasM => false;
        public virtual int Dimension => 0;
        internal abstract Geometry WithSpatialReference(SpatialReference sr);
        public string ToJson() => GeometryJson.Write(this);
        public byte[] ToEsriShape() => EsriShape.Write(this);
        public bool IsEqual(Geometry other) => other != null && ToJson() == other.ToJson();
    }

    public sealed class MapPoint : Geometry
    {
        internal MapPoint(double x, double y, SpatialReference sr, double? z = null, double? m = null) : base(sr)
        { X = x; Y = y; _z = z; _m = m; }
        private readonly double? _z, _m;
        public double X { get; }
        public double Y { get; }
        public double Z => _z ?? 0;
        public double M => _m ?? double.NaN;
        public override bool HasZ => _z.HasValue;
        public override bool HasM => _m.HasValue;
        public Coordinate2D Coordinate2D => new Coordinate2D(X, Y);
        public override GeometryType GeometryType => GeometryType.Point;
        public override Envelope Extent => new Envelope(X, Y, X, Y, SpatialReference);
        public override bool IsEmpty => double.IsNaN(X) || double.IsNaN(Y);
        public override int PointCount => 1;
        internal override Geometry WithSpatialReference(SpatialReference sr) => new MapPoint(X, Y, sr, _z, _m);
        internal MapPoint At(double x, double y) => new MapPoint(x, y, SpatialReference, _z, _m);
        public bool IsEqual(MapPoint other) => other != null && X == other.X && Y == other.Y;
    }

    public sealed class Envelope : Geometry
    {
        internal Envelope(double xmin, double ymin, double xmax, double ymax, SpatialReference sr) : base(sr)
        { XMin = Math.Min(xmin, xmax); YMin = Math.Min(ymin, ymax); XMax = Math.Max(xmin, xmax); YMax = Math.Max(ymin, ymax); }
        public double XMin { get; }
        public double YMin { get; }
        public double XMax { get; }
        public double YMax { get; }
        public double Width => XMax - XMin;
        public double Height => YMax - YMin;
        public double Area => Width * Height;
        public double Length => 2 * (Width + Height);
        public MapPoint Center => new MapPoint((XMin + XMax) / 2, (YMin + YMax) / 2, SpatialReference);
        public Coordinate2D CenterCoordinate => new Coordinate2D((XMin + XMax) / 2, (YMin + YMax) / 2);
        public override GeometryType GeometryType => GeometryType.Envelope;
        public override Envelope Extent => this;
        public override bool IsEmpty => double.IsNaN(XMin);
        public override int PointCount => 5;
        internal override Geometry WithSpatialReference(SpatialReference sr) => new Envelope(XMin, YMin, XMax, YMax, sr);
        public Envelope Union(Envelope other) => other == null ? this : new Envelope(Math.Min(XMin, other.XMin), Math.Min(YMin, other.YMin), Math.Max(XMax, other.XMax), Math.Max(YMax, other.YMax), SpatialReference);
        public Envelope Intersection(Envelope other)
        {
            if (other == null || !Intersects(other)) return null;
            return new Envelope(Math.Max(XMin, other.XMin), Math.Max(YMin, other.YMin), Math.Min(XMax, other.XMax), Math.Min(YMax, other.YMax), SpatialReference);
        }
        public bool Intersects(Envelope other) => other != null && other.XMin <= XMax && other.XMax >= XMin && other.YMin <= YMax && other.YMax >= YMin;
        public bool Contains(MapPoint p) => p.X >= XMin && p.X <= XMax && p.Y >= YMin && p.Y <= YMax;
        public Envelope Expand(double dx, double dy, bool asRatio)
        {
            if (asRatio) { dx = Width * (dx - 1) / 2; dy = Height * (dy - 1) / 2; }
            return new Envelope(XMin - dx, YMin - dy, XMax + dx, YMax + dy, SpatialReference);
        }
    }

    public abstract class Segment
    {
        protected Segment(MapPoint start, MapPoint end) { StartPoint = start; EndPoint = end; }
        public MapPoint StartPoint { get; }
        public MapPoint EndPoint { get; }
        public Coordinate2D StartCoordinate => StartPoint.Coordinate2D;
        public Coordinate2D EndCoordinate => EndPoint.Coordinate2D;
        public abstract SegmentType SegmentType { get; }
        public double Length => Math.Sqrt(Math.Pow(EndPoint.X - StartPoint.X, 2) + Math.Pow(EndPoint.Y - StartPoint.Y, 2));
        public double Angle => Math.Atan2(EndPoint.Y - StartPoint.Y, EndPoint.X - StartPoint.X);
        public SpatialReference SpatialReference => StartPoint.SpatialReference;
    }

    public sealed class LineSegment : Segment
    {
        internal LineSegment(MapPoint start, MapPoint end) : base(start, end) { }
        public override SegmentType SegmentType => SegmentType.Line;
    }

    public class ReadOnlySegmentCollection : IReadOnlyList<Segment>
    {
        private readonly List<Segment> _segments;
        internal ReadOnlySegmentCollection(List<Segment> segments) { _segments = segments; }
        public Segment this[int index] => _segments[index];
        public int Count => _segments.Count;
        public IEnumerator<Segment> GetEnumerator() => _segments.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public IEnumerable<MapPoint> Points => _segments.Count == 0 ? Enumerable.Empty<MapPoint>() : new[] { _segments[0].StartPoint }.Concat(_segments.Select(s => s.EndPoint));
    }

    public class ReadOnlyPartCollection : IReadOnlyList<ReadOnlySegmentCollection>
    {
        private readonly List<ReadOnlySegmentCollection> _parts;
        internal ReadOnlyPartCollection(List<ReadOnlySegmentCollection> parts) { _parts = parts; }
        public ReadOnlySegmentCollection this[int index] => _parts[index];
        public int Count => _parts.Count;
        public IEnumerator<ReadOnlySegmentCollection> GetEnumerator() => _parts.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ReadOnlyPointCollection : IReadOnlyList<MapPoint>
    {
        private readonly List<MapPoint> _points;
        internal ReadOnlyPointCollection(List<MapPoint> points) { _points = points; }
        public MapPoint this[int index] => _points[index];
        public int Count => _points.Count;
        public IEnumerator<MapPoint> GetEnumerator() => _points.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public IReadOnlyList<Coordinate2D> Copy2DCoordinatesToList() => _points.Select(p => p.Coordinate2D).ToList();
    }

    public abstract class Multipart : Geometry
    {
        internal readonly List<List<MapPoint>> PartPoints;
        internal Multipart(IEnumerable<IEnumerable<MapPoint>> parts, SpatialReference sr) : base(sr)
        {
            PartPoints = parts.Select(p => p.ToList()).Where(p => p.Count > 0).ToList();
        }
        public ReadOnlyPartCollection Parts => new ReadOnlyPartCollection(PartPoints.Select(p =>
            new ReadOnlySegmentCollection(Enumerable.Range(0, Math.Max(0, p.Count - 1)).Select(i => (Segment)new LineSegment(p[i], p[i + 1])).ToList())).ToList());
        public ReadOnlyPointCollection Points => new ReadOnlyPointCollection(PartPoints.SelectMany(p => p).ToList());
        public int PartCount => PartPoints.Count;
        public override int PointCount => PartPoints.Sum(p => p.Count);
        public override bool IsEmpty => PartPoints.Count == 0;
        public override bool HasZ => PartPoints.Any(p => p.Any(q => q.HasZ));
        public override bool HasM => PartPoints.Any(p => p.Any(q => q.HasM));
        public double Length => PartPoints.Sum(p => Enumerable.Range(0, Math.Max(0, p.Count - 1)).Sum(i => Planar.Distance(p[i], p[i + 1])));
        public override Envelope Extent
        {
            get
            {
                var pts = PartPoints.SelectMany(p => p).ToList();
                if (pts.Count == 0) return new Envelope(double.NaN, double.NaN, double.NaN, double.NaN, SpatialReference);
                return new Envelope(pts.Min(p => p.X), pts.Min(p => p.Y), pts.Max(p => p.X), pts.Max(p => p.Y), SpatialReference);
            }
        }
    }

    public sealed class Polyline : Multipart
    {
        internal Polyline(IEnumerable<IEnumerable<MapPoint>> parts, SpatialReference sr) : base(parts, sr) { }
        public override GeometryType GeometryType => GeometryType.Polyline;
        public override int Dimension => 1;
        internal override Geometry WithSpatialReference(SpatialReference sr) => new Polyline(PartPoints, sr);
    }

    public sealed class Polygon : Multipart
    {
        internal Polygon(IEnumerable<IEnumerable<MapPoint>> parts, SpatialReference sr) : base(parts.Select(Close), sr) { }
        private static IEnumerable<MapPoint> Close(IEnumerable<MapPoint> ring)
        {
            var r = ring.ToList();
            if (r.Count > 0 && !(r[0].X == r[r.Count - 1].X && r[0].Y == r[r.Count - 1].Y)) r.Add(r[0]);
            return r;
        }
        public override GeometryType GeometryType => GeometryType.Polygon;
        public override int Dimension => 2;
        /// <summary>Signed planar area: clockwise outer rings count positive, counter-clockwise holes negative.</summary>
        public double Area => PartPoints.Sum(Planar.RingArea);
        public int ExteriorRingCount => PartPoints.Count(r => Planar.RingArea(r) > 0);
        public bool IsExteriorRing(int partIndex) => Planar.RingArea(PartPoints[partIndex]) > 0;
        internal override Geometry WithSpatialReference(SpatialReference sr) => new Polygon(PartPoints, sr);
    }

    public sealed class Multipoint : Geometry
    {
        internal readonly List<MapPoint> PointList;
        internal Multipoint(IEnumerable<MapPoint> points, SpatialReference sr) : base(sr) { PointList = points.ToList(); }
        public ReadOnlyPointCollection Points => new ReadOnlyPointCollection(PointList);
        public override GeometryType GeometryType => GeometryType.Multipoint;
        public override Envelope Extent => PointList.Count == 0 ? new Envelope(double.NaN, double.NaN, double.NaN, double.NaN, SpatialReference)
            : new Envelope(PointList.Min(p => p.X), PointList.Min(p => p.Y), PointList.Max(p => p.X), PointList.Max(p => p.Y), SpatialReference);
        public override bool IsEmpty => PointList.Count == 0;
        public override int PointCount => PointList.Count;
        internal override Geometry WithSpatialReference(SpatialReference sr) => new Multipoint(PointList, sr);
    }

    internal static class Planar
    {
        public static double Distance(MapPoint a, MapPoint b) => Math.Sqrt((a.X - b.X) * (a.X - b.X) + (a.Y - b.Y) * (a.Y - b.Y));

        /// <summary>Shoelace area of a ring, positive when clockwise.</summary>
        public static double RingArea(List<MapPoint> r)
        {
            double s = 0;
            for (int i = 0; i + 1 < r.Count; i++) s += r[i].X * r[i + 1].Y - r[i + 1].X * r[i].Y;
            return -s / 2;
        }

        public static double SegmentDistance(MapPoint p, MapPoint a, MapPoint b)
        {
            double dx = b.X - a.X, dy = b.Y - a.Y, l2 = dx * dx + dy * dy;
            double t = l2 == 0 ? 0 : Math.Max(0, Math.Min(1, ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / l2));
            double x = a.X + t * dx - p.X, y = a.Y + t * dy - p.Y;
            return Math.Sqrt(x * x + y * y);
        }
    }

    public class MapPointBuilderEx
    {
        private readonly MapPoint _point;
        /// <summary>A builder holding one point (x, y, optional z, m and id).</summary>
        public MapPointBuilderEx(double x, double y, bool hasZ, double z, bool hasM, double m, bool hasID, int id, SpatialReference sr = null)
        { _point = CreateMapPoint(x, y, hasZ, z, hasM, m, sr); }
        public MapPoint ToGeometry() => _point;
        public static MapPoint CreateMapPoint(double x, double y, SpatialReference sr = null) => new MapPoint(x, y, sr);
        public static MapPoint CreateMapPoint(double x, double y, double z, SpatialReference sr = null) => new MapPoint(x, y, sr, z);
        public static MapPoint CreateMapPoint(double x, double y, bool hasZ, double z, bool hasM, double m, SpatialReference sr = null)
            => new MapPoint(x, y, sr, hasZ ? z : (double?)null, hasM ? m : (double?)null);
        public static MapPoint CreateMapPoint(Coordinate2D c, SpatialReference sr = null) => new MapPoint(c.X, c.Y, sr);
        public static MapPoint CreateMapPoint(MapPoint p, SpatialReference sr = null) => new MapPoint(p.X, p.Y, sr ?? p.SpatialReference, p.HasZ ? p.Z : (double?)null, p.HasM ? p.M : (double?)null);
    }

    public static class LineBuilderEx
    {
        public static LineSegment CreateLineSegment(MapPoint start, MapPoint end, SpatialReference sr = null) => new LineSegment(start, end);
        public static LineSegment CreateLineSegment(Coordinate2D start, Coordinate2D end, SpatialReference sr = null)
            => new LineSegment(new MapPoint(start.X, start.Y, sr), new MapPoint(end.X, end.Y, sr));
    }

    public static class PolylineBuilderEx
    {
        public static Polyline CreatePolyline(IEnumerable<MapPoint> points, SpatialReference sr = null)
        {
            var list = points.ToList();
            return new Polyline(new[] { list }, sr ?? list.FirstOrDefault()?.SpatialReference);
        }
        public static Polyline CreatePolyline(IEnumerable<Coordinate2D> coords, SpatialReference sr = null) => CreatePolyline(coords.Select(c => new MapPoint(c.X, c.Y, sr)), sr);
        public static Polyline CreatePolyline(IEnumerable<Segment> segments, SpatialReference sr = null)
        {
            var s = segments.ToList();
            return CreatePolyline(s.Count == 0 ? new List<MapPoint>() : new[] { s[0].StartPoint }.Concat(s.Select(x => x.EndPoint)).ToList(), sr);
        }
        public static Polyline CreatePolyline(Multipart multipart, SpatialReference sr = null) => new Polyline(multipart.PartPoints, sr ?? multipart.SpatialReference);
        public static Polyline CreatePolyline(IEnumerable<IEnumerable<MapPoint>> parts, SpatialReference sr = null) => new Polyline(parts, sr);
    }

    public static class PolygonBuilderEx
    {
        public static Polygon CreatePolygon(IEnumerable<MapPoint> points, SpatialReference sr = null)
        {
            var list = points.ToList();
            return new Polygon(new[] { list }, sr ?? list.FirstOrDefault()?.SpatialReference);
        }
        public static Polygon CreatePolygon(IEnumerable<Coordinate2D> coords, SpatialReference sr = null) => CreatePolygon(coords.Select(c => new MapPoint(c.X, c.Y, sr)), sr);
        public static Polygon CreatePolygon(IEnumerable<Segment> segments, SpatialReference sr = null)
        {
            var s = segments.ToList();
            return CreatePolygon(s.Count == 0 ? new List<MapPoint>() : new[] { s[0].StartPoint }.Concat(s.Select(x => x.EndPoint)).ToList(), sr);
        }
        public static Polygon CreatePolygon(Multipart multipart, SpatialReference sr = null) => new Polygon(multipart.PartPoints, sr ?? multipart.SpatialReference);
        public static Polygon CreatePolygon(Envelope e, SpatialReference sr = null)
            => CreatePolygon(new[] { new MapPoint(e.XMin, e.YMin, null), new MapPoint(e.XMin, e.YMax, null), new MapPoint(e.XMax, e.YMax, null), new MapPoint(e.XMax, e.YMin, null) }, sr ?? e.SpatialReference);
        public static Polygon CreatePolygon(IEnumerable<IEnumerable<MapPoint>> rings, SpatialReference sr = null) => new Polygon(rings, sr);
    }

    /// <summary>The older builder names, kept by the host for add-ins written against them.</summary>
    public static class PolylineBuilder
    {
        public static Polyline CreatePolyline(IEnumerable<MapPoint> points, SpatialReference sr = null) => PolylineBuilderEx.CreatePolyline(points, sr);
    }

    public static class PolygonBuilder
    {
        public static Polygon CreatePolygon(IEnumerable<MapPoint> points, SpatialReference sr = null) => PolygonBuilderEx.CreatePolygon(points, sr);
    }

    public static class MultipointBuilderEx
    {
        public static Multipoint CreateMultipoint(IEnumerable<MapPoint> points, SpatialReference sr = null) => new Multipoint(points, sr);
    }

    public static class EnvelopeBuilderEx
    {
        public static Envelope CreateEnvelope(double xmin, double ymin, double xmax, double ymax, SpatialReference sr = null) => new Envelope(xmin, ymin, xmax, ymax, sr);
        public static Envelope CreateEnvelope(MapPoint p1, MapPoint p2, SpatialReference sr = null) => new Envelope(p1.X, p1.Y, p2.X, p2.Y, sr ?? p1.SpatialReference);
        public static Envelope CreateEnvelope(Coordinate2D p1, Coordinate2D p2, SpatialReference sr = null) => new Envelope(p1.X, p1.Y, p2.X, p2.Y, sr);
    }

    public enum LabelPointMode { Default }

    [Flags] public enum JsonImportFlags { JsonImportDefaults = 0, JsonImportNonTrusted = 1 }

    /// <summary>Planar geometry operations on the stand-in's geometries.</summary>
    public class GeometryEngine
    {
        public static GeometryEngine Instance { get; } = new GeometryEngine();

        public double Area(Geometry g) => g is Polygon p ? p.Area : g is Envelope e ? e.Area : 0;

        public double Length(Geometry g) => g is Multipart m ? m.Length : g is Envelope e ? e.Length : 0;

        public double Distance(Geometry a, Geometry b)
        {
            var pa = Vertices(a).ToList(); var pb = Vertices(b).ToList();
            if (Contains(a, b) || Contains(b, a)) return 0;
            double d = double.MaxValue;
            foreach (var p in pa) foreach (var s in Segments(b)) d = Math.Min(d, Planar.SegmentDistance(p, s.Item1, s.Item2));
            foreach (var p in pb) foreach (var s in Segments(a)) d = Math.Min(d, Planar.SegmentDistance(p, s.Item1, s.Item2));
            foreach (var p in pa) foreach (var q in pb) d = Math.Min(d, Planar.Distance(p, q));
            return d == double.MaxValue ? 0 : d;
        }

        public Geometry Project(Geometry g, SpatialReference sr)
        {
            if (g == null) return null;
            if (sr == null || g.SpatialReference == null || g.SpatialReference.IsEqual(sr)) return g.WithSpatialReference(sr ?? g.SpatialReference);
            // Between EPSG codes, with GDAL's OSR (x east, y north).
            using (var source = new OSGeo.OSR.SpatialReference(""))
            using (var target = new OSGeo.OSR.SpatialReference(""))
            {
                source.ImportFromEPSG(g.SpatialReference.Wkid);
                target.ImportFromEPSG(sr.Wkid);
                source.SetAxisMappingStrategy(OSGeo.OSR.AxisMappingStrategy.OAMS_TRADITIONAL_GIS_ORDER);
                target.SetAxisMappingStrategy(OSGeo.OSR.AxisMappingStrategy.OAMS_TRADITIONAL_GIS_ORDER);
                using (var transformation = new OSGeo.OSR.CoordinateTransformation(source, target))
                {
                    List<MapPoint> Transform(IEnumerable<MapPoint> points)
                    {
                        var list = points.ToList();
                        double[] x = list.Select(p => p.X).ToArray(), y = list.Select(p => p.Y).ToArray(), z = new double[list.Count];
                        transformation.TransformPoints(list.Count, x, y, z);
                        return Enumerable.Range(0, list.Count).Select(i => new MapPoint(x[i], y[i], sr)).ToList();
                    }
                    switch (g)
                    {
                        case MapPoint p: return Transform(new[] { p })[0];
                        case Polygon pg: return new Polygon(pg.PartPoints.Select(Transform), sr);
                        case Polyline pl: return new Polyline(pl.PartPoints.Select(Transform), sr);
                        case Multipoint mp: return new Multipoint(Transform(mp.PointList), sr);
                        case Envelope e:
                            var corners = Transform(new[] { new MapPoint(e.XMin, e.YMin, null), new MapPoint(e.XMin, e.YMax, null), new MapPoint(e.XMax, e.YMin, null), new MapPoint(e.XMax, e.YMax, null) });
                            return new Envelope(corners.Min(c => c.X), corners.Min(c => c.Y), corners.Max(c => c.X), corners.Max(c => c.Y), sr);
                        default: throw new NotSupportedException("The host stand-in projects points, lines, polygons and envelopes.");
                    }
                }
            }
        }

        public Polygon Buffer(Geometry g, double distance)
        {
            if (g is MapPoint p)
            {
                var ring = Enumerable.Range(0, 73).Select(i => new MapPoint(p.X + distance * Math.Cos(-i * Math.PI / 36), p.Y + distance * Math.Sin(-i * Math.PI / 36), null));
                return PolygonBuilderEx.CreatePolygon(ring, p.SpatialReference);
            }
            var e = g.Extent;
            return PolygonBuilderEx.CreatePolygon(new Envelope(e.XMin - distance, e.YMin - distance, e.XMax + distance, e.YMax + distance, g.SpatialReference));
        }

        public MapPoint Centroid(Geometry g)
        {
            if (g is MapPoint mp) return mp;
            if (g is Polygon poly && poly.Area != 0)
            {
                double cx = 0, cy = 0, a = 0;
                foreach (var r in poly.PartPoints)
                    for (int i = 0; i + 1 < r.Count; i++)
                    {
                        double f = r[i].X * r[i + 1].Y - r[i + 1].X * r[i].Y;
                        a += f; cx += (r[i].X + r[i + 1].X) * f; cy += (r[i].Y + r[i + 1].Y) * f;
                    }
                return new MapPoint(cx / (3 * a), cy / (3 * a), g.SpatialReference);
            }
            var pts = Vertices(g).ToList();
            return pts.Count == 0 ? null : new MapPoint(pts.Average(x => x.X), pts.Average(x => x.Y), g.SpatialReference);
        }

        /// <summary>A point inside the geometry: the centroid when it falls inside, else the middle of the widest inner span.</summary>
        public MapPoint LabelPoint(Geometry g)
        {
            var c = Centroid(g);
            if (!(g is Polygon poly) || c == null || Contains(poly, c)) return c;
            double y = c.Y, best = -1, bx = c.X;
            var xs = new List<double>();
            foreach (var r in poly.PartPoints)
                for (int i = 0; i + 1 < r.Count; i++)
                {
                    var a = r[i]; var b = r[i + 1];
                    if ((a.Y <= y) != (b.Y <= y)) xs.Add(a.X + (y - a.Y) * (b.X - a.X) / (b.Y - a.Y));
                }
            xs.Sort();
            for (int i = 0; i + 1 < xs.Count; i += 2) if (xs[i + 1] - xs[i] > best) { best = xs[i + 1] - xs[i]; bx = (xs[i] + xs[i + 1]) / 2; }
            return new MapPoint(bx, y, g.SpatialReference);
        }

        public Geometry Union(Geometry a, Geometry b)
        {
            if (a == null) return b;
            if (b == null) return a;
            if (a is Polygon pa && b is Polygon pb) return new Polygon(pa.PartPoints.Concat(pb.PartPoints), a.SpatialReference);
            if (a is Multipart ma && b is Multipart mb) return new Polyline(ma.PartPoints.Concat(mb.PartPoints), a.SpatialReference);
            return new Multipoint(Vertices(a).Concat(Vertices(b)), a.SpatialReference);
        }

        public Geometry Union(IEnumerable<Geometry> geometries) => geometries.Aggregate((Geometry)null, Union);

        public bool Contains(Geometry container, Geometry contained)
        {
            if (container is Envelope e) return Vertices(contained).All(e.Contains);
            if (!(container is Polygon poly)) return false;
            return Vertices(contained).All(p => PointInPolygon(poly, p));
        }

        public bool Within(Geometry inner, Geometry outer) => Contains(outer, inner);

        /// <summary>A geometry from its JSON ("x"/"y", "points", "paths" or "rings", and "spatialReference" with its "wkid").</summary>
        public Geometry ImportFromJSON(JsonImportFlags flags, string json)
        {
            var o = Newtonsoft.Json.Linq.JObject.Parse(json);
            var wkid = (int?)o["spatialReference"]?["latestWkid"] ?? (int?)o["spatialReference"]?["wkid"];
            var sr = wkid.HasValue ? SpatialReferenceBuilder.CreateSpatialReference(wkid.Value) : null;
            IEnumerable<MapPoint> Points(Newtonsoft.Json.Linq.JToken path) => path.Select(p => new MapPoint((double)p[0], (double)p[1], sr));
            if (o["x"] != null) return new MapPoint((double)o["x"], (double)o["y"], sr);
            if (o["points"] != null) return new Multipoint(Points(o["points"]), sr);
            if (o["paths"] != null) return new Polyline(o["paths"].Select(Points), sr);
            if (o["rings"] != null) return new Polygon(o["rings"].Select(Points), sr);
            throw new ArgumentException("No geometry in this JSON.");
        }

        /// <summary>The common part of two polygons (NetTopologySuite's overlay); empty when they only touch.</summary>
        public Geometry Intersection(Geometry a, Geometry b) => Nts.ToPolygon(Nts.Of(a).Intersection(Nts.Of(b)), a.SpatialReference);

        /// <summary>Polygons overlap when their common part has an area.</summary>
        public bool Overlaps(Geometry a, Geometry b) => a.Extent.Intersects(b.Extent) && Nts.Of(a).Intersection(Nts.Of(b)).Area > 0;

        public bool Intersects(Geometry a, Geometry b)
        {
            if (!a.Extent.Intersects(b.Extent)) return false;
            return Distance(a, b) == 0;
        }

        public bool Disjoint(Geometry a, Geometry b) => !Intersects(a, b);

        public bool Equals(Geometry a, Geometry b) => a != null && a.IsEqual(b);

        public Geometry SimplifyAsFeature(Geometry g, bool forceSimplify = false) => g;

        public Geometry Move(Geometry g, double dx, double dy)
        {
            switch (g)
            {
                case MapPoint p: return p.At(p.X + dx, p.Y + dy);
                case Polygon pg: return new Polygon(pg.PartPoints.Select(r => r.Select(p => p.At(p.X + dx, p.Y + dy))), g.SpatialReference);
                case Polyline pl: return new Polyline(pl.PartPoints.Select(r => r.Select(p => p.At(p.X + dx, p.Y + dy))), g.SpatialReference);
                case Envelope en: return new Envelope(en.XMin + dx, en.YMin + dy, en.XMax + dx, en.YMax + dy, g.SpatialReference);
                default: return g;
            }
        }

        private static bool PointInPolygon(Polygon poly, MapPoint p)
        {
            bool inside = false;
            foreach (var r in poly.PartPoints)
                for (int i = 0, j = r.Count - 1; i < r.Count; j = i++)
                    if ((r[i].Y > p.Y) != (r[j].Y > p.Y) && p.X < (r[j].X - r[i].X) * (p.Y - r[i].Y) / (r[j].Y - r[i].Y) + r[i].X) inside = !inside;
            return inside;
        }

        internal static IEnumerable<MapPoint> Vertices(Geometry g)
        {
            switch (g)
            {
                case MapPoint p: return new[] { p };
                case Multipart m: return m.PartPoints.SelectMany(x => x);
                case Multipoint mp: return mp.PointList;
                case Envelope e: return new[] { new MapPoint(e.XMin, e.YMin, null), new MapPoint(e.XMax, e.YMax, null) };
                default: return Enumerable.Empty<MapPoint>();
            }
        }

        private static IEnumerable<Tuple<MapPoint, MapPoint>> Segments(Geometry g)
        {
            if (g is Multipart m)
                foreach (var r in m.PartPoints)
                    for (int i = 0; i + 1 < r.Count; i++) yield return Tuple.Create(r[i], r[i + 1]);
        }
    }

    /// <summary>Polygons to and from NetTopologySuite: clockwise rings are outer rings, the others holes.</summary>
    internal static class Nts
    {
        private static readonly NetTopologySuite.Geometries.GeometryFactory Factory = new NetTopologySuite.Geometries.GeometryFactory();

        private static NetTopologySuite.Geometries.Coordinate[] Ring(IEnumerable<MapPoint> ring)
            => ring.Select(p => new NetTopologySuite.Geometries.Coordinate(p.X, p.Y)).ToArray();

        public static NetTopologySuite.Geometries.Geometry Of(Geometry g)
        {
            if (!(g is Polygon polygon)) throw new NotSupportedException("The host stand-in overlays polygons only.");
            NetTopologySuite.Geometries.Geometry outer = Factory.CreatePolygon();
            foreach (var ring in polygon.PartPoints.Where(r => Planar.RingArea(r) > 0)) outer = outer.Union(Factory.CreatePolygon(Ring(ring)));
            foreach (var hole in polygon.PartPoints.Where(r => Planar.RingArea(r) < 0)) outer = outer.Difference(Factory.CreatePolygon(Ring(hole)));
            return outer;
        }

        public static Polygon ToPolygon(NetTopologySuite.Geometries.Geometry g, SpatialReference sr)
        {
            var rings = new List<IEnumerable<MapPoint>>();
            for (int i = 0; i < g.NumGeometries; i++)
            {
                if (!(g.GetGeometryN(i) is NetTopologySuite.Geometries.Polygon p) || p.IsEmpty) continue;
                rings.Add(Oriented(p.Shell, true, sr));
                rings.AddRange(p.Holes.Select(h => Oriented(h, false, sr)));
            }
            return new Polygon(rings, sr);
        }

        private static IEnumerable<MapPoint> Oriented(NetTopologySuite.Geometries.LineString ring, bool clockwise, SpatialReference sr)
        {
            var points = ring.Coordinates.Select(c => new MapPoint(c.X, c.Y, sr)).ToList();
            if (Planar.RingArea(points) > 0 != clockwise) points.Reverse();
            return points;
        }
    }

    internal static class GeometryJson
    {
        private static string N(double v) => v.ToString("R", CultureInfo.InvariantCulture);
        private static string Sr(Geometry g) => g.SpatialReference == null ? "" : ",\"spatialReference\":" + g.SpatialReference.ToJson();
        private static string Path(IEnumerable<MapPoint> pts) => "[" + string.Join(",", pts.Select(p => "[" + N(p.X) + "," + N(p.Y) + "]")) + "]";
        public static string Write(Geometry g)
        {
            switch (g)
            {
                case MapPoint p: return "{\"x\":" + N(p.X) + ",\"y\":" + N(p.Y) + Sr(g) + "}";
                case Polygon pg: return "{\"rings\":[" + string.Join(",", pg.PartPoints.Select(Path)) + "]" + Sr(g) + "}";
                case Polyline pl: return "{\"paths\":[" + string.Join(",", pl.PartPoints.Select(Path)) + "]" + Sr(g) + "}";
                case Multipoint mp: return "{\"points\":" + Path(mp.PointList) + Sr(g) + "}";
                case Envelope e: return "{\"xmin\":" + N(e.XMin) + ",\"ymin\":" + N(e.YMin) + ",\"xmax\":" + N(e.XMax) + ",\"ymax\":" + N(e.YMax) + Sr(g) + "}";
                default: return "{}";
            }
        }
    }

    /// <summary>Writes the published shapefile-record geometry layout (point, multipoint, polyline, polygon).</summary>
    internal static class EsriShape
    {
        public static byte[] Write(Geometry g)
        {
            var ms = new System.IO.MemoryStream();
            var w = new System.IO.BinaryWriter(ms);
            switch (g)
            {
                case MapPoint p: w.Write(1); w.Write(p.X); w.Write(p.Y); break;
                case Multipoint mp:
                    w.Write(8); Box(w, mp.Extent); w.Write(mp.PointList.Count);
                    foreach (var p in mp.PointList) { w.Write(p.X); w.Write(p.Y); }
                    break;
                case Multipart m:
                    w.Write(m is Polygon ? 5 : 3); Box(w, m.Extent); w.Write(m.PartPoints.Count); w.Write(m.PointCount);
                    int start = 0;
                    foreach (var part in m.PartPoints) { w.Write(start); start += part.Count; }
                    foreach (var p in m.PartPoints.SelectMany(x => x)) { w.Write(p.X); w.Write(p.Y); }
                    break;
                default: w.Write(0); break;
            }
            return ms.ToArray();
        }
        private static void Box(System.IO.BinaryWriter w, Envelope e) { w.Write(e.XMin); w.Write(e.YMin); w.Write(e.XMax); w.Write(e.YMax); }
    }
}

namespace ArcGIS.Core.Geometry.Exceptions
{
    public class GeometryObjectException : Exception
    {
        public GeometryObjectException(string message) : base(message) { }
    }

    public class GeometryException : Exception
    {
        public GeometryException(string message) : base(message) { }
    }
}
