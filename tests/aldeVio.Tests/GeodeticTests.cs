using System;
using Xunit;

namespace aldeVio.Tests
{
    /// <summary>
    /// Geodetic measures on WGS 84 (4326) against published values: one degree of longitude on
    /// the equator is 111319.49 m, one degree of latitude from the equator 110574.39 m. The
    /// 10-degree box north-east of (0, 0) with geodesic edges has a perimeter of 4421256.13 m and
    /// an area of 1227877191610 m² (GeographicLib's geodesic polygon); its geodesic top edge
    /// bulges north, so the area exceeds that between the parallels by a quarter percent.
    /// </summary>
    public class GeodeticTests
    {
        static Polygon Box()
        {
            Polygon p = new Polygon();
            p.AddEnvelope(new Envelope(0, 0, 10, 10), false);
            return p;
        }

        [Fact]
        public void LengthOfEquatorDegreeAndBoxPerimeter()
        {
            Polyline line = new Polyline();
            line.StartPath(0, 0);
            line.LineTo(1, 0);
            SpatialReference wgs84 = SpatialReference.Create(4326);
            OperatorGeodeticLength op = (OperatorGeodeticLength)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.GeodeticLength);
            Assert.Equal(111319.49, op.Execute(line, wgs84, GeodeticCurve.Type.TYPE_GEODESIC, null), 1);
            Assert.Equal(4421256.13, op.Execute(Box(), wgs84, GeodeticCurve.Type.TYPE_GEODESIC, null), 1);
        }

        [Fact]
        public void AreaOfBoxWithGeodesicEdges()
        {
            OperatorGeodeticArea op = (OperatorGeodeticArea)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.GeodeticArea);
            double area = op.Execute(Box(), SpatialReference.Create(4326), GeodeticCurve.Type.TYPE_GEODESIC, null);
            Assert.InRange(area, 1227877191610 * (1 - 1e-7), 1227877191610 * (1 + 1e-7));
        }

        [Fact]
        public void DistanceBetweenPointsAlongMeridian()
        {
            OperatorGeodeticDistance op = (OperatorGeodeticDistance)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.GeodeticDistance);
            double d = op.Execute(new Point(0, 0), new Point(0, 1), SpatialReference.Create(4326), GeodeticCurve.Type.TYPE_GEODESIC, null);
            Assert.Equal(110574.39, d, 0);
        }

        [Fact]
        public void DensifyKeepsPiecesShorterThanLimit()
        {
            Polyline line = new Polyline();
            line.StartPath(0, 0);
            line.LineTo(10, 0);
            OperatorGeodeticDensifyByLength op = (OperatorGeodeticDensifyByLength)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.GeodeticDensifyByLength);
            Polyline dense = (Polyline)op.Execute(line, 100000, SpatialReference.Create(4326), GeodeticCurve.Type.TYPE_GEODESIC, null);
            Assert.Equal(13, dense.GetPointCount());
        }

        [Fact]
        public void ProjectedReferenceKnowsItsGeographicSystem()
        {
            SpatialReference mercator = SpatialReference.Create(3857);
            Assert.Equal(SpatialReference.CSType.Projected, mercator.GetCoordinateSystemType());
            Assert.Equal(4326, mercator.GetGCS().GetID());
            OperatorProject project = (OperatorProject)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.Project);
            Point p = (Point)project.Execute(new Point(1, 0), ProjectionTransformation.Create(SpatialReference.Create(4326), mercator), null);
            Assert.Equal(111319.49, p.GetX(), 1);
        }
    }
}
