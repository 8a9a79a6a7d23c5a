/*
 * Checks point conversions: projecting between geographic and projected systems, datum shifts by
 * geocentric translation, null, two-step and NTv2 grid transformations, vertical offsets, and the
 * transformation lists offered between two geographic systems. Conversion calls work in place on
 * an n-by-2 array of longitude and latitude, or x and y, or on a height array. Most checks first
 * assert the returned point count. Less common projections are built as well-known text from a
 * projection name and a "name,value;..." parameter string, always with zero false easting and
 * northing and metres. Two tests write their own data files into fresh temporary directories and
 * delete them in finally blocks.
 */
using System;
using System.IO;
using System.Text;
using ESRI.ArcGIS.PE;
using Xunit;

namespace ESRI.ArcGIS.PE.Tests
{
    /// <summary>Jobs P3 to P6: projecting points, datum and vertical shifts, transformation lists.</summary>
    public class TransformationTests
    {
        /// <summary>
        /// In the second case 15E is zone 33's central meridian, so x is exactly the 500000 false
        /// easting.
        /// </summary>
        [Theory]
        [InlineData(3857, -122.4194, 37.7749, -13627665.2712, 4547675.3543)]
        [InlineData(32633, 15.0, 52.0, 500000.0, 5761038.2126)]
        [InlineData(32633, 13.4, 52.5, 391390.7313, 5817855.2408)]
        public void ProjectsBothWays(int code, double lon, double lat, double x, double y)
        {
            PeProjcs pcs = PeFactory.projcs(code);
            double[,] p = { { lon, lat } };
            Assert.Equal(1, PeCSTransformations.geogToProj(pcs, 1, p));
            // Forward results are checked to the millimetre.
            Assert.Equal(x, p[0, 0], 3);
            Assert.Equal(y, p[0, 1], 3);
            Assert.Equal(1, PeCSTransformations.projToGeog(pcs, 1, p));
            // The inverse must restore the point to 1e-7 degrees, about 1 cm.
            Assert.Equal(lon, p[0, 0], 7);
            Assert.Equal(lat, p[0, 1], 7);
        }

        const string Wgs84 = "GEOGCS[\"GCS_WGS_1984\",DATUM[\"D_WGS_1984\",SPHEROID[\"WGS_1984\",6378137.0,298.257223563]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]]";

        /// <summary>Projections the projection table lists beyond the originals; values from PROJ's cs2cs.</summary>
        [Theory]
        [InlineData("Albers", "Central_Meridian,-96;Standard_Parallel_1,29.5;Standard_Parallel_2,45.5;Latitude_Of_Origin,23", -77.0, 39.0, 1619396.692, 1937334.606)]
        [InlineData("Bonne", "Central_Meridian,0;Standard_Parallel_1,45", 10.0, 50.0, 715153.577, 599909.772)]
        [InlineData("Polyconic", "Central_Meridian,-54;Latitude_Of_Origin,0", -50.0, -10.0, 438546.714, -1108513.101)]
        [InlineData("Rectified_Skew_Orthomorphic_Center", "Scale_Factor,0.99984;Azimuth,53.31582047222222;Longitude_Of_Center,115;Latitude_Of_Center,4;XY_Plane_Rotation,53.13010236111111", 116.0, 5.0, 110529.147, 110994.052)]
        [InlineData("Stereographic_Auxiliary_Sphere", "Central_Meridian,5;Scale_Factor,1;Latitude_Of_Origin,52;Auxiliary_Sphere_Type,0", 10.0, 50.0, 357698.300, -210522.708)]
        public void AddedProjectionsMatchReference(string projection, string parameters, double lon, double lat, double x, double y)
        {
            string text = "PROJCS[\"p\"," + Wgs84 + ",PROJECTION[\"" + projection + "\"],PARAMETER[\"False_Easting\",0.0],PARAMETER[\"False_Northing\",0.0]";
            // Each item is "name,value", and the value is copied into the text as written, so it
            // must use a dot as the decimal point. An item with no comma throws on the [1] index.
            foreach (string p in parameters.Split(';'))
                text += ",PARAMETER[\"" + p.Split(',')[0] + "\"," + p.Split(',')[1] + "]";
            PeProjcs pcs = (PeProjcs)PeCoordsys.fromString(text + ",UNIT[\"Meter\",1.0]]");
            double[,] c = { { lon, lat } };
            Assert.Equal(1, PeCSTransformations.geogToProj(pcs, 1, c));
            // Forward results are checked to the centimetre; the inverse below must agree to 1e-8
            // degrees.
            Assert.Equal(x, c[0, 0], 2);
            Assert.Equal(y, c[0, 1], 2);
            Assert.Equal(1, PeCSTransformations.projToGeog(pcs, 1, c));
            Assert.Equal(lon, c[0, 0], 8);
            Assert.Equal(lat, c[0, 1], 8);
        }

        /// <summary>
        /// A sphere of radius 6371000 m, written with inverse flattening 0.0. That radius is the R
        /// in the 2R·tan(15°) check below.
        /// </summary>
        const string Sphere = "GEOGCS[\"GCS_Sphere\",DATUM[\"D_Sphere\",SPHEROID[\"Sphere\",6371000.0,0.0]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]]";

        /// <summary>
        /// Builds the same text as the theory above, but over any geographic system, and returns
        /// the projected system for reuse. The cast throws if the text parses as another kind of
        /// system.
        /// </summary>
        static PeProjcs Projcs(string gcs, string projection, string parameters)
        {
            string text = "PROJCS[\"p\"," + gcs + ",PROJECTION[\"" + projection + "\"],PARAMETER[\"False_Easting\",0.0],PARAMETER[\"False_Northing\",0.0]";
            foreach (string p in parameters.Split(';'))
                text += ",PARAMETER[\"" + p.Split(',')[0] + "\"," + p.Split(',')[1] + "]";
            return (PeProjcs)PeCoordsys.fromString(text + ",UNIT[\"Meter\",1.0]]");
        }

        [Theory]
        [InlineData(Sphere)]
        [InlineData(Wgs84)]
        public void CassiniScaleFactorAppliesOnceBothWays(string gcs)
        {
            double[,] full = { { 12.0, 47.0 } }, half = { { 12.0, 47.0 } };
            PeProjcs one = Projcs(gcs, "Cassini", "Central_Meridian,10;Scale_Factor,1;Latitude_Of_Origin,45");
            PeProjcs k = Projcs(gcs, "Cassini", "Central_Meridian,10;Scale_Factor,0.5;Latitude_Of_Origin,45");
            PeCSTransformations.geogToProj(one, 1, full);
            Assert.Equal(1, PeCSTransformations.geogToProj(k, 1, half));
            // With zero false origin, scale 0.5 must halve both coordinates of the scale-1 result.
            Assert.Equal(full[0, 0] / 2, half[0, 0], 4);
            Assert.Equal(full[0, 1] / 2, half[0, 1], 4);
            // The inverse must return exactly 12, 47, so the factor is removed once as well.
            Assert.Equal(1, PeCSTransformations.projToGeog(k, 1, half));
            Assert.Equal(12.0, half[0, 0], 7);
            Assert.Equal(47.0, half[0, 1], 7);
        }

        [Fact]
        public void PolarLambertConformalConicHorizonSitsOnTheProjectedPole()
        {
            // Both parallels at the pole: a polar stereographic whose northing is zero at the origin
            // latitude. The horizon, projected without precomputed constants, is centred on the pole.
            PeProjcs pcs = Projcs(Sphere, "Lambert_Conformal_Conic", "Central_Meridian,10;Standard_Parallel_1,90;Standard_Parallel_2,90;Scale_Factor,1;Latitude_Of_Origin,60");
            // Row 0 lies on the origin latitude and row 1 is the pole; both are converted in one
            // call.
            double[,] c = { { 10.0, 60.0 }, { 10.0, 90.0 } };
            Assert.Equal(2, PeCSTransformations.geogToProj(pcs, 2, c));
            Assert.Equal(0.0, c[0, 1], 3);
            // 2R·tan(15°) from the pole down to 60°.
            Assert.Equal(2 * 6371000.0 * Math.Tan(Math.PI / 12), c[1, 1], 3);
            PeHorizon[] h = pcs.horizonPcsGenerate();
            double[,] ring = h[0].getCoord();
            double ymin = double.MaxValue, ymax = double.MinValue;
            for (int i = 0; i < h[0].getSize(); i++)
            {
                ymin = Math.Min(ymin, ring[i, 1]);
                ymax = Math.Max(ymax, ring[i, 1]);
            }
            // The midpoint of the ring's y range must equal the pole's northing, 2·6371000·tan 15°
            // ≈ 3414209 m.
            Assert.Equal(c[1, 1], (ymin + ymax) / 2, 3);
        }

        /// <summary>Forward then inverse gives the point back: at the south pole and on a sphere.</summary>
        [Theory]
        [InlineData(Wgs84, "Double_Stereographic", "Central_Meridian,0;Scale_Factor,1;Latitude_Of_Origin,-60", 0.0, -90.0)]
        [InlineData(Sphere, "Laborde_Oblique_Mercator", "Scale_Factor,0.9995;Azimuth,18.9;Longitude_Of_Center,46.43;Latitude_Of_Center,-18.9", 47.0, -19.5)]
        [InlineData(Sphere, "IGAC_Plano_Cartesiano", "Scale_Factor,1;Longitude_Of_Center,-74.08;Latitude_Of_Center,4.6;Height,2550", -73.5, 5.0)]
        public void InverseGivesBackThePoint(string gcs, string projection, string parameters, double lon, double lat)
        {
            PeProjcs pcs = Projcs(gcs, projection, parameters);
            double[,] c = { { lon, lat } };
            // Only the round trip is checked here, not the projected values.
            Assert.Equal(1, PeCSTransformations.geogToProj(pcs, 1, c));
            Assert.Equal(1, PeCSTransformations.projToGeog(pcs, 1, c));
            Assert.Equal(lon, c[0, 0], 8);
            Assert.Equal(lat, c[0, 1], 8);
        }

        [Fact]
        public void OptionIsNotScaledByTheLinearUnit()
        {
            // Goode Homolosine's Option 1 layout in feet lands where it does in metres.
            string text = "PROJCS[\"p\"," + Wgs84 + ",PROJECTION[\"Goode_Homolosine\"],PARAMETER[\"False_Easting\",0.0],PARAMETER[\"False_Northing\",0.0],"
                + "PARAMETER[\"Central_Meridian\",0.0],PARAMETER[\"Option\",1.0],UNIT[";
            double[,] m = { { -150.0, -60.0 } }, ft = { { -150.0, -60.0 } };
            Assert.Equal(1, PeCSTransformations.geogToProj((PeProjcs)PeCoordsys.fromString(text + "\"Meter\",1.0]]"), 1, m));
            Assert.Equal(1, PeCSTransformations.geogToProj((PeProjcs)PeCoordsys.fromString(text + "\"Foot\",0.3048]]"), 1, ft));
            // The foot result scaled by 0.3048 must reproduce the metre result to 1 mm, with both
            // systems sharing the same Option 1.0.
            Assert.Equal(m[0, 0], ft[0, 0] * 0.3048, 3);
            Assert.Equal(m[0, 1], ft[0, 1] * 0.3048, 3);
        }

        [Fact]
        public void GeocentricTranslationShiftsDatum()
        {
            // ED_1950_To_WGS_1984_1: translations -87, -98, -121 metres.
            PeGeogtran gt = PeFactory.geogtran(1133);
            double[,] p = { { 10.0, 50.0 } };
            Assert.Equal(1, PeGTTransformations.geog1ToGeog2(gt, 1, p, null));
            // At 10E, 50N the shift moves the point about 0.001135° west and 0.000801° south.
            Assert.Equal(9.998864620, p[0, 0], 8);
            Assert.Equal(49.999198592, p[0, 1], 8);
            PeGTTransformations.geog2ToGeog1(gt, 1, p, null);
            // The inverse recovers the start to 1e-7 degrees.
            Assert.Equal(10.0, p[0, 0], 7);
            Assert.Equal(50.0, p[0, 1], 7);
        }

        [Fact]
        public void NullTransformationSharingOneSystemRunsAndDeletes()
        {
            // The mapping SDK builds identity transformations this way: one system on both sides
            // and no parameter slots.
            PeGeogcs wgs = PeFactory.geogcs(4326);
            // The arguments are the name, both systems, the method and the parameters. Here the
            // same system object is on both sides, and the parameter array is empty.
            PeGeogtran gt = PeGeogtran.fromArgs("identity", wgs, wgs, PeFactory.method(PeMethodDefs.PE_MTH_NULL), new PeParameter[0]);
            double[,] p = { { 9.0, 50.0 } };
            Assert.Equal(1, PeGTTransformations.geogToGeog(gt, 1, p, null, PeDefs.PE_TRANSFORM_1_TO_2));
            // Exact equality: the null method must leave the point untouched.
            Assert.Equal(9.0, p[0, 0]);
            Assert.Contains("METHOD[\"Null\"]", gt.toString());
            gt.Delete();
        }

        /// <summary>
        /// Writes one header record: an 8-byte label padded with spaces, then a value that must
        /// itself be 8 bytes to keep the 16-byte record layout.
        /// </summary>
        static void Record(BinaryWriter w, string label, byte[] value)
        {
            w.Write(Encoding.ASCII.GetBytes(label.PadRight(8)));
            w.Write(value);
        }

        /// <summary>
        /// Int puts the value in the first 4 of 8 bytes, in BitConverter's machine byte order. Text
        /// pads ASCII to 8 bytes, so its strings must not be longer.
        /// </summary>
        static byte[] Int(int v) { byte[] b = new byte[8]; BitConverter.GetBytes(v).CopyTo(b, 0); return b; }
        static byte[] Text(string s) { return Encoding.ASCII.GetBytes(s.PadRight(8)); }

        /// <summary>A one-cell NTv2 grid, 10-11E by 50-51N, shifting 1" north and 2" west everywhere.</summary>
        static void WriteGrid(string path)
        {
            using (BinaryWriter w = new BinaryWriter(File.Create(path)))
            {
                // The counts match what is written: 11 records before SUB_NAME, 11 from SUB_NAME
                // through GS_COUNT, and a single subfile.
                Record(w, "NUM_OREC", Int(11)); Record(w, "NUM_SREC", Int(11)); Record(w, "NUM_FILE", Int(1));
                Record(w, "GS_TYPE", Text("SECONDS")); Record(w, "VERSION", Text("NTv2.0"));
                Record(w, "SYSTEM_F", Text("A")); Record(w, "SYSTEM_T", Text("B"));
                foreach (string l in new[] { "MAJOR_F", "MINOR_F", "MAJOR_T", "MINOR_T" })
                    Record(w, l, BitConverter.GetBytes(6378137.0));
                Record(w, "SUB_NAME", Text("TINY")); Record(w, "PARENT", Text("NONE"));
                Record(w, "CREATED", Text("")); Record(w, "UPDATED", Text(""));
                // Bounds are in arc-seconds with longitude positive west, as NTv2 stores them, so
                // 10E to 11E becomes W_LONG −36000 and E_LONG −39600. A 3600" step each way makes
                // one cell of 2×2 nodes, hence GS_COUNT 4.
                double[] bounds = { 50 * 3600.0, 51 * 3600.0, -11 * 3600.0, -10 * 3600.0, 3600.0, 3600.0 };
                string[] names = { "S_LAT", "N_LAT", "E_LONG", "W_LONG", "LAT_INC", "LONG_INC" };
                for (int i = 0; i < names.Length; i++)
                    Record(w, names[i], BitConverter.GetBytes(bounds[i]));
                Record(w, "GS_COUNT", Int(4));
                for (int i = 0; i < 4; i++)
                {
                    // Each node is a latitude shift of 1", a longitude shift of 2" (positive
                    // west), then two zero accuracies, all 4-byte floats.
                    w.Write(1.0f); w.Write(2.0f); w.Write(0f); w.Write(0f);
                }
                // An END record with an 8-byte zero value closes the file.
                Record(w, "END", new byte[8]);
            }
        }

        [Fact]
        public void GridShiftReadsFileUnderDataHome()
        {
            string home = Path.Combine(Path.GetTempPath(), "pe-home-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(home, "ntv2"));
            // NAD_1927_To_NAD_1983_NTv2_Canada names the grid file NTv2_0.
            WriteGrid(Path.Combine(home, "ntv2", "NTv2_0.gsb"));
            // The grid sits in the ntv2 folder under the directory named by PEDATAHOME, where the
            // transformation is expected to find it.
            Environment.SetEnvironmentVariable("PEDATAHOME", home);
            try
            {
                PeGeogtran gt = PeFactory.geogtran(1313);
                double[,] p = { { 10.5, 50.5 } };
                Assert.Equal(1, PeGTTransformations.geogToGeog(gt, 1, p, null, PeDefs.PE_TRANSFORM_1_TO_2));
                // At 10.5E, 50.5N the result is 10.5 − 2/3600 ≈ 10.499444 and 50.5 + 1/3600 ≈
                // 50.500278.
                Assert.Equal(10.5 - 2 / 3600.0, p[0, 0], 9);
                Assert.Equal(50.5 + 1 / 3600.0, p[0, 1], 9);
                // A point on the grid's top edge.
                p = new double[,] { { 10.5, 51.0 } };
                Assert.Equal(1, PeGTTransformations.geogToGeog(gt, 1, p, null, PeDefs.PE_TRANSFORM_1_TO_2));
                // A point on the top edge still falls inside the grid and gets the same 1"
                // northward shift.
                Assert.Equal(51.0 + 1 / 3600.0, p[0, 1], 9);
            }
            finally
            {
                Directory.Delete(home, true);
            }
        }

        [Fact]
        public void VerticalOffsetMovesHeights()
        {
            // NZVD2009_To_One_Tree_Point_1: a 0.06 m offset.
            PeVerttran vt = PeFactory.verttran(4441);
            double[] h = { 10.0 };
            // The vertical systems argument is null; heights shift by +0.06 m in place, and the
            // inverse takes the offset off again.
            Assert.Equal(1, PeVTTransformations.vert1ToVert2(vt, 1, null, h));
            Assert.Equal(10.06, h[0], 9);
            PeVTTransformations.vert2ToVert1(vt, 1, null, h);
            Assert.Equal(10.0, h[0], 9);
        }

        [Fact]
        public void TransformationListFollowsDataExtent()
        {
            PeGeogcs nad27 = PeFactory.geogcs(4267), wgs = PeFactory.geogcs(4326);
            PeInteger n = new PeInteger(5);
            // The extent is min longitude, min latitude, max longitude, max latitude: a one-degree
            // square in Alaska here and in Kansas below. The predicates skip null slots in the
            // returned array.
            PeGTlistExtendedEntry[] alaska = PeGTlistExtended.getGTlist(nad27, wgs, 1, 15, new PeGCSExtent(-150.0, 60.0, -149.0, 61.0), n);
            // Only the transformation suited to the extent may be offered: _7 for Alaska and _4
            // for Kansas, each excluding the other.
            Assert.Contains(alaska, e => e != null && e.getEntries()[0].getGeogtran().getName() == "NAD_1927_To_WGS_1984_7");
            Assert.DoesNotContain(alaska, e => e != null && e.getEntries()[0].getGeogtran().getName() == "NAD_1927_To_WGS_1984_4");
            n = new PeInteger(5);
            PeGTlistExtendedEntry[] kansas = PeGTlistExtended.getGTlist(nad27, wgs, 1, 15, new PeGCSExtent(-99.0, 38.0, -98.0, 39.0), n);
            Assert.Contains(kansas, e => e != null && e.getEntries()[0].getGeogtran().getName() == "NAD_1927_To_WGS_1984_4");
            Assert.DoesNotContain(kansas, e => e != null && e.getEntries()[0].getGeogtran().getName() == "NAD_1927_To_WGS_1984_7");

            PeInteger m = new PeInteger();
            // The plain list, which takes no extent, must include transformation 1173.
            PeGTlistEntry[] all = PeGTlist.getGTlist(nad27, wgs, 1, m);
            Assert.Contains(all, e => e.getGeogtran1().getCode() == 1173);
        }

        [Fact]
        public void VerticalTransformationNamingAnUnknownDatasetIsBuilt()
        {
            PeDatabase.init(null, 0);
            string dir = Path.Combine(Path.GetTempPath(), "pe-db-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            // NGVD29 to NAVD88 by VERTCON, its grid named without the Dataset_ prefix.
            File.WriteAllText(Path.Combine(dir, "verttran.txt"), "verttran, 210001, Test_VERTCON, 4267, 5702, 5703, 129658, 100047, vertcone.94\n");
            // Here the module is named by its objedit name, and no options are given.
            int id = PeDatabase.Open(PeDatabaseDef.parseDefstring("pe_db_objedit@" + dir, 0, 0));
            try
            {
                // The object must be built by code even though it names a dataset the library does
                // not know.
                Assert.Equal("Test_VERTCON", PeFactory.verttran(210001).getName());
            }
            finally
            {
                PeDatabase.Close(id);
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void TwoStepEntryInReverseRunsLastStepFirst()
        {
            // ED 1950 to WGS 1984 to NAD 1927; in reverse, NAD 1927 goes to WGS 1984 first.
            PeGeogtran ed50 = PeFactory.geogtran(1133), nad27 = PeFactory.geogtran(1173);
            // construct takes the two end systems, the steps in order from system 1 to system 2,
            // and the step count.
            PeGTlistExtendedEntry e = PeGTlistExtended.construct(PeFactory.geogcs(4230), PeFactory.geogcs(4267), new[] { ed50, nad27 }, 2);
            double[,] p = { { 10.0, 50.0 } }, q = { { 10.0, 50.0 } };
            Assert.Equal(1, PeGTlistExtended.geogToGeog(e, 1, p, null, PeDefs.PE_TRANSFORM_2_TO_1));
            // The reference path runs step 2 forward, then step 1 inverted. The entry run 2-to-1
            // must match it to 1e-9 degrees.
            PeGTTransformations.geog1ToGeog2(nad27, 1, q, null);
            PeGTTransformations.geog2ToGeog1(ed50, 1, q, null);
            Assert.Equal(q[0, 0], p[0, 0], 9);
            Assert.Equal(q[0, 1], p[0, 1], 9);
        }

        [Fact]
        public void MercatorAuxiliarySphereConformalLeavesTheCallersParametersAlone()
        {
            // Two calls without constants on one parameter array: standard parallel 30, conformal type 3.
            var forward = typeof(PeProjcs).Assembly.GetType("ESRI.ArcGIS.PE.PePrjMercatorAuxiliarySphere")
                .GetMethod("forward", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic);
            // sph holds the semi-major axis and the eccentricity squared.
            double[] sph = { 6378137.0, 0.00669437999014 }, parm = new double[16];
            parm[3] = 30 * Math.PI / 180;
            parm[12] = 3;
            double[,] first = { { 0.2, 0.8 } }, second = { { 0.2, 0.8 } };
            forward.Invoke(null, new object[] { sph, parm, 1, first, null, null });
            forward.Invoke(null, new object[] { sph, parm, 1, second, null, null });
            // If forward rewrote parm[3], the second call would start from a different parallel.
            // The array must still hold 30°, and both calls must agree.
            Assert.Equal(30 * Math.PI / 180, parm[3], 12);
            Assert.Equal(first[0, 0], second[0, 0], 6);
            Assert.Equal(first[0, 1], second[0, 1], 6);
        }

        [Fact]
        public void TwoStepEntryFromGradsKeepsTheUnitOfEachStep()
        {
            // NTF (Paris) in grads to NTF in degrees, then NTF to WGS 1984.
            PeGeogtran paris = PeGeogtran.fromArgs("NTF_Paris_To_NTF", PeFactory.geogcs(4807), PeFactory.geogcs(4275), PeFactory.method(PeMethodDefs.PE_MTH_LONGITUDE_ROTATION), new PeParameter[0]);
            PeGeogtran ntf = PeFactory.geogtran(1193);
            PeGTlistExtendedEntry e = PeGTlistExtended.construct(PeFactory.geogcs(4807), PeFactory.geogcs(4326), new[] { paris, ntf }, 2);
            // The point is in the units of system 4807, which the comment above gives as grads.
            double[,] p = { { 0.5, 54.0 } }, q = { { 0.5, 54.0 } };
            Assert.Equal(1, PeGTlistExtended.geogToGeog(e, 1, p, null, PeDefs.PE_TRANSFORM_1_TO_2));
            // The reference applies each step forward in turn; the entry must match to 1e-9 in the
            // end system's units.
            PeGTTransformations.geog1ToGeog2(paris, 1, q, null);
            PeGTTransformations.geog1ToGeog2(ntf, 1, q, null);
            Assert.Equal(q[0, 0], p[0, 0], 9);
            Assert.Equal(q[0, 1], p[0, 1], 9);
            // Running the entry 2-to-1 must return the starting point to 1e-7.
            PeGTlistExtended.geogToGeog(e, 1, p, null, PeDefs.PE_TRANSFORM_2_TO_1);
            Assert.Equal(0.5, p[0, 0], 7);
            Assert.Equal(54.0, p[0, 1], 7);
        }
    }
}
