/*
 * Checks JSON geometry import through the factory's importer: a polygon with Z values, a point
 * with a spatial reference, a polyline with two paths, and rejection of truncated text.
 */
using Xunit;

namespace aldeVio.Tests
{
    public class JsonTests
    {
        static OperatorImportFromJSON Importer
        {
            get { return (OperatorImportFromJSON)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.ImportFromJson); }
        }

        [Fact]
        public void PolygonWithZImports()
        {
            // The ring is a 10 by 10 square, so its 2D area is 100 whatever the Z values are;
            // vertex 2 is (10, 10, 6).
            MapGeometry map = Importer.Execute(0, Geometry.GeometryType.Unknown, "{\"hasZ\":true,\"rings\":[[[0,0,5],[0,10,5],[10,10,6],[10,0,6],[0,0,5]]]}", null);
            Polygon polygon = (Polygon)map.GetGeometry();
            Assert.Equal(100, polygon.CalculateArea2D(), 9);
            Assert.True(polygon.HasAttribute(VertexDescription.Semantics.Z));
            Assert.Equal(6, polygon.GetPoint(2).GetZ());
        }

        [Fact]
        public void PointAndPathsImport()
        {
            MapGeometry map = Importer.Execute(0, Geometry.GeometryType.Point, "{\"x\":1.5,\"y\":-2,\"spatialReference\":{\"wkid\":102100}}", null);
            Assert.Equal(102100, map.GetSpatialReference().GetID());
            // Wkid 102100 keeps its own ID, while its latest ID is 3857.
            Assert.Equal(3857, map.GetSpatialReference().GetLatestID());
            Point p = (Point)map.GetGeometry();
            Assert.Equal(1.5, p.GetX());
            Assert.Equal(-2, p.GetY());

            Polyline line = (Polyline)Importer.Execute(0, Geometry.GeometryType.Polyline, "{ \"paths\" : [ [ [0,0], [3,4] ], [ [10,0], [10,1] ] ] }", null).GetGeometry();
            Assert.Equal(2, line.GetPathCount());
            // The paths are 5 long for (0,0)-(3,4) and 1 long for (10,0)-(10,1), giving 6.
            Assert.Equal(6, line.CalculateLength2D(), 9);
        }

        [Fact]
        public void UnbalancedJsonIsRejected()
        {
            // The outer brace is never closed.
            Assert.Throws<GeometryException>(() => Importer.Execute(0, Geometry.GeometryType.Polygon, "{\"rings\":[[[0,0],[0,1],[1,1]]]", null));
        }
    }
}
