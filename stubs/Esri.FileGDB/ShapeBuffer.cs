// Stand-in for the FileGDB API's .NET wrapper (namespace Esri.FileGDB): shape buffers, the geometry of a row as
// point coordinates and part offsets, handed to GDAL as ESRI JSON when the row is written.
using System;
using System.Globalization;
using System.Linq;
using System.Text;

namespace Esri.FileGDB
{
    public enum ShapeType
    {
        Null = 0,
        Point = 1,
        Polyline = 3,
        Polygon = 5,
        Multipoint = 8,
        PointZ = 11,
        PolylineZ = 13,
        PolygonZ = 15,
        MultipointZ = 18
    }

    public struct Point
    {
        public double x;
        public double y;
    }

    public abstract class ShapeBuffer
    {
        internal ShapeType ShapeType { get; set; }

        internal abstract string ToEsriJson();

        protected static string Json(Point p) =>
            "[" + p.x.ToString("R", CultureInfo.InvariantCulture) + "," + p.y.ToString("R", CultureInfo.InvariantCulture) + "]";
    }

    public class PointShapeBuffer : ShapeBuffer
    {
        public Point point { get; set; }

        public void Setup(ShapeType shapeType)
        {
            ShapeType = shapeType;
            point = new Point();
        }

        internal override string ToEsriJson() =>
            "{\"x\":" + point.x.ToString("R", CultureInfo.InvariantCulture) + ",\"y\":" + point.y.ToString("R", CultureInfo.InvariantCulture) + "}";
    }

    /// <summary>Points hands out the buffer's own array.</summary>
    public class MultiPointShapeBuffer : ShapeBuffer
    {
        public Point[] Points { get; set; } = new Point[0];

        internal double[] Extent { get; private set; }

        public void Setup(ShapeType shapeType, int numPoints)
        {
            ShapeType = shapeType;
            Points = new Point[numPoints];
        }

        public void CalculateExtent() => Extent = ExtentOf(Points);

        internal static double[] ExtentOf(Point[] points) => points.Length == 0 ? null :
            new[] { points.Min(p => p.x), points.Min(p => p.y), points.Max(p => p.x), points.Max(p => p.y) };

        internal override string ToEsriJson() => "{\"points\":[" + string.Join(",", Points.Select(Json)) + "]}";
    }

    /// <summary>A polyline's paths or a polygon's rings: Parts holds the index in Points where each part starts; both hand out the buffer's own arrays.</summary>
    public class MultiPartShapeBuffer : ShapeBuffer
    {
        public Point[] Points { get; set; } = new Point[0];

        public int[] Parts { get; set; } = new int[0];

        internal double[] Extent { get; private set; }

        public void Setup(ShapeType shapeType, int numParts, int numPoints)
        {
            ShapeType = shapeType;
            Parts = new int[numParts];
            Points = new Point[numPoints];
        }

        public void CalculateExtent() => Extent = MultiPointShapeBuffer.ExtentOf(Points);

        internal override string ToEsriJson()
        {
            var json = new StringBuilder(ShapeType == ShapeType.Polygon || ShapeType == ShapeType.PolygonZ ? "{\"rings\":[" : "{\"paths\":[");
            for (int part = 0; part < Parts.Length; part++)
            {
                int end = part + 1 < Parts.Length ? Parts[part + 1] : Points.Length;
                if (part > 0) json.Append(',');
                json.Append('[').Append(string.Join(",", Points.Skip(Parts[part]).Take(end - Parts[part]).Select(Json))).Append(']');
            }
            return json.Append("]}").ToString();
        }
    }
}
