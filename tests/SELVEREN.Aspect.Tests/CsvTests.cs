/*
 * Sends catalog data through CSV files and back, and checks the row layout of the project export.
 * ImportDirectory reads every CSV in a folder synchronously. Exports and the single-file importer
 * run as background workers, which RunToCompletion starts and waits for. Bad rows are skipped and
 * collected in Errors instead of stopping the import, so the tests check that list. Each catalog
 * test works in its own temporary folder and deletes it in finally.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.BackgroundIo;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog.Csv;
using SELVEREN.Aspect.Projects.Csv;
using Xunit;

namespace SELVEREN.Aspect.Tests
{
    public class CsvTests
    {
        /// <summary>
        /// The handler is attached before the worker starts, so a quick finish is still caught; the
        /// assert fails if WorkCompleted has not fired within two minutes.
        /// </summary>
        private static void RunToCompletion(BackgroundIoBase worker)
        {
            using (var done = new ManualResetEvent(false))
            {
                worker.WorkCompleted += (s, e) => done.Set();
                worker.RunWorkerAsync();
                Assert.True(done.WaitOne(TimeSpan.FromMinutes(2)));
            }
        }

        [Fact]
        public void CatalogCsvImportReportsBadRowAndExportReadsBack()
        {
            // A new GUID for each run keeps runs from sharing files.
            var folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            try
            {
                // The part type and geometry columns come first, then the categories; the F:
                // prefix gives the extra info field Pressure with type "number", and the trailing
                // I: column is empty in every row.
                File.WriteAllText(Path.Combine(folder, "Hydrants.csv"),
                    "Part Type,Geometry,Maker,Color,F:Pressure,I:\r\n" +
                    "Hydrant,Point,Acme,Red,number,\r\n" +
                    "Hydrant,Circle,Acme,Blue,number,\r\n" +
                    "Hydrant,Point,Brand,Yellow,number,\r\n" +
                    "Main,Line,Acme,,number,\r\n");
                using (var catalog = new TestCatalog("Imported"))
                {
                    var importer = new CatalogCsvImporter(catalog.Storage, false);
                    // Failures are checked through the Errors list; this handler only subscribes
                    // to the event.
                    importer.ErrorOccured += (s, e) => { };
                    importer.ImportDirectory(folder);

                    // Of the four rows, only the one with Circle geometry is rejected, which
                    // leaves two hydrants and one main; the type "number" is stored as Int.
                    var error = Assert.Single(importer.Errors);
                    Assert.Contains("Geometry Type", error.Message);
                    Assert.Equal(2, catalog.Storage.GetListOfParts("Hydrant").Count);
                    Assert.Single(catalog.Storage.GetListOfParts("Main"));
                    Assert.Equal(AttributeDataType.Int, catalog.Storage.GetAdditionalInfoFields("Hydrant").Single(f => f.FieldName == "Pressure").AttributeDataType);

                    var exporter = new CatalogCsvExporter(catalog.Storage, "Exported.csv", folder);
                    exporter.ErrorOccured += (s, e) => { };
                    RunToCompletion(exporter);
                    Assert.Empty(exporter.Errors);
                    // The exporter writes into a subfolder named after the file without its
                    // extension.
                    var exported = Path.Combine(folder, "Exported");
                    Assert.True(File.Exists(Path.Combine(exported, CatalogCsvExporter.ObjectTypeFilename)));

                    using (var copy = new TestCatalog("Reimported"))
                    {
                        var reimporter = new CatalogCsvImporter(copy.Storage, false);
                        reimporter.ErrorOccured += (s, e) => { };
                        reimporter.ImportDirectory(exported);
                        Assert.Empty(reimporter.Errors);
                        Assert.Equal(new[] { "Hydrant", "Main" }, copy.Storage.GetListOfPartTypes().Select(t => t.Name).OrderBy(n => n));
                        Assert.Equal(2, copy.Storage.GetListOfParts("Hydrant").Count);
                        // Blue was on the rejected row and Main has no color, so only Red and
                        // Yellow remain for Hydrant.
                        Assert.Equal(new[] { "Red", "Yellow" }, copy.Storage.GetAvailableCategoryValues(new Features.Catalog.CatalogAttributeKey("Color", "Hydrant")).OrderBy(v => v));
                    }
                }
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }

        [Fact]
        public void CatalogCsvReimportSkipsDuplicatesAndKeepsTheCatalogWhenTheFileIsMissing()
        {
            var folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            try
            {
                File.WriteAllText(Path.Combine(folder, "Valves.csv"),
                    "Part Type,Geometry,Maker,Color,F:Pressure\r\n" +
                    "Valve,Point,Acme,Red,number\r\n" +
                    "Valve,Point,Brand,,number\r\n");
                using (var catalog = new TestCatalog("Reimported twice"))
                {
                    // The same file is imported twice; with CheckForDuplicates set, the second run
                    // adds nothing and reports no error, so there are two valves, not four.
                    for (var run = 0; run < 2; run++)
                    {
                        var importer = new CatalogCsvImporter(catalog.Storage, false) { CheckForDuplicates = true };
                        importer.ErrorOccured += (s, e) => { };
                        importer.ImportDirectory(folder);
                        Assert.Empty(importer.Errors);
                    }
                    Assert.Equal(2, catalog.Storage.GetListOfParts("Valve").Count);

                    // This constructor names one file in the folder and runs as a background
                    // worker; the file does not exist.
                    var missing = new CatalogCsvImporter(catalog.Storage, "Missing.csv", folder, true);
                    missing.ErrorOccured += (s, e) => { };
                    RunToCompletion(missing);
                    Assert.NotEmpty(missing.Errors);
                    // The failed import leaves the existing parts in place.
                    Assert.Equal(2, catalog.Storage.GetListOfParts("Valve").Count);
                }
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }

        [Fact]
        public void CatalogCsvExportKeepsValuesOfACategorySpelledWithOtherCase()
        {
            var folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            try
            {
                using (var catalog = new TestCatalog("Two spellings"))
                {
                    // Each file is imported from its own new subfolder into the same catalog, and
                    // the two spell the category with different case.
                    foreach (var file in new[] { "Part Type,Geometry,Color\r\nHydrant,Point,Red\r\n", "Part Type,Geometry,color\r\nMain,Line,Blue\r\n" })
                    {
                        var input = Path.Combine(folder, Guid.NewGuid().ToString("N"));
                        // CreateDirectory also creates the parent temporary folder, which the test
                        // never creates separately.
                        Directory.CreateDirectory(input);
                        File.WriteAllText(Path.Combine(input, "Parts.csv"), file);
                        var importer = new CatalogCsvImporter(catalog.Storage, false);
                        importer.ErrorOccured += (s, e) => { };
                        importer.ImportDirectory(input);
                        Assert.Empty(importer.Errors);
                    }

                    var exporter = new CatalogCsvExporter(catalog.Storage, "Exported.csv", folder);
                    exporter.ErrorOccured += (s, e) => { };
                    RunToCompletion(exporter);
                    Assert.Empty(exporter.Errors);
                    // The exported file must hold the values of both rows, whichever case the
                    // category was spelled in.
                    var objects = File.ReadAllLines(Path.Combine(folder, "Exported", "Exported.csv"));
                    Assert.Contains(objects, line => line.Contains("Hydrant") && line.Contains("Red"));
                    Assert.Contains(objects, line => line.Contains("Main") && line.Contains("Blue"));
                }
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }

        [Fact]
        public void ProjectCsvExportHasOneRowPerFeatureWithPositionAndAttributes()
        {
            using (var test = new TestProject("Csv export"))
            using (var project = test.Open())
            {
                var storage = project.Storage;
                // The layer's type name, Valve, fills column 1 of the row.
                var layer = TestProject.AddLayer(storage, "Valve");
                // Web Mercator of longitude -117.1956, latitude 34.0564.
                var feature = new SpatialFeature(layer, DataStorage.Key.Empty, new Point(-13046154.5, 4036377.7));
                storage.Add(feature);
                storage.Add(feature, new StringAttribute("State", "Open"));
                storage.Add(feature, new FeatureLabel { Text = "V1", Color = "#000000", FontSize = 8 });

                var payload = new ProjectCsvExporter(storage).GetCsvPayload();
                Assert.Contains("State", payload.Header);
                var row = Assert.Single(payload.Data);
                Assert.Equal("Valve", row[1]);
                Assert.Equal("V1", row[4]);
                // Columns 5 and 6 hold latitude and longitude in degrees, converted from the
                // feature's projected point; they are parsed in the invariant culture and compared
                // to three decimal places.
                Assert.Equal(34.0564, double.Parse(row[5], System.Globalization.CultureInfo.InvariantCulture), 3);
                Assert.Equal(-117.1956, double.Parse(row[6], System.Globalization.CultureInfo.InvariantCulture), 3);
                // The State attribute column is found by its position in the header.
                Assert.Equal("Open", row[payload.Header.IndexOf("State")]);
            }
        }
    }
}
