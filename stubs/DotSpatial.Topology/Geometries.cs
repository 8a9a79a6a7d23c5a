// Stand-in for DotSpatial.Topology: coordinates and the point, line, ring, polygon and multi-part geometries
// that 004's shapefile exporter builds. Each holds the matching NetTopologySuite geometry, which the
// DotSpatial.Data stand-in writes.
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Nts = NetTopologySuite.Geometries;

[assembly: InternalsVisibleTo("DotSpatial.Data")]

namespace DotSpatial.Topology
{
    /// <summary>A geometry that can be stored as a shape.</summary>
    public interface IBasicGeometry
    {
    }

    public interface ILinearRing : IBasicGeometry
    {
    }

    /// <summary>A planar x, y coordinate.</summary>
    public class Coordinate
    {
        public Coordinate(double x, double y)
        {
            X = x;
            Y = y;
        }

        public double X { get; set; }

        public double Y { get; set; }

        internal Nts.Coordinate ToNts() => new Nts.Coordinate(X, Y);
    }

    /// <summary>Base of the stand-in geometries: the NetTopologySuite geometry it stands for.</summary>
    public abstract class Geometry : IBasicGeometry
    {
        internal static readonly Nts.GeometryFactory Factory = new Nts.GeometryFactory();

        internal Nts.Geometry Nts { get; }

        protected Geometry(Nts.Geometry nts) => Nts = nts;

        internal static Nts.Coordinate[] ToNts(IEnumerable<Coordinate> coordinates) => coordinates.Select(c => c.ToNts()).ToArray();
    }

    public class Point : Geometry
    {
        public Point(double x, double y) : base(Factory.CreatePoint(new Nts.Coordinate(x, y)))
        {
        }
    }

    public class MultiPoint : Geometry
    {
        public MultiPoint(IEnumerable<Coordinate> coordinates) : base(Factory.CreateMultiPointFromCoords(ToNts(coordinates)))
        {
        }
    }

    public class LineString : Geometry
    {
        public LineString(IEnumerable<Coordinate> coordinates) : base(Factory.CreateLineString(ToNts(coordinates)))
        {
        }

        internal LineString(Nts.Geometry nts) : base(nts)
        {
        }
    }

    public class MultiLineString : Geometry
    {
        public MultiLineString(IEnumerable<LineString> lines)
            : base(Factory.CreateMultiLineString(lines.Select(l => (Nts.LineString)l.Nts).ToArray()))
        {
        }
    }

    /// <summary>A closed ring; the first coordinate is repeated at the end when the caller left it open.</summary>
    public class LinearRing : LineString, ILinearRing
    {
        public LinearRing(IEnumerable<Coordinate> coordinates) : base(Factory.CreateLinearRing(Close(ToNts(coordinates))))
        {
        }

        internal static Nts.Coordinate[] Close(Nts.Coordinate[] coordinates)
        {
            if (coordinates.Length == 0 || coordinates[0].Equals2D(coordinates[coordinates.Length - 1])) return coordinates;
            return coordinates.Concat(new[] { coordinates[0].Copy() }).ToArray();
        }
    }

    public class Polygon : Geometry
    {
        public Polygon(ILinearRing shell, ILinearRing[] holes)
            : base(Factory.CreatePolygon((Nts.LinearRing)((LinearRing)shell).Nts,
                holes.Select(h => (Nts.LinearRing)((LinearRing)h).Nts).ToArray()))
        {
        }

        public Polygon(IEnumerable<Coordinate> shell) : base(Factory.CreatePolygon(LinearRing.Close(ToNts(shell))))
        {
        }
    }

    public class MultiPolygon : Geometry
    {
        public MultiPolygon(Polygon[] polygons) : base(Factory.CreateMultiPolygon(polygons.Select(p => (Nts.Polygon)p.Nts).ToArray()))
        {
        }
    }
}
