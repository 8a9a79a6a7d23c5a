/*
 * Round-trips geometries through the ESRI shape exporter and importer taken from the local
 * operator factory. Each test exports a geometry, sometimes checks fields in the raw bytes, then
 * passes the bytes back to the importer with a requested geometry type. The last test confirms
 * that truncated, mistyped or mismatched bytes raise GeometryException.
 */
using System;
using Xunit;

namespace aldeVio.Tests
{
    public class ShapeTests
    {
        /// <summary>
        /// Looked up from the factory on every access rather than cached, and cast to the concrete
        /// exporter so Execute returns a ByteBuffer.
        /// </summary>
        static OperatorExportToESRIShape Exporter
        {
            get { return (OperatorExportToESRIShape)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.ExportToESRIShape); }
        }

        static OperatorImportFromESRIShape Importer
        {
            get { return (OperatorImportFromESRIShape)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.ImportFromESRIShape); }
        }

        [Fact]
        public void PolygonRoundTripsWithExplicitlyClosedRings()
        {
            Polygon polygon = new Polygon();
            polygon.AddEnvelope(new Envelope(0, 0, 10, 10), false);
            polygon.AddEnvelope(new Envelope(2, 2, 4, 4), true);
            ByteBuffer shape = Exporter.Execute(0, polygon, null);

            // In the shapefile format, type 5 is a polygon. Offset 40 follows the 4-byte type, the
            // 32-byte bounding box and the 4-byte part count, so it holds the point count. A count
            // of 10 shows that each four-corner ring was written with its first point repeated to
            // close it.
            Assert.Equal(5, BitConverter.ToInt32(shape.ToArray(), 0));
            Assert.Equal(10, BitConverter.ToInt32(shape.ToArray(), 40));

            Polygon back = (Polygon)Importer.Execute(0, Geometry.GeometryType.Polygon, shape, null);
            // The importer drops the closing duplicates again, so two rings give 8 points, and the
            // second ring is the hole starting at x = 2.
            Assert.Equal(2, back.GetPathCount());
            Assert.Equal(8, back.GetPointCount());
            Assert.Equal(polygon.CalculateArea2D(), back.CalculateArea2D(), 9);
            Assert.Equal(2, back.GetXY(back.GetPathStart(1)).x);
        }

        [Fact]
        public void PolylineWithZRoundTrips()
        {
            Polyline line = new Polyline();
            line.StartPath(new Point(0, 0, 1));
            line.LineTo(new Point(3, 4, 2));
            line.StartPath(new Point(10, 10, 3));
            line.LineTo(new Point(10, 20, 4));
            ByteBuffer shape = Exporter.Execute(0, line, null);
            // Type 13 is the Z-enabled polyline, which the exporter chooses because the points
            // carry z values.
            Assert.Equal(13, BitConverter.ToInt32(shape.ToArray(), 0));

            // Unknown lets the importer take the type from the shape header. The length is 5 for
            // the 3-4-5 segment plus 10 for the vertical one, and point 3 is the second path's end
            // with z = 4.
            Polyline back = (Polyline)Importer.Execute(0, Geometry.GeometryType.Unknown, shape, null);
            Assert.Equal(2, back.GetPathCount());
            Assert.Equal(15, back.CalculateLength2D(), 9);
            Assert.Equal(4, back.GetPoint(3).GetZ());
        }

        [Fact]
        public void MultiPointRoundTrips()
        {
            MultiPoint points = new MultiPoint();
            points.Add(1, 2);
            points.Add(-3, 4.5);
            MultiPoint back = (MultiPoint)Importer.Execute(0, Geometry.GeometryType.Multipoint, Exporter.Execute(0, points, null), null);
            Assert.Equal(points.GetCoordinates2D(), back.GetCoordinates2D());
        }

        [Fact]
        public void MalformedShapeBytesThrowGeometryException()
        {
            Polygon polygon = new Polygon();
            polygon.AddEnvelope(new Envelope(0, 0, 10, 10), false);
            byte[] bytes = Exporter.Execute(0, polygon, null).ToArray();

            byte[] truncated = new byte[bytes.Length - 20];
            Array.Copy(bytes, truncated, truncated.Length);
            // Dropping the last 20 bytes leaves fewer coordinates than the header's point count
            // promises.
            Assert.Throws<GeometryException>(() => Importer.Execute(0, Geometry.GeometryType.Polygon, new ByteBuffer(truncated), null));

            byte[] unknownType = (byte[])bytes.Clone();
            unknownType[0] = 77;
            // The first byte of the type field is overwritten so it no longer matches any accepted
            // shape type.
            Assert.Throws<GeometryException>(() => Importer.Execute(0, Geometry.GeometryType.Polygon, new ByteBuffer(unknownType), null));

            // Valid polygon bytes requested as a Polyline are rejected rather than converted.
            Assert.Throws<GeometryException>(() => Importer.Execute(0, Geometry.GeometryType.Polyline, new ByteBuffer(bytes), null));
        }
    }
}
