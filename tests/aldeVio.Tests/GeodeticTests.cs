using System;
using Xunit;

namespace aldeVio.Tests
{
    /// <summary>
    /// Geodetic measures on WGS 84 (4326) against published values: one degree of longitude on
    /// the equator is 111319.49 m, one degree of latitude from the equator 110574.39 m; the
    /// one-degree cell north-east of (0, 0) has 12308463894 m² between its parallels (the
    /// ellipsoid's zone formula), its geodesic top edge adds a few parts in a hundred thousand.
    /// </summary>
    public class GeodeticTests
    {
        static Polygon Cell()
        {
            Polygon p = new Polygon();
            p.AddEnvelope(new Envelope(0, 0, 1, 1), false);
            return p;
        }

        [Fact]
        public void LengthOfOneDegreeOnEquator()
        {
            Polyline line = new Polyline();
            line.StartPath(0, 0);
            line.LineTo(1, 0);
            OperatorGeodeticLength op = (OperatorGeodeticLength)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.GeodeticLength);
            Assert.Equal(111319.49, op.Execute(line, SpatialReference.Create(4326), GeodeticCurve.Type.TYPE_GEODESIC, null), 1);
        }

        [Fact]
        public void AreaOfOneDegreeCell()
        {
            OperatorGeodeticArea op = (OperatorGeodeticArea)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.GeodeticArea);
            double area = op.Execute(Cell(), SpatialReference.Create(4326), GeodeticCurve.Type.TYPE_GEODESIC, null);
            Assert.InRange(area, 12308463894 * 0.9999, 12308463894 * 1.0001);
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
