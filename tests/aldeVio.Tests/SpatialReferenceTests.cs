/*
 * Tests spatial reference creation and projection through the factory's Project operator. The
 * cases cover a WKT round trip, a UTM forward and inverse projection, MGRS text, a datum shift
 * built from a composite geographic transformation, and a local reference in feet. Each case
 * builds a ProjectionTransformation from two references and passes it to Project.Execute with a
 * point.
 */
using Xunit;

namespace aldeVio.Tests
{
    public class SpatialReferenceTests
    {
        static OperatorProject Project
        {
            get { return (OperatorProject)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.Project); }
        }

        [Fact]
        public void WktRoundTripAndUtmProjection()
        {
            SpatialReference wgs84 = SpatialReference.Create(4326);
            // Rebuilding from the reference's own text must recover code 4326 and the geographic
            // type.
            SpatialReference fromText = SpatialReference.Create(wgs84.GetText());
            Assert.Equal(4326, fromText.GetID());
            Assert.Equal(SpatialReference.CSType.Geographic, fromText.GetCoordinateSystemType());

            SpatialReference utm33 = SpatialReference.Create(32633);
            Point p = (Point)Project.Execute(new Point(15, 50), ProjectionTransformation.Create(wgs84, utm33), null);
            // Longitude 15 is the central meridian of UTM zone 33, so the easting equals the
            // 500000 false easting.
            Assert.Equal(500000, p.GetX(), 3);
            Assert.Equal(5538630.70, p.GetY(), 2);
            Point back = (Point)Project.Execute(p, ProjectionTransformation.Create(utm33, wgs84), null);
            Assert.Equal(50, back.GetY(), 9);

            // At 5-digit precision the grid reference ends in easting 00000 and northing 38630,
            // which is the northing 5538630 modulo 100000.
            Assert.Equal(new[] { "33UWR0000038630" }, wgs84.ToMilitaryGrid(MgrsConversionMode.mgrsAutomatic, 5, false, false, new[] { new Point2D(15, 50) }));
        }

        [Fact]
        public void DatumShiftThroughGeographicTransformation()
        {
            GeographicTransformation ed50ToWgs84 = GeographicTransformation.Create((int)GeographicTransformation.Code.ED_1950_TO_WGS_1984_1, false);
            CompositeGeographicTransformation chain = CompositeGeographicTransformation.Create();
            chain.Add(ed50ToWgs84);
            ProjectionTransformation transform = ProjectionTransformation.Create(SpatialReference.Create(4230), SpatialReference.Create(4326), chain);

            Point shifted = (Point)Project.Execute(new Point(10, 50), transform, null);
            // Near (10, 50) the ED50 to WGS84 shift lowers both coordinates by between 0.0005 and
            // 0.002 degrees. The inverse transformation must then undo the shift to six decimals.
            Assert.InRange(10 - shifted.GetX(), 0.0005, 0.002);
            Assert.InRange(50 - shifted.GetY(), 0.0005, 0.002);

            Point back = (Point)Project.Execute(shifted, transform.GetInverse(), null);
            Assert.Equal(10, back.GetX(), 6);
            Assert.Equal(50, back.GetY(), 6);
        }

        [Fact]
        public void LocalReferenceTakesProjectedPointsByUnitScaleAndIsNotPannable()
        {
            SpatialReference localFeet = SpatialReference.CreateLocal(Unit.Create(9002));
            ProjectionTransformation transform = ProjectionTransformation.Create(SpatialReference.Create(3857), localFeet);

            Point p = (Point)Project.Execute(new Point(3048, 6096), transform, null);
            // Dividing 3048 and 6096 metres by 0.3048 metres per foot gives 10000 and 20000, so
            // the point is only rescaled by the unit.
            Assert.Equal(10000, p.GetX(), 6);
            Assert.Equal(20000, p.GetY(), 6);

            Assert.False(localFeet.IsPannable());
        }
    }
}
