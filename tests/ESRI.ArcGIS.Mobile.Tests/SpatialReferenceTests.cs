/*
 * Checks spatial references from the projection engine, each created by factory code or by WKT
 * through SpatialReference.Create and disposed by a using block. The tests compare their
 * properties and project points between WGS 1984 and UTM zone 32N or Web Mercator, expecting round
 * trips to come back to the same degrees. They also route GPS positions through a converter
 * assigned to the reference, export shapes to WGS 1984 and read them back, take geodesic distance,
 * length and offset on WGS 1984, and convert between units.
 */
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using Xunit;

namespace ESRI.ArcGIS.Mobile.Tests
{
    /// <summary>
    /// Spatial references made by the projection engine (ESRI.ArcGIS.PE): by factory code and by
    /// WKT, projecting points to and from WGS 1984, and geodesic measures.
    /// </summary>
    public class SpatialReferenceTests
    {
        /// <summary>
        /// The same zone 32N definition that code 32632 names: Transverse Mercator on WGS 1984 with
        /// central meridian 9°, false easting 500000 m and scale factor 0.9996; CreateByWkt uses it
        /// to show that a WKT-built reference is equivalent to the coded one.
        /// </summary>
        private const string Utm32NorthWkt =
            "PROJCS[\"WGS_1984_UTM_Zone_32N\",GEOGCS[\"GCS_WGS_1984\",DATUM[\"D_WGS_1984\"," +
            "SPHEROID[\"WGS_1984\",6378137.0,298.257223563]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]]," +
            "PROJECTION[\"Transverse_Mercator\"],PARAMETER[\"False_Easting\",500000.0],PARAMETER[\"False_Northing\",0.0]," +
            "PARAMETER[\"Central_Meridian\",9.0],PARAMETER[\"Scale_Factor\",0.9996],PARAMETER[\"Latitude_Of_Origin\",0.0]," +
            "UNIT[\"Meter\",1.0]]";

        [Fact]
        public void CreateByCode()
        {
            using (SpatialReference wgs84 = SpatialReference.Create(4326))
            {
                Assert.True(wgs84.IsAGeographicCoordinateSystem);
                Assert.False(wgs84.IsAProjectedCoordinateSystem);
                // FactoryCode gives back the code the reference was created from.
                Assert.Equal(4326, wgs84.FactoryCode);
                Assert.Contains("WGS_1984", wgs84.CoordinateSystemString);
            }
            using (SpatialReference utm = SpatialReference.Create(32632))
            {
                Assert.True(utm.IsAProjectedCoordinateSystem);
                Assert.Equal(32632, utm.FactoryCode);
                // A projected reference also reports the code of the geographic system beneath it,
                // here WGS 1984's 4326.
                Assert.Equal(4326, utm.GeographicCoordinateSystemFactoryCode);
            }
            // The dedicated WGS 1984 factory yields the same code as Create(4326).
            Assert.Equal(4326, SpatialReference.CreateWgs84SpatialReference().FactoryCode);
        }

        [Fact]
        public void CreateByCodeRejectsUnknownCodes()
        {
            // Assert.Throws matches the exact type, so this separates a negative code
            // (ArgumentOutOfRangeException) from a positive code with no definition
            // (ArgumentException), even though the first derives from the second.
            Assert.Throws<ArgumentOutOfRangeException>(() => SpatialReference.Create(-1));
            Assert.Throws<ArgumentException>(() => SpatialReference.Create(999999));
        }

        [Fact]
        public void CreateByWkt()
        {
            using (SpatialReference utm = SpatialReference.Create(Utm32NorthWkt))
            {
                Assert.True(utm.IsAProjectedCoordinateSystem);
                Assert.Equal("WGS_1984_UTM_Zone_32N", utm.CoordinateSystemName);
                // EquivalentTo compares the coordinate systems, not the objects, so a WKT-built
                // and a code-built zone 32N match while WGS 1984 does not.
                Assert.True(utm.EquivalentTo(SpatialReference.Create(32632)));
                Assert.False(utm.EquivalentTo(SpatialReference.Create(4326)));
            }
            // WKT cut off after the name cannot be parsed and is refused with ArgumentException.
            Assert.Throws<ArgumentException>(() => SpatialReference.Create("PROJCS[\"Unknown\""));
        }

        [Fact]
        public void ProjectAPointToUtmAndBack()
        {
            using (SpatialReference utm = SpatialReference.Create(32632))
            {
                // 9°E is the zone's central meridian: easting 500000 exactly, northing about
                // 5538630.70 m at 50°N.
                Coordinate projected = utm.FromWgs84(9.0, 50.0);
                // The third argument of Assert.Equal on doubles is the number of decimal places
                // compared, so easting must match to the millimetre.
                Assert.Equal(500000.0, projected.X, 3);
                Assert.Equal(5538630.70, projected.Y, 1);

                Coordinate east = utm.FromWgs84(new Coordinate(10.0, 50.0));
                // One degree east of the central meridian at 50°N lies roughly 71 to 72 km east of
                // the 500000 m false easting.
                Assert.InRange(east.X, 571000, 572000);

                // Projecting back must recover 9°E 50°N to seven decimal places.
                Coordinate back = utm.ToWgs84(projected);
                Assert.Equal(9.0, back.X, 7);
                Assert.Equal(50.0, back.Y, 7);

                // With no GPS converter assigned, FromGps takes the position as WGS 1984 and
                // matches FromWgs84.
                Coordinate gps = utm.FromGps(9.0, 50.0);
                Assert.Equal(projected.X, gps.X, 6);
                Assert.Equal(projected.Y, gps.Y, 6);
            }
        }

        [Fact]
        public void GpsPositionsGoThroughTheConverterSetForThem()
        {
            using (SpatialReference utm = SpatialReference.Create(32632))
            using (SpatialReference ed50 = SpatialReference.Create(4230))
            {
                // A receiver that reports positions in ED 1950.
                SpatialReferenceConverter converter = new SpatialReferenceConverter(ed50, utm);
                // Once this converter is assigned, FromGps treats incoming positions as ED 1950
                // and runs them through it instead of the WGS 1984 path.
                utm.GpsSpatialReferenceConverter = converter;
                Coordinate expected = converter.FromSpatialReference1ToSpatialReference2(new Coordinate(9.0, 50.0));
                Coordinate gps = utm.FromGps(9.0, 50.0);
                Assert.Equal(expected.X, gps.X, 6);
                Assert.Equal(expected.Y, gps.Y, 6);
                // Compared at zero decimal places, the ED 1950 result and the WGS 1984 result
                // still differ, so the datum change was applied.
                Assert.NotEqual(utm.FromWgs84(9.0, 50.0).Y, gps.Y, 0);
            }
        }

        [Fact]
        public void ExportShapesToWgs84()
        {
            using (SpatialReference utm = SpatialReference.Create(32632))
            {
                Coordinate c9 = utm.FromWgs84(9.0, 50.0), c10 = utm.FromWgs84(10.0, 50.0);
                // The point holds UTM coordinates; ExportToWgs84EsriShape takes the reference
                // those coordinates are in and writes the shape in degrees, which the round trip
                // back through CreateFromEsriShape checks.
                Point point = (Point)Geometry.CreateFromEsriShape(new Point(c9).ExportToWgs84EsriShape(utm));
                Assert.Equal(9.0, point.Coordinate.X, 7);
                Assert.Equal(50.0, point.Coordinate.Y, 7);

                Polyline line = (Polyline)Geometry.CreateFromEsriShape(new Polyline(new CoordinateCollection { c9, c10 }).ExportToWgs84EsriShape(utm));
                // Parts[0][1] is the second vertex of the first part, which began as the UTM image
                // of 10°E 50°N.
                Assert.Equal(10.0, line.Parts[0][1].X, 7);
                Assert.Equal(50.0, line.Parts[0][1].Y, 7);
            }
        }

        [Fact]
        public void ProjectToWebMercator()
        {
            using (SpatialReference mercator = SpatialReference.Create(3857))
            {
                Coordinate projected = mercator.FromWgs84(-117.19568, 34.05648);
                // Projected values are checked to one decimal place of a metre.
                Assert.Equal(-13046163.42, projected.X, 1);
                Assert.Equal(4036388.43, projected.Y, 1);
            }
        }

        [Fact]
        public void GeodesicMeasures()
        {
            using (SpatialReference wgs84 = SpatialReference.Create(4326))
            {
                // One degree of longitude along the equator is 111319.49 m on the WGS 1984 spheroid.
                double distance = wgs84.GeodesicDistance(new Point(0, 0), new Point(1, 0));
                Assert.Equal(111319.49, distance, 1);

                Polyline line = new Polyline(new CoordinateCollection { new Coordinate(0, 0), new Coordinate(1, 0), new Coordinate(2, 0) });
                // Two one-degree equator segments give twice the single distance, checked to the
                // whole metre.
                Assert.Equal(2 * 111319.49, wgs84.GeodesicLength(line), 0);

                // With the third argument 0 the offset keeps longitude and moves north; 110574.39
                // m from the equator lands at 1° latitude, as the asserts check to three places.
                Coordinate north = wgs84.GeodesicOffset(new Coordinate(0, 0), 110574.39, 0);
                Assert.Equal(0, north.X, 6);
                Assert.Equal(1.0, north.Y, 3);
            }
        }

        [Fact]
        public void UnitsOfTheReference()
        {
            using (SpatialReference utm = SpatialReference.Create(32632))
            {
                // The UTM reference is in metres, so one of its units converts to exactly one
                // metre.
                Assert.Equal(1.0, Unit.FromUnitToUnit(1.0, utm.Unit, Unit.Meter), 9);
                // One yard converts to 0.9144 units of the reference, that is metres.
                Assert.Equal(0.9144, Unit.FromUnitToUnit(1.0, Unit.Yard, utm.Unit), 9);
            }
        }
    }
}
