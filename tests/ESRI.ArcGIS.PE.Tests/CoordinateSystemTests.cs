/*
 * Checks the coordinate-system side of the library: objects built from codes and names, printed as
 * well-known text and parsed back, unit factors, synonyms, number formatting and an outside
 * database module. Expected strings are written out in full, so printed text must match character
 * for character, including parameter order and number format. The assembly attribute runs the
 * tests one at a time because some of them change process-wide state: the current culture, an
 * environment variable and open databases. PeDatabaseVector at the end is the module that the
 * cached-database test loads by assembly name.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.PE;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ESRI.ArcGIS.PE.Tests
{
    /// <summary>Jobs P1 and P2: coordinate systems by code and by well-known text.</summary>
    public class CoordinateSystemTests
    {
        /// <summary>
        /// The WGS 1984 geographic definition exactly as the library prints it. The projected
        /// expectations embed it, so a change in how a datum, spheroid or unit is printed breaks
        /// several tests at once. The degree factor is π/180.
        /// </summary>
        const string Wgs84 = "GEOGCS[\"GCS_WGS_1984\",DATUM[\"D_WGS_1984\",SPHEROID[\"WGS_1984\",6378137.0,298.257223563]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]]";

        [Fact]
        public void ProjectedSystemByCodePrintsItsDefinition()
        {
            PeProjcs utm = PeFactory.projcs(32633);
            // The expected text fixes the printed parameter order: false easting, false northing,
            // central meridian (15 for zone 33), scale factor, then latitude of origin.
            Assert.Equal("PROJCS[\"WGS_1984_UTM_Zone_33N\"," + Wgs84 + ",PROJECTION[\"Transverse_Mercator\"],"
                + "PARAMETER[\"False_Easting\",500000.0],PARAMETER[\"False_Northing\",0.0],PARAMETER[\"Central_Meridian\",15.0],"
                + "PARAMETER[\"Scale_Factor\",0.9996],PARAMETER[\"Latitude_Of_Origin\",0.0],UNIT[\"Meter\",1.0]]", utm.toString());
            Assert.Equal(PeType.PE_TYPE_GEOGCS, PeFactory.coordsys(4326).getType());
        }

        [Fact]
        public void UnitsConvertAndChangeOnACopy()
        {
            // A US vara is 33 1/3 US survey inches.
            Assert.Equal(33.333333, PeLinunit.getLinunitConversionFactorFromCodes(109015, 109009), 6);
            // Only the linear unit changes: the false easting is rescaled, the angular unit kept.
            PeProjcs feet = PeFactory.projcs(32633).cloneAlterUnits(PeFactory.linunit(9002), null);
            // The test expects parameter 0 to be the false easting: 500000 m / 0.3048 =
            // 1640416.6667 ft, compared to 6 places.
            Assert.Equal(500000.0 / 0.3048, feet.getParameters()[0].getValue(), 6);
            Assert.Equal("Degree", feet.getGeogcs().getUnit().getName());
        }

        [Fact]
        public void ReplacedCodeGivesTheCurrentSystem()
        {
            PeProjcs webMercator = PeFactory.projcs(102100);
            // Requesting code 102100 yields an object whose own code is 3857, so the returned code
            // can differ from the one asked for.
            Assert.Equal(3857, webMercator.getCode());
            Assert.Equal("WGS_1984_Web_Mercator_Auxiliary_Sphere", webMercator.getName());
        }

        [Fact]
        public void UnknownCodeGivesNull()
        {
            // Unknown codes give null rather than an exception, for coordinate systems and
            // transformations alike.
            Assert.Null(PeFactory.coordsys(999999));
            Assert.Null(PeFactory.geogtran(999999));
        }

        [Fact]
        public void WellKnownTextReadsAndPrintsBack()
        {
            string text = "PROJCS[\"Lambert\"," + Wgs84 + ",PROJECTION[\"Lambert_Conformal_Conic\"],PARAMETER[\"False_Easting\",0.0],"
                + "PARAMETER[\"False_Northing\",0.0],PARAMETER[\"Central_Meridian\",-96.0],PARAMETER[\"Standard_Parallel_1\",20.0],"
                + "PARAMETER[\"Standard_Parallel_2\",60.0],PARAMETER[\"Latitude_Of_Origin\",40.0],UNIT[\"Meter\",1.0]]";
            PeCoordsys cs = PeCoordsys.fromString(text);
            Assert.Equal(PeType.PE_TYPE_PROJCS, cs.getType());
            // Exact text equality shows that every value, including the negative central meridian,
            // survives parsing and printing unchanged. isEqual then checks that a second parse
            // gives an equal object.
            Assert.Equal(text, cs.toString());
            Assert.True(cs.isEqual(PeCoordsys.fromString(cs.toString())));
        }

        [Fact]
        public void BuiltInTablesGiveTheRightDatumAndUnits()
        {
            Assert.Equal("D_Peru96", PeFactory.geogcs(5373).getDatum().getName());
            // One US vara is 33 1/3 inches, 1/1.1811 m; a square vara is its square.
            Assert.Equal(1.0 / 1.1811, PeFactory.linunit(109015).getUnitFactor(), 12);
            // 1.1811² = 1.39499721, so a square vara is 1/1.39499721 ≈ 0.716847 square metres. The
            // same value must come from the unit object, the code-to-code conversion and the named
            // constant.
            Assert.Equal(1.0 / 1.39499721, PeFactory.areaunit(109462).getUnitFactor(), 12);
            Assert.Equal(1.0 / 1.39499721, PeAreaunit.getAreaunitConversionFactorFromCodes(109462, 109404), 12);
            Assert.Equal(1.0 / 1.39499721, PeAreaunitFactor.PE_AU_VARA_US_FACTOR, 12);
        }

        [Fact]
        public void SynonymWithWildcardAuthorityIsFound()
        {
            // The "*" authority lets the lookup match the synonym under any authority.
            PeFactorySynonym syn = PeFactorySynonym.lookupBySynonym(PeDefs.PE_TYPE_PROJCS, "Alaska_Albers_Equal_Area_Conic", "*");
            Assert.Equal("NAD_1983_Alaska_Albers", syn.getActName());
        }

        [Fact]
        public void LargeNumbersPrintAsNumbers()
        {
            // Assert.Equal with no precision is exact, so printing and reading back must keep
            // every bit of 1e25 and 1.5e-70.
            Assert.Equal(1e25, PeConvert.atod(PeConvert.dtoa(1e25)));
            Assert.Equal(1.5e-70, PeConvert.atod(PeConvert.dtoa(1.5e-70)));
        }

        [Fact]
        public void ArrayPrintsTextItReadsBackUnderACommaCulture()
        {
            CultureInfo before = CultureInfo.CurrentCulture;
            // fr-FR writes decimals with a comma, but the expected text uses dots, so printing
            // must not follow the current culture. The finally block restores the culture for the
            // tests that run after this one.
            CultureInfo.CurrentCulture = new CultureInfo("fr-FR");
            try
            {
                PeArray array = new PeArray("a", 2, new[] { 1.5, 2.25 });
                Assert.Equal("ARRAY[\"a\",2,1.5,2.25]", array.toString());
                Assert.True(array.isEqual(PeArray.fromString(array.toString())));
            }
            finally
            {
                CultureInfo.CurrentCulture = before;
            }
        }

        [Theory]
        [InlineData(PeProjectionDefs.PE_PRJ_MILLER_CYLINDRICAL)]
        [InlineData(PeProjectionDefs.PE_PRJ_IGAC_PLANO_CARTESIANO)]
        public void ProjectionDefaultsCountTheParametersFilled(int code)
        {
            // Sixteen slots leave room for the defaults. The returned count must equal the number
            // of slots actually filled, checked by counting the non-null ones.
            PeParameter[] parms = new PeParameter[16];
            int n = PeFactory.projection(code).getDefaults(parms);
            Assert.True(n > 0);
            Assert.Equal(parms.Count(p => p != null), n);
        }

        [Theory]
        [InlineData(PeDefs.PE_TYPE_SPHEROID, 7030)]
        [InlineData(PeDefs.PE_TYPE_DATUM, 6267)]
        [InlineData(PeDefs.PE_TYPE_GEOGTRAN, 1173)]
        [InlineData(PeDefs.PE_TYPE_VERTCS, 5703)]
        [InlineData(PeDefs.PE_TYPE_VERTTRAN, 5196)]
        [InlineData(PeDefs.PE_TYPE_HVCOORDSYS, 7406)]
        public void EveryObjectKindPrintsTextItReadsBack(int type, int code)
        {
            // factoryByType picks the object kind from its first argument. PeObject.fromString
            // must recognise each kind from its keyword and print the same text again.
            PeObject o = PeFactory.factoryByType(type, code);
            string text = o.toString();
            Assert.Equal(text, PeObject.fromString(text).toString());
        }

        [Theory]
        [InlineData("GEOGCS[\"x\",DATUM[\"D\",SPHEROID[\"S\",6378137.0,298.257223563]]")]
        [InlineData("GEOGCS")]
        [InlineData("GEOGCS[\"x\",UNIT[\"Degree\",0.0174532925199433]]")]
        [InlineData("SPHEROID[\"S\",6378137.0,298.257223563]")]
        public void MalformedTextGivesNull(string text)
        {
            // The cases are an unclosed bracket, a bare keyword, a geographic system with no
            // datum, and a complete spheroid, which is no coordinate system. Each must give null.
            Assert.Null(PeCoordsys.fromString(text));
        }

        [Fact]
        public void NameSearchOverTwoKindsFindsTheSecondKind()
        {
            // None is found among the first kind (geographic systems, datums, angular units).
            Assert.Equal(3857, PeFactory.fromName(PeType.PE_TYPE_COORDSYS, "WGS_1984_Web_Mercator_Auxiliary_Sphere").getCode());
            Assert.Equal("North_American_Vertical_Datum_1988", PeFactory.fromName(PeType.PE_TYPE_HVDATUM, "North_American_Vertical_Datum_1988").getName());
            Assert.Equal(9001, PeFactory.fromName(PeType.PE_TYPE_UNIT, "Meter").getCode());
        }

        [Fact]
        public void NameSearchInACachedOutsideDatabaseFindsTheRecord()
        {
            PeDatabase.init(null, 0);
            string dir = Path.Combine(Path.GetTempPath(), "pe-db-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            // A single datum record. Its code 206001 and name D_Cached are what the name search
            // below must return.
            File.WriteAllText(Path.Combine(dir, "datum.txt"), "datum, 206001, D_Cached, 7030\n");
            // The module is this assembly (its PeDatabaseVector below); loaddata and loadlazy cache datums, loaded at once.
            int id = PeDatabase.Open(PeDatabaseDef.parseDefstring("ESRI.ArcGIS.PE.Tests@" + dir + "(loaddata,loadlazy)", 0, 0));
            try
            {
                // The datum is found by name through the newly opened database, not through the
                // built-in tables.
                Assert.Equal(206001, PeFactory.fromName(PeType.PE_TYPE_DATUM, "D_Cached").getCode());
            }
            finally
            {
                // The database is closed before its directory is deleted, and the finally block
                // does both even when the assertion fails.
                PeDatabase.Close(id);
                Directory.Delete(dir, true);
            }
        }
    }
}

/// <summary>An outside database module, found by its assembly name; it reads objedit files.</summary>
public class PeDatabaseVector
{
    /// <summary>
    /// Hands back the objedit module's routine vector, so naming this assembly in a definition
    /// string makes it behave like that module.
    /// </summary>
    public PeDatabaseRoutineVector getVector()
    {
        return ESRI.ArcGIS.PE.DB.Objedit.PeDatabaseVector.getVector();
    }
}
