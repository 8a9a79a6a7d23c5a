/*
 * Checks geometric services against reference values: pole and domain information, horizons of
 * projected systems, convergence angles, string notations for geographic points, and ellipsoidal
 * geodesic and normal-section lines. Notation calls take a geographic system, a point count, an
 * n-by-2 array of longitude and latitude in degrees and a string array, and return the number of
 * points converted. The geodesic routines take the semi-major axis and the eccentricity squared
 * directly, work in radians and return results through PeDouble holders. That is why values are
 * multiplied by D2R going in and divided by it coming out.
 */
using System;
using ESRI.ArcGIS.PE;
using Xunit;

namespace ESRI.ArcGIS.PE.Tests
{
    /// <summary>Jobs P7 to P9: horizons and pole information, notations, geodesic lines.</summary>
    public class GeometryTests
    {
        /// <summary>
        /// The WGS 1984 semi-major axis in metres and first eccentricity squared, e² = f(2 − f)
        /// with f = 1/298.257223563.
        /// </summary>
        const double A = 6378137.0;
        const double E2 = 0.00669437999014;
        const double D2R = Math.PI / 180.0;

        [Fact]
        public void PoleInformationAndHorizonOfWebMercator()
        {
            // The north pole lies outside Web Mercator's projected system. Its x domain is
            // ±π·6378137 = ±20037508.3428 m.
            PePCSInfo info = PePCSInfo.generate(PeFactory.projcs(3857), 1);
            Assert.Equal((int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS, info.getNorthPoleLocation());
            Assert.True(info.isPannableRectangle());
            Assert.True(info.isDomainPresent());
            Assert.Equal(-20037508.3428, info.getDomainMinx(), 3);
            Assert.Equal(20037508.3428, info.getDomainMaxx(), 3);

            PeProjcs utm = PeFactory.projcs(32633);
            // With G_TO_P the point is given in degrees. 15E, 52N is on zone 33's central meridian
            // and inside the horizon; 120E is far outside it.
            Assert.Equal(PeGeometry.PE_POINT_INSIDE, PeGeometry.point_to_horizon_relation(utm, null, PeDefs.PE_TRANSFORM_G_TO_P, 15.0, 52.0));
            Assert.Equal(PeGeometry.PE_POINT_OUTSIDE, PeGeometry.point_to_horizon_relation(utm, null, PeDefs.PE_TRANSFORM_G_TO_P, 120.0, 52.0));
            // PROJ gives -1.26948854 degrees.
            Assert.Equal(-1.269489, PeGeometry.convergence_angle(utm, PeDefs.PE_TRANSFORM_G_TO_P, 13.4, 52.5, 1, false, null) / D2R, 5);
        }

        [Fact]
        public void NotationsRoundTrip()
        {
            PeGeogcs wgs = PeFactory.geogcs(4326);
            double[,] whiteHouse = { { -77.0365, 38.8977 } };
            string[] s = new string[1];
            double[,] back = new double[1, 2];

            // Five digits give 1 m resolution, and the return value counts the converted points.
            Assert.Equal(1, PeNotationMgrs.geog_to_mgrs_extended(wgs, 1, whiteHouse, 5, true, PeNotationMgrs.PE_MGRS_ADD_SPACES, s));
            Assert.Equal("18S UJ 23394 07396", s[0]);
            // One metre is about 1e-5 degrees, well inside the 4-place tolerance of the read-back.
            Assert.Equal(1, PeNotationMgrs.mgrs_to_geog_extended(wgs, 1, s, PeNotationMgrs.PE_MGRS_STYLE_AUTO, back));
            Assert.Equal(-77.0365, back[0, 0], 4);
            Assert.Equal(38.8977, back[0, 1], 4);

            Assert.Equal(1, PeNotationUsng.geog_to_usng(wgs, 1, whiteHouse, 4, true, true, s));
            // Four digits give 10 m. Easting 23394 becomes 2339 and northing 07396 becomes 0740,
            // so the digits are rounded, not cut.
            Assert.Equal("18S UJ 2339 0740", s[0]);

            Assert.Equal(1, PeNotationUtm.geog_to_utm(wgs, 1, new double[,] { { 13.4, 52.5 } }, PeNotationUtm.PE_UTM_OPTS_ADD_SPACES, s));
            // These are the projected values 391390.7313 and 5817855.2408 checked in
            // TransformationTests, rounded to whole metres.
            Assert.Equal("33U 391391 5817855", s[0]);
            Assert.Equal(1, PeNotationUtm.utm_to_geog(wgs, 1, s, 0, back));
            // Rounding to whole metres moves the point by at most about half a metre, well under
            // the 1e-4 degree tolerance.
            Assert.Equal(13.4, back[0, 0], 4);
            Assert.Equal(52.5, back[0, 1], 4);

            Assert.Equal(1, PeNotationDms.geog_to_dms(wgs, 1, new double[,] { { -122.4194, 37.7749 } }, 2, s));
            // The DMS string must read back to within 1e-4 degrees of the input.
            Assert.Equal(1, PeNotationDms.dms_to_geog(wgs, 1, s, back));
            Assert.Equal(-122.4194, back[0, 0], 4);
            Assert.Equal(37.7749, back[0, 1], 4);

            Assert.Equal(1, PeNotationGeoref.geog_to_georef(wgs, 1, new double[,] { { -76.467, 38.283 } }, 2, true, s));
            Assert.Equal("GJPJ3217", s[0]);
            Assert.Equal(1, PeNotationGars.geog_to_gars(wgs, 1, new double[,] { { -76.467, 38.283 } }, s));
            Assert.Equal("208LS17", s[0]);
            // 208LS17 names a 5-minute cell. The point returned is its south-west corner, −76.5,
            // 38.25, exact to 9 places, not the original −76.467, 38.283.
            Assert.Equal(1, PeNotationGars.gars_to_geog(wgs, 1, s, PeNotationGars.PE_GARS_LL, back));
            Assert.Equal(-76.5, back[0, 0], 9);
            Assert.Equal(38.25, back[0, 1], 9);
        }

        [Fact]
        public void DecimalDegreesKeepTheDigitsAsked()
        {
            string[] s = new string[1];
            PeNotationDms.geog_to_dd(PeFactory.geogcs(4326), 1, new double[,] { { 2.2945, 48.8584 } }, 4, s);
            // Latitude comes before longitude, each with four decimals and a hemisphere letter
            // instead of a sign.
            Assert.Equal("48.8584N 2.2945E", s[0]);
        }

        [Fact]
        public void NotationRejectsBadStrings()
        {
            PeGeogcs wgs = PeFactory.geogcs(4326);
            double[,] back = new double[2, 2];
            // The first string uses the letter I, which MGRS letter codes never contain; the
            // second has seven digits, which cannot split evenly into easting and northing. The
            // return counts good points, here zero, and a rejected point is set to NaN.
            Assert.Equal(0, PeNotationMgrs.mgrs_to_geog_extended(wgs, 2, new[] { "18S IJ 23394 07396", "18S UJ 2339407" }, 0, back));
            Assert.True(double.IsNaN(back[0, 0]));
            // A northing one digit shorter than the 5817855 produced above is rejected as well.
            Assert.Equal(0, PeNotationUtm.utm_to_geog(wgs, 1, new[] { "33U 391391 581785" }, 0, back));
        }

        [Fact]
        public void GeodesicDistanceDensifyAndIntersections()
        {
            // Los Angeles to Paris on WGS 84; the reference values are PROJ's geod.
            PeDouble d = new PeDouble(), az12 = new PeDouble(), az21 = new PeDouble();
            // Inputs are longitude then latitude of each end, in radians. The distance comes back
            // in metres and both azimuths in radians.
            PeLineType.geodesic_distance(A, E2, -118.408 * D2R, 33.9425 * D2R, 2.55 * D2R, 49.0097 * D2R, d, az12, az21);
            Assert.Equal(9124334.377, d.val, 3);
            Assert.Equal(34.627716, az12.val / D2R, 6);

            PeDouble lam = new PeDouble(), phi = new PeDouble();
            // This is the direct problem: start at 0, 0, travel 1000 km at azimuth 45°, and read
            // the end point.
            PeLineType.geodesic_coordinate(A, E2, 0.0, 0.0, 1000000.0, 45 * D2R, lam, phi);
            Assert.Equal(6.37831186, lam.val / D2R, 8);
            Assert.Equal(6.38134857, phi.val / D2R, 8);

            double[,] pts = new double[20, 2];
            // Points are spaced at the 1000 km limit: 1000000 / 6378137 rad = 8.98315284°, as the
            // second point shows. The quarter equator is π·6378137 / 2 ≈ 10018754 m, so ten full
            // steps plus one of about 18.75 km give 12 points. 20 is the number of rows in pts.
            int n = PeLineType.geodesic_densify_segment(A, E2, 0.0, 0.0, 90 * D2R, 0.0, pts, 1000000.0, 20);
            Assert.Equal(12, n);
            Assert.Equal(8.98315284, pts[1, 0] / D2R, 7);

            PeDouble lamx = new PeDouble(), dist = new PeDouble(), azx = new PeDouble(), azx1 = new PeDouble();
            // The start latitude 0.5 is in radians, about 28.6°, and azimuth 135° heads south-east
            // toward the equator.
            PeLineType.geodesic_equator_intersect(A, E2, 0.0, 0.5, 135 * D2R, lamx, dist, azx, azx1);
            Assert.Equal(25.47820976, lamx.val / D2R, 7);
            // The line leaves the origin at 45°, and the latitude where it meets longitude 0.2
            // rad, about 11.46°, comes back in phi.
            PeLineType.geodesic_longitude_intersect(A, E2, 0.0, 0.0, 45 * D2R, 0.2, phi, dist, azx, azx1);
            Assert.Equal(11.30941493, phi.val / D2R, 7);
        }

        [Fact]
        public void GeodesicOverThePole()
        {
            // 180 degrees apart the line runs over the pole; the value is an independent geodesic solver's.
            PeDouble d = new PeDouble();
            // Over the pole the distance is twice the arc from 60° to the pole. With the quarter
            // meridian at 10001965.729 m, half of 6695785.82 leaves 6654072.82 m as the arc from
            // the equator to 60°.
            PeLineType.geodesic_distance(A, E2, 0.0, 60 * D2R, Math.PI, 60 * D2R, d, null, null);
            Assert.Equal(6695785.82, d.val, 2);
        }

        [Fact]
        public void MeridianDistancesOnTheEllipsoid()
        {
            // WGS 84 quarter meridian and meridian arc from 45 degrees to the equator.
            PeDouble lamx = new PeDouble(), dist = new PeDouble(), azx = new PeDouble(), azx1 = new PeDouble();
            // From the pole every azimuth leads down a meridian, so 0.3 rad still gives the
            // quarter meridian.
            PeLineType.geodesic_equator_intersect(A, E2, 0.0, 90 * D2R, 0.3, lamx, dist, azx, azx1);
            Assert.Equal(10001965.729, dist.val, 3);
            // Azimuth π heads due south from 45°, giving the meridian arc between 45° and the
            // equator.
            PeLineType.geodesic_equator_intersect(A, E2, 0.0, 45 * D2R, Math.PI, lamx, dist, azx, azx1);
            Assert.Equal(4984944.378, dist.val, 3);

            // A normal section distance asked for alone, without the azimuths.
            PeDouble d = new PeDouble();
            // The ends are 2° apart in longitude and 1° apart in latitude, given in radians, and
            // null azimuth holders are accepted.
            PeLineType.normal_section_distance(A, E2, 10 * D2R, 50 * D2R, 12 * D2R, 51 * D2R, d, null, null);
            Assert.Equal(180292.395, d.val, 3);
        }

        [Fact]
        public void ConvergenceAtTheNorthPoleEdgeAlikeFromEitherInput()
        {
            // Eckert I draws the pole as a line; projected input there starts one step south too.
            PeProjcs pcs = (PeProjcs)PeCoordsys.fromString("PROJCS[\"p\",GEOGCS[\"GCS_WGS_1984\",DATUM[\"D_WGS_1984\",SPHEROID[\"WGS_1984\",6378137.0,298.257223563]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]],"
                + "PROJECTION[\"Eckert_I\"],PARAMETER[\"False_Easting\",0.0],PARAMETER[\"False_Northing\",0.0],PARAMETER[\"Central_Meridian\",0.0],UNIT[\"Meter\",1.0]]");
            double[,] p = { { 60.0, 90.0 } };
            // geogToProj works in place, so p then holds the projected pole point for the P_TO_G
            // call below.
            PeCSTransformations.geogToProj(pcs, 1, p);
            double g = PeGeometry.convergence_angle(pcs, PeDefs.PE_TRANSFORM_G_TO_P, 60.0, 90.0, 1, false, null);
            // NotEqual with a precision requires the angle to differ from zero at three decimals,
            // so a zero result on the pole line fails.
            Assert.NotEqual(0.0, g, 3);
            Assert.Equal(g, PeGeometry.convergence_angle(pcs, PeDefs.PE_TRANSFORM_P_TO_G, p[0, 0], p[0, 1], 1, false, null), 6);
        }

        [Fact]
        public void GnomonicTenDegreesNorthLeavesThePoleOutside()
        {
            // The valid cap reaches 75 degrees from the centre, so the pole, 80 degrees away, is outside it.
            PeProjcs pcs = (PeProjcs)PeCoordsys.fromString("PROJCS[\"p\",GEOGCS[\"GCS_WGS_1984\",DATUM[\"D_WGS_1984\",SPHEROID[\"WGS_1984\",6378137.0,298.257223563]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]],"
                + "PROJECTION[\"Gnomonic\"],PARAMETER[\"False_Easting\",0.0],PARAMETER[\"False_Northing\",0.0],PARAMETER[\"Longitude_Of_Origin\",0.0],PARAMETER[\"Latitude_Of_Origin\",10.0],UNIT[\"Meter\",1.0]]");
            Assert.Equal((int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS, PePCSInfo.generate(pcs, 0).getNorthPoleLocation());
        }

        [Fact]
        public void PolarAzimuthalEquidistantHorizonBoundsTheValidRegion()
        {
            // Centred on the north pole: the whole world but the south pole, which lies about 20004 km away.
            PeProjcs pcs = (PeProjcs)PeCoordsys.fromString("PROJCS[\"p\",GEOGCS[\"GCS_WGS_1984\",DATUM[\"D_WGS_1984\",SPHEROID[\"WGS_1984\",6378137.0,298.257223563]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]],"
                + "PROJECTION[\"Azimuthal_Equidistant\"],PARAMETER[\"False_Easting\",0.0],PARAMETER[\"False_Northing\",0.0],PARAMETER[\"Central_Meridian\",0.0],PARAMETER[\"Latitude_Of_Origin\",90.0],UNIT[\"Meter\",1.0]]");
            // With P_TO_G the input is x, y in metres. A point about 2.2 km from the centre is
            // inside; 21000 km lies beyond the roughly 20004 km reach to the south pole.
            Assert.Equal(PeGeometry.PE_POINT_INSIDE, PeGeometry.point_to_horizon_relation(pcs, null, PeDefs.PE_TRANSFORM_P_TO_G, 1000.0, 2000.0));
            Assert.Equal(PeGeometry.PE_POINT_OUTSIDE, PeGeometry.point_to_horizon_relation(pcs, null, PeDefs.PE_TRANSFORM_P_TO_G, 0.0, 21000000.0));
            // With G_TO_P in degrees, 45°S is still inside, but the south pole itself is outside.
            Assert.Equal(PeGeometry.PE_POINT_INSIDE, PeGeometry.point_to_horizon_relation(pcs, null, PeDefs.PE_TRANSFORM_G_TO_P, 10.0, -45.0));
            Assert.Equal(PeGeometry.PE_POINT_OUTSIDE, PeGeometry.point_to_horizon_relation(pcs, null, PeDefs.PE_TRANSFORM_G_TO_P, 10.0, -90.0));
        }

        [Fact]
        public void HotineHorizonKeepsThePoleVertex()
        {
            // A central line near the equator: the outline passes over both poles, each a pole edge of two vertices.
            PeProjcs pcs = (PeProjcs)PeCoordsys.fromString("PROJCS[\"p\",GEOGCS[\"GCS_WGS_1984\",DATUM[\"D_WGS_1984\",SPHEROID[\"WGS_1984\",6378137.0,298.257223563]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]],"
                + "PROJECTION[\"Hotine_Oblique_Mercator_Azimuth_Center\"],PARAMETER[\"False_Easting\",0.0],PARAMETER[\"False_Northing\",0.0],PARAMETER[\"Scale_Factor\",1.0],"
                + "PARAMETER[\"Azimuth\",89.5],PARAMETER[\"Longitude_Of_Center\",10.0],PARAMETER[\"Latitude_Of_Center\",0.5],UNIT[\"Meter\",1.0]]");
            double[,] pole = { { 0.0, 90.0 } };
            // The pole is projected in place so that the ring's vertices can be compared with it.
            PeCSTransformations.geogToProj(pcs, 1, pole);
            // Only the first horizon returned is examined.
            PeHorizon[] h = pcs.horizonPcsGenerate();
            double[,] ring = h[0].getCoord();
            double nearest = double.MaxValue;
            for (int i = 0; i < h[0].getSize(); i++)
                nearest = Math.Min(nearest, Math.Abs(ring[i, 0] - pole[0, 0]) + Math.Abs(ring[i, 1] - pole[0, 1]));
            Assert.True(nearest < 1.0, "nearest vertex " + nearest + " m from the pole");
        }
    }
}
