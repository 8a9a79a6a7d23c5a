// Stand-in for ESRI.ArcGIS.Client.Geometry (WPF map API): the geometry classes, with their
// extents computed from their points.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace ESRI.ArcGIS.Client.Geometry
{
    public class SpatialReference
    {
        public SpatialReference()
        {
        }

        public SpatialReference(int wkid)
        {
            WKID = wkid;
        }

        public SpatialReference(string wkt)
        {
            WKT = wkt;
        }

        public int WKID { get; set; }

        /// <summary>
        /// The width of the world in the units of a spatial reference: 360 degrees, else the Web
        /// Mercator span in metres (added for 013's map).
        /// </summary>
        public static double WorldWidth(SpatialReference spatialReference)
        {
            var geographic = spatialReference != null
                             && (spatialReference.WKID == 4326
                                 || (spatialReference.WKT != null && spatialReference.WKT.TrimStart().StartsWith("GEOGCS", StringComparison.OrdinalIgnoreCase)));
            return geographic ? 360.0 : 2 * 20037508.342789244;
        }

        public string WKT { get; set; }

        /// <summary>
        /// Web Mercator has two well-known ids; they are the same reference.
        /// </summary>
        public bool Equals(SpatialReference other)
        {
            if (other == null)
            {
                return false;
            }
            if (WKID != 0 || other.WKID != 0)
            {
                return Normalize(WKID) == Normalize(other.WKID);
            }
            return string.Equals(WKT, other.WKT, StringComparison.Ordinal);
        }

        internal static int Normalize(int wkid)
        {
            return wkid == 3857 || wkid == 102113 ? 102100 : wkid;
        }
    }

    public abstract class Geometry
    {
        public SpatialReference SpatialReference { get; set; }

        public abstract Envelope Extent { get; }

        public abstract Geometry Clone();

        // Static helpers the WPF map API offers with the geometries (added for 013's map).
        private const double WebMercatorHalfWorld = 20037508.342789244;
        private const double MetersPerDegree = 111319.49079327358;
        private const double InchesPerMeter = 39.37007874015748;

        /// <summary>A copy of the geometry, or null for null.</summary>
        public static Geometry Clone(Geometry geometry)
        {
            return geometry == null ? null : geometry.Clone();
        }

        /// <summary>
        /// The map scale at a resolution (map units per pixel) on a display of the given dots per
        /// inch: degrees count as their length on the equator, other units as metres.
        /// </summary>
        public static double GetScale(double resolution, SpatialReference spatialReference, double dpi)
        {
            return resolution * (IsGeographic(spatialReference) ? MetersPerDegree : 1.0) * InchesPerMeter * dpi;
        }

        /// <summary>
        /// A point moved back into the world's one turn around the central meridian (longitude
        /// -180..180, or the Web Mercator span); other geometries are copied unchanged.
        /// </summary>
        public static Geometry NormalizeCentralMeridian(Geometry geometry)
        {
            // In this stub only a point is folded back into the world range, and a polyline,
            // polygon or envelope comes back as an unchanged copy; the library's method also
            // normalizes those other geometry types.
            var point = geometry as MapPoint;
            if (point == null)
            {
                return Clone(geometry);
            }

            var half = IsGeographic(point.SpatialReference) ? 180.0 : WebMercatorHalfWorld;
            var x = point.X;
            if (x < -half || x > half)
            {
                x = ((x + half) % (2 * half) + 2 * half) % (2 * half) - half;
            }
            return new MapPoint(x, point.Y, point.SpatialReference);
        }

        private static bool IsGeographic(SpatialReference spatialReference)
        {
            return spatialReference != null
                   && (spatialReference.WKID == 4326
                       || (spatialReference.WKT != null && spatialReference.WKT.TrimStart().StartsWith("GEOGCS", StringComparison.OrdinalIgnoreCase)));
        }

        internal static Envelope ExtentOf(IEnumerable<MapPoint> points, SpatialReference spatialReference)
        {
            Envelope extent = null;
            foreach (var point in points.Where(p => p != null))
            {
                extent = extent == null
                    ? new Envelope(point.X, point.Y, point.X, point.Y)
                    : extent.Union(new Envelope(point.X, point.Y, point.X, point.Y));
            }
            if (extent != null)
            {
                extent.SpatialReference = spatialReference;
            }
            return extent;
        }
    }

    public class MapPoint : Geometry
    {
        public MapPoint()
        {
        }

        public MapPoint(double x, double y)
        {
            X = x;
            Y = y;
        }

        public MapPoint(double x, double y, SpatialReference spatialReference)
            : this(x, y)
        {
            SpatialReference = spatialReference;
        }

        public double X { get; set; }

        public double Y { get; set; }

        public override Envelope Extent
        {
            get { return new Envelope(X, Y, X, Y) { SpatialReference = SpatialReference }; }
        }

        public override Geometry Clone()
        {
            return new MapPoint(X, Y, SpatialReference);
        }

        public override string ToString()
        {
            return string.Format(System.Globalization.CultureInfo.InvariantCulture, "MapPoint[X={0}, Y={1}]", X, Y);
        }
    }

    public class PointCollection : ObservableCollection<MapPoint>
    {
        public PointCollection()
        {
        }

        public PointCollection(IEnumerable<MapPoint> points)
            : base(points)
        {
        }
    }

    public class Envelope : Geometry
    {
        public Envelope()
        {
        }

        /// <summary>
        /// The corners may be given in any order.
        /// </summary>
        public Envelope(double x1, double y1, double x2, double y2)
        {
            XMin = Math.Min(x1, x2);
            YMin = Math.Min(y1, y2);
            XMax = Math.Max(x1, x2);
            YMax = Math.Max(y1, y2);
        }

        public Envelope(MapPoint point1, MapPoint point2)
            : this(point1.X, point1.Y, point2.X, point2.Y)
        {
            SpatialReference = point1.SpatialReference ?? point2.SpatialReference;
        }

        public double XMin { get; set; }

        public double YMin { get; set; }

        public double XMax { get; set; }

        public double YMax { get; set; }

        public double Width
        {
            get { return XMax - XMin; }
        }

        public double Height
        {
            get { return YMax - YMin; }
        }

        public MapPoint GetCenter()
        {
            return new MapPoint((XMin + XMax) / 2, (YMin + YMax) / 2, SpatialReference);
        }

        public Envelope Union(Envelope other)
        {
            if (other == null)
            {
                return (Envelope)Clone();
            }
            return new Envelope(Math.Min(XMin, other.XMin), Math.Min(YMin, other.YMin), Math.Max(XMax, other.XMax), Math.Max(YMax, other.YMax))
            {
                SpatialReference = SpatialReference
            };
        }

        public bool Intersects(Envelope other)
        {
            return other != null && other.XMin <= XMax && other.XMax >= XMin && other.YMin <= YMax && other.YMax >= YMin;
        }

        public Envelope Expand(double factor)
        {
            var center = GetCenter();
            var halfWidth = Width * factor / 2;
            var halfHeight = Height * factor / 2;
            return new Envelope(center.X - halfWidth, center.Y - halfHeight, center.X + halfWidth, center.Y + halfHeight) { SpatialReference = SpatialReference };
        }

        public override Envelope Extent
        {
            get { return (Envelope)Clone(); }
        }

        public override Geometry Clone()
        {
            return new Envelope(XMin, YMin, XMax, YMax) { SpatialReference = SpatialReference };
        }
    }

    public class Polyline : Geometry
    {
        public Polyline()
        {
            Paths = new ObservableCollection<PointCollection>();
        }

        public ObservableCollection<PointCollection> Paths { get; set; }

        public override Envelope Extent
        {
            get { return ExtentOf(Paths.SelectMany(p => p), SpatialReference); }
        }

        public override Geometry Clone()
        {
            var clone = new Polyline { SpatialReference = SpatialReference };
            foreach (var path in Paths)
            {
                clone.Paths.Add(new PointCollection(path.Select(p => (MapPoint)p.Clone())));
            }
            return clone;
        }
    }

    public class Polygon : Geometry
    {
        public Polygon()
        {
            Rings = new ObservableCollection<PointCollection>();
        }

        public ObservableCollection<PointCollection> Rings { get; set; }

        public override Envelope Extent
        {
            get { return ExtentOf(Rings.SelectMany(p => p), SpatialReference); }
        }

        public override Geometry Clone()
        {
            var clone = new Polygon { SpatialReference = SpatialReference };
            foreach (var ring in Rings)
            {
                clone.Rings.Add(new PointCollection(ring.Select(p => (MapPoint)p.Clone())));
            }
            return clone;
        }
    }
}
