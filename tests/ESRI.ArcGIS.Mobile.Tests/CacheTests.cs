/*
 * Builds a one-layer cache from a hand-written schema file in a temp folder. It then works that
 * cache through the FeatureCaching classes (open, add, query, change, delete, cancel) and reopens
 * the same folder with the MobileServices classes to check that both read the same data.
 * WriteCache and Add are shared helpers, and each test that opens a cache writes the schema first,
 * since a folder without it fails to open. xUnit builds a new instance for each test, so each test
 * gets its own Guid-named folder, removed in Dispose.
 */
using System;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Text;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using Xunit;
using Point = ESRI.ArcGIS.Mobile.Geometries.Point;

namespace ESRI.ArcGIS.Mobile.Tests
{
    /// <summary>
    /// A local cache written in a folder (its schema, as the cache engine keeps it): opened,
    /// edited, queried and saved through the 10.x classes, then read by the 9.3 ones.
    /// </summary>
    public class CacheTests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "CacheTests-" + Guid.NewGuid().ToString("N"));

        public void Dispose()
        {
            try
            {
                // The recursive delete removes the schema and whatever the engine wrote beside it;
                // IOException, which covers a folder that was never created, is swallowed so
                // cleanup does not fail the test.
                Directory.Delete(_folder, true);
            }
            catch (IOException)
            {
            }
        }

        /// <summary>A cache with one editable point layer, Poles (id, global id, name, height).</summary>
        internal static void WriteCache(string folder, int version)
        {
            string coordinateSystem;
            // The coordinate system text is read from the spatial reference built from 32632,
            // which is disposed right after.
            using (SpatialReference utm = SpatialReference.Create(32632))
            {
                coordinateSystem = utm.CoordinateSystemString;
            }
            Directory.CreateDirectory(folder);
            // JsonConvert.ToString quotes and escapes the coordinate system text so it sits in the
            // JSON as a string. The version is written as a bare number: tests pass 14 for a cache
            // the engine opens and 5 for one it refuses. Field and geometry types are the engine's
            // numeric codes.
            File.WriteAllText(Path.Combine(folder, "MapSchema.bin"),
                "{\"MapName\":\"Network\",\"Version\":" + version + ",\"CoordinateSystem\":" + Newtonsoft.Json.JsonConvert.ToString(coordinateSystem) + "," +
                "\"FullExtent\":[0,0,1000,1000],\"Layers\":[{\"Id\":0,\"Name\":\"Poles\",\"GeometryType\":1,\"EditingType\":3," +
                "\"FidField\":\"OBJECTID\",\"GlobalIdField\":\"GLOBALID\",\"Fields\":[" +
                "{\"Name\":\"OBJECTID\",\"Type\":6,\"Editable\":false,\"Nullable\":false}," +
                "{\"Name\":\"GLOBALID\",\"Type\":11,\"Editable\":false}," +
                "{\"Name\":\"NAME\",\"Type\":4,\"Length\":20}," +
                "{\"Name\":\"HEIGHT\",\"Type\":3}]}]}", Encoding.UTF8);
        }

        internal static void Add(FeatureDataTable table, double x, double y, string name, double height)
        {
            // Only the geometry, NAME and HEIGHT are set; OBJECTID and GLOBALID are not editable
            // in the schema and are left to the cache.
            FeatureDataRow row = table.NewRow();
            row.Geometry = new Point(x, y);
            row["NAME"] = name;
            row["HEIGHT"] = height;
            table.Rows.Add(row);
        }

        [Fact]
        public void CacheIsEditedQueriedAndKeptAcrossOpenings()
        {
            WriteCache(_folder, 14);
            using (MobileCache cache = new MobileCache(_folder))
            {
                cache.Open();
                FeatureSource poles = cache.FeatureSources["Poles"];
                Assert.Equal(0, poles.GetFeatureCount());

                FeatureDataTable table = poles.GetDataTable();
                Add(table, 100, 100, "North", 9);
                Add(table, 800, 800, "South", 12);
                Add(table, 120, 90, "West", 7);
                Assert.Equal(3, poles.SaveEdits(table));

                // Where clause and extent together.
                FeatureDataTable near = poles.GetDataTable(new FeatureCaching.QueryFilter(new Envelope(0, 0, 200, 200), GeometricRelationshipType.Intersect, "HEIGHT > 8"));
                // With extent 0,0 to 200,200 and HEIGHT > 8, North (100,100, height 9) passes both
                // tests, West (120,90) lies inside but is only 7 high, and South (800,800) lies
                // outside.
                Assert.Equal(new[] { "North" }, near.Rows.Cast<FeatureDataRow>().Select(r => (string)r["NAME"]).ToArray());

                // A change and a delete of features only added here leave added features.
                FeatureDataTable all = poles.GetDataTable(new FeatureCaching.QueryFilter());
                all.Rows.Cast<FeatureDataRow>().Single(r => (string)r["NAME"] == "North")["HEIGHT"] = 10.5;
                all.Rows.Cast<FeatureDataRow>().Single(r => (string)r["NAME"] == "West").Delete();
                // Two rows are saved: the height change and the delete.
                Assert.Equal(2, poles.SaveEdits(all));
                // North was changed and West deleted while both were still only added, so North
                // stays added and West is gone rather than counted as deleted, which leaves North
                // and South.
                Assert.Equal(2, poles.GetFeatureCount(EditState.Added));
                Assert.True(poles.HasEdits);
            }

            // Reopened by the 9.3 classes over the same folder.
            using (MobileServices.MobileCache cache = new MobileServices.MobileCache(_folder))
            {
                cache.Open();
                MobileServices.FeatureLayer poles = cache.FeatureLayers["Poles"];
                MobileServices.FeatureDataTable table = poles.GetDataTable(new Mobile.QueryFilter("NAME = 'North'", false));
                // The change saved through the FeatureCaching classes is what the 9.3 reader sees.
                Assert.Equal(10.5, (double)table.Rows[0]["HEIGHT"]);
                Assert.Equal(2, poles.GetFeatureCount(MobileServices.EditState.Added));
            }
        }

        [Fact]
        public void SchemaTableOrdinalsMatchTheReaderColumns()
        {
            WriteCache(_folder, 14);
            using (MobileCache cache = new MobileCache(_folder))
            {
                cache.Open();
                using (FeatureDataReader reader = cache.FeatureSources["Poles"].GetDataReader(new FeatureCaching.QueryFilter()))
                {
                    foreach (DataRow row in reader.GetSchemaTable().Rows)
                    {
                        // For every schema row, the ordinal it reports must equal what GetOrdinal
                        // finds for its name.
                        Assert.Equal(reader.GetOrdinal((string)row[SchemaTableColumn.ColumnName]), (int)row[SchemaTableColumn.ColumnOrdinal]);
                    }
                }
            }

            using (MobileServices.MobileCache cache = new MobileServices.MobileCache(_folder))
            {
                cache.Open();
                using (MobileServices.FeatureDataReader reader = cache.FeatureLayers["Poles"].GetDataReader(new Mobile.QueryFilter()))
                {
                    foreach (DataRow row in reader.GetSchemaTable().Rows)
                    {
                        // The same ordinal check on the MobileServices reader over the same
                        // folder.
                        Assert.Equal(reader.GetOrdinal((string)row[SchemaTableColumn.ColumnName]), (int)row[SchemaTableColumn.ColumnOrdinal]);
                    }
                }
            }
        }

        [Fact]
        public void CancelEditsOfATableWithADeletedRow()
        {
            WriteCache(_folder, 14);
            using (MobileCache cache = new MobileCache(_folder))
            {
                cache.Open();
                FeatureSource poles = cache.FeatureSources["Poles"];
                FeatureDataTable table = poles.GetDataTable();
                Add(table, 100, 100, "North", 9);
                Add(table, 800, 800, "South", 12);
                Assert.Equal(2, poles.SaveEdits(table));

                FeatureDataTable all = poles.GetDataTable(new FeatureCaching.QueryFilter());
                all.Rows.Cast<FeatureDataRow>().Single(r => (string)r["NAME"] == "North").Delete();
                // CancelEdits is expected to clear every edit of the source, including the two
                // adds already saved, not only the pending delete.
                poles.CancelEdits(all);
                Assert.False(poles.HasEdits);
            }
        }

        [Fact]
        public void MissingOrRefusedCacheFolderDoesNotOpen()
        {
            using (MobileCache missing = new MobileCache(_folder))
            {
                // With no folder at all, Open throws FileNotFoundException and leaves the cache
                // closed.
                Assert.Throws<FileNotFoundException>(() => missing.Open());
                Assert.False(missing.IsOpen);
            }

            // A cache of a version the engine does not read.
            WriteCache(_folder, 5);
            using (MobileCache old = new MobileCache(_folder))
            {
                // A readable schema of version 5 is refused with the invalid-version message.
                IOException error = Assert.Throws<IOException>(() => old.Open());
                Assert.Equal(Properties.Resources.IOException_InvalidFileVersion, error.Message);
            }

            // Overwrites the schema in the same folder with text that is not JSON.
            File.WriteAllText(Path.Combine(_folder, "MapSchema.bin"), "not a schema");
            using (MobileCache corrupted = new MobileCache(_folder))
            {
                IOException error = Assert.Throws<IOException>(() => corrupted.Open());
                Assert.Equal(Properties.Resources.IOException_CorruptedFile, error.Message);
                Assert.False(corrupted.IsOpen);
            }
        }
    }
}
