/*
 * Runs each exporter and the KML importer from start to finish on projects built by TestProject,
 * then checks what lands on disk or in a second project. Every test goes through Run, which sets
 * the folder and file name, collects each ErrorOccured report and blocks until WorkCompleted, so
 * the assertions only see finished output. Geodatabases are read back through OGR, shapefiles
 * through NetTopologySuite's reader and zips through ZipFile. KML and KMZ are checked by importing
 * them into an empty project and querying its storage. Two tests reach the importer's private
 * bounds field and its widening method by reflection.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using OSGeo.OGR;
using SELVEREN.Aspect.BackgroundIo;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects.Csv;
using SELVEREN.Aspect.Symbology;
using Xunit;
using Envelope = ESRI.ArcGIS.Client.Geometry.Envelope;
using NtsShapefile = NetTopologySuite.IO.Esri.Shapefile;

namespace SELVEREN.Aspect.GdbExporterApp.Tests
{
    /// <summary>
    /// The exporters and the KML importer run as the programs run them: on their background worker, with the
    /// folder and file name set, until WorkCompleted.
    /// </summary>
    public class ExportTests
    {
        /// <summary>Runs the worker to its end; returns the errors it reported.</summary>
        private static List<BackgroundIoErrorArgs> Run(BackgroundIoBase worker, string folder, string fileName)
        {
            // Reports arrive through the event rather than as exceptions, so they are gathered
            // here and each caller decides which ones it accepts.
            var errors = new List<BackgroundIoErrorArgs>();
            // WorkCompleted sets this event, and waiting on it turns the asynchronous run into a
            // call that returns only after the worker ends.
            var done = new ManualResetEventSlim();
            worker.DirectoryName = folder;
            worker.Filename = fileName;
            // Both handlers are attached before RunWorkerAsync, so no report or completion raised
            // early is missed.
            worker.ErrorOccured += (s, e) => errors.Add(e);
            worker.WorkCompleted += (s, e) => done.Set();
            worker.RunWorkerAsync();
            // The two-minute limit fails the test instead of hanging the run if WorkCompleted is
            // never raised.
            Assert.True(done.Wait(TimeSpan.FromMinutes(2)), "the worker did not finish");
            return errors;
        }

        /// <summary>
        /// Joins the messages so that a failed assertion shows every reported error, not just a
        /// false.
        /// </summary>
        private static string Messages(IEnumerable<BackgroundIoErrorArgs> errors) => string.Join("; ", errors.Select(e => e.Message));

        [Fact]
        public void GeodatabaseExport_WritesEachPartTypeAsAFeatureClass()
        {
            using (var test = new TestProject(withContent: true))
            {
                // The file name Site.gdb becomes a geodatabase inside the test folder, and it is
                // opened below by the same path.
                var errors = Run(new GdbExporter(test.Storage), test.Folder, "Site.gdb");
                // Photos have no column in a geodatabase: each is reported, the rest is written.
                Assert.True(errors.All(e => e.Message.StartsWith("Unexpected data type Photo")), Messages(errors));

                // Opened read-only (update flag 0), and GetFeatureCount(1) forces an exact count.
                // The expected counts are the two poles, the two-part fence as one feature, and
                // the field.
                using (DataSource gdb = Ogr.Open(Path.Combine(test.Folder, "Site.gdb"), 0))
                {
                    Assert.Equal(2, gdb.GetLayerByName("Poles").GetFeatureCount(1));
                    Assert.Equal(1, gdb.GetLayerByName("Fences").GetFeatureCount(1));
                    Assert.Equal(1, gdb.GetLayerByName("Fields").GetFeatureCount(1));
                }
            }
        }

        [Fact]
        public void GeodatabaseExport_OverAnEarlierOne_IsRefusedUnlessOverwriteIsSet()
        {
            using (var test = new TestProject(withContent: true))
            {
                // The first export creates Site.gdb. Its errors are ignored because only its
                // output matters here.
                Run(new GdbExporter(test.Storage), test.Folder, "Site.gdb");

                var errors = Run(new GdbExporter(test.Storage), test.Folder, "Site.gdb");
                // Without Overwrite, the second run reports exactly this one error.
                Assert.Equal(new[] { "Export failed: file already exists" }, errors.Select(e => e.Message));

                errors = Run(new GdbExporter(test.Storage) { Overwrite = true }, test.Folder, "Site.gdb");
                Assert.True(errors.All(e => e.Message.StartsWith("Unexpected data type Photo")), Messages(errors));
                // There are still three layers after overwriting, one per part type.
                using (DataSource gdb = Ogr.Open(Path.Combine(test.Folder, "Site.gdb"), 0))
                    Assert.Equal(3, gdb.GetLayerCount());
            }
        }

        [Fact]
        public void ShapefileExport_OverAnEarlierOne_ZipsOnlyTheNewShapefile()
        {
            using (var test = new TestProject(withContent: true))
            {
                // The second export writes into the same Site folder that the first one filled.
                Run(new ShapeFileExporter(test.Storage), test.Folder, "Site");
                var errors = Run(new ShapeFileExporter(test.Storage) { Overwrite = true }, test.Folder, "Site");
                Assert.True(errors.Count == 0, Messages(errors));
                // Each extension appears exactly once, so files left by the first export must not
                // be zipped again beside the new ones.
                using (ZipArchive zip = ZipFile.OpenRead(Path.Combine(test.Folder, "Site", "Poles.zip")))
                    Assert.Equal(new[] { ".cpg", ".dbf", ".prj", ".shp", ".shx" }, zip.Entries.Select(e => Path.GetExtension(e.Name)).OrderBy(x => x));
            }
        }

        [Fact]
        public void ShapefileExport_ZipsOneShapefilePerPartTypeWithItsAttributes()
        {
            using (var test = new TestProject(withContent: true))
            {
                // Unlike the geodatabase export, no error is expected here, photos included.
                var errors = Run(new ShapeFileExporter(test.Storage), test.Folder, "Site");
                Assert.True(errors.Count == 0, Messages(errors));

                string folder = Path.Combine(test.Folder, "Site");
                // Each part type gets its own zip, named after the type and holding the five files
                // of one shapefile.
                foreach (string name in new[] { "Poles", "Fences", "Fields" })
                {
                    using (ZipArchive zip = ZipFile.OpenRead(Path.Combine(folder, name + ".zip")))
                        Assert.Equal(new[] { ".cpg", ".dbf", ".prj", ".shp", ".shx" }, zip.Entries.Select(e => Path.GetExtension(e.Name)).OrderBy(x => x));
                }
                // The unzipped shapefiles stay next to the zips in the Site folder and are read
                // from there.
                var poles = NtsShapefile.ReadAllFeatures(Path.Combine(folder, "Poles.shp"));
                // The values are sorted because the order in which features are written is not
                // asserted.
                Assert.Equal(new[] { "Owner 0", "Owner 1" }, poles.Select(p => (string)p.Attributes["Owner"]).OrderBy(x => x));
                Assert.Equal(new[] { "P0", "P1" }, poles.Select(p => (string)p.Attributes["Label"]).OrderBy(x => x));
                var field = NtsShapefile.ReadAllFeatures(Path.Combine(folder, "Fields.shp")).Single();
                Assert.Equal(2.5, Convert.ToDouble(field.Attributes["Yield"]));
                // The 100 m square minus its 10 m hole gives 10000 - 100 = 9900 square metres,
                // compared to three decimals.
                Assert.Equal(100 * 100 - 10 * 10, field.Geometry.Area, 3);
                // The fence's two parts come back as a line of two geometries.
                Assert.Equal(2, NtsShapefile.ReadAllFeatures(Path.Combine(folder, "Fences.shp")).Single().Geometry.NumGeometries);
            }
        }

        [Fact]
        public void KmzExport_ImportedIntoAnotherProject_GivesThePartTypesAndFeaturesBack()
        {
            using (var source = new TestProject(withContent: true))
            using (var target = new TestProject(withContent: false))
            {
                // ExportAsKmz makes the exporter write zipped KML under the given name.
                var errors = Run(new KmlExporter(source.Storage) { ExportAsKmz = true }, source.Folder, "Site.kmz");
                Assert.True(errors.Count == 0, Messages(errors));

                // The importer reads from the source's folder but writes into the empty target
                // project.
                errors = Run(new KmlImporter(target.Storage), source.Folder, "Site.kmz");
                Assert.True(errors.Count == 0, Messages(errors));

                // Part types are matched by name because their keys in the target are new.
                var types = target.Storage.GetFeatureLayerList().ToDictionary(t => t.Name);
                Assert.Equal(new[] { "Fences", "Fields", "Poles" }, types.Keys.OrderBy(x => x));
                var poles = target.Storage.GetFeatureListByType(types["Poles"].LayerKey);
                Assert.Equal(2, poles.Count);
                Assert.Equal(new[] { "P0", "P1" }, poles.Select(p => target.Storage.GetFeatureLabel(p.Key).Text).OrderBy(x => x));
                // The pole with the smaller X was built with i = 0, so it must carry Owner 0.
                Assert.Equal("Owner 0", target.Storage.GetAttributeByName<StringAttribute>(poles.OrderBy(p => ((ESRI.ArcGIS.Mobile.Geometries.Point)p.Geometry).X).First().Key, "Owner").Value);
                var field = (ESRI.ArcGIS.Mobile.Geometries.Polygon)target.Storage.GetFeatureListByType(types["Fields"].LayerKey).Single().Geometry;
                // The two parts are the field's outer ring and its hole.
                Assert.Equal(2, field.PartCount);
            }
        }

        [Fact]
        public void KmzExport_OfAPoleWithALabelColour_ImportedIntoAnotherProject_GivesThePolesBack()
        {
            using (var source = new TestProject(withContent: true))
            using (var target = new TestProject(withContent: false))
            {
                // Only poles have labels, so the first non-null label found belongs to a pole.
                var label = source.Storage.GetFeatureList().Select(p => source.Storage.GetFeatureLabel(p.Key)).First(l => l != null);
                label.Color = "#FFFF0000";
                // The colour is stored before the export because the exporter reads from storage.
                source.Storage.Modify(label);
                var errors = Run(new KmlExporter(source.Storage) { ExportAsKmz = true }, source.Folder, "Site.kmz");
                Assert.True(errors.Count == 0, Messages(errors));

                errors = Run(new KmlImporter(target.Storage), source.Folder, "Site.kmz");
                Assert.True(errors.Count == 0, Messages(errors));
                var poles = target.Storage.GetFeatureLayerList().Single(t => t.Name == "Poles");
                // Both poles must come back even though one label now has a colour.
                Assert.Equal(2, target.Storage.GetFeatureListByType(poles.LayerKey).Count);
            }
        }

        [Fact]
        public void KmlImport_OfADocumentWithoutPlacemarks_EndsWithoutErrorAndWithoutBounds()
        {
            using (var target = new TestProject(withContent: false))
            {
                // A valid KML document with no placemark in it.
                File.WriteAllText(Path.Combine(target.Folder, "Empty.kml"), "<kml xmlns=\"http://www.opengis.net/kml/2.2\"><Document></Document></kml>");
                var importer = new KmlImporter(target.Storage);
                object result = null;
                // Subscribed before Run so that it is in place to capture the worker's result
                // dictionary when the worker completes.
                importer.WorkCompleted += (s, e) => result = e.Result;

                var errors = Run(importer, target.Folder, "Empty.kml");
                Assert.True(errors.Count == 0, Messages(errors));
                // With no coordinate seen, the result's Bounds entry is null.
                Assert.Null(((Dictionary<string, object>)result)["Bounds"]);
            }
        }

        [Fact]
        public void KmlImport_OfAFileAnotherReaderHoldsOpen_ImportsItsPlacemark()
        {
            using (var target = new TestProject(withContent: false))
            {
                string path = Path.Combine(target.Folder, "Pole.kml");
                File.WriteAllText(path, "<kml xmlns=\"http://www.opengis.net/kml/2.2\"><Placemark><name>P0</name><Point><coordinates>-81,42</coordinates></Point></Placemark></kml>");

                List<BackgroundIoErrorArgs> errors;
                // The read handle stays open for the whole import, so the import succeeds only if
                // it opens the file while sharing it with that reader.
                using (File.OpenRead(path))
                    errors = Run(new KmlImporter(target.Storage), target.Folder, "Pole.kml");
                Assert.True(errors.Count == 0, Messages(errors));
                // A plain placemark with no style becomes a part type named after the placemark
                // itself.
                Assert.Equal("P0", target.Storage.GetFeatureLayerList().Single().Name);
            }
        }

        [Fact]
        public void KmlImport_OfAnAspectPlacemarkWhoseStyleIsOnlyReferencedByUrl_GivesThePartTypeOfTheStyleId()
        {
            using (var target = new TestProject(withContent: false))
            {
                // Ids as the KML exporter packs them: name length, name and catalog id; feature id and client id.
                string Packed(IEnumerable<byte> bytes) => "_" + Convert.ToBase64String(bytes.ToArray()).Replace('+', '-').Replace('/', '.').Replace('=', '_');
                // BitConverter.GetBytes(5) gives the length of "Poles" as a four-byte integer,
                // followed by the name's UTF-8 bytes and a random Guid. Packed base64-encodes the
                // bytes, swaps '+', '/' and '=' for '-', '.' and '_', and prefixes an underscore.
                string styleId = Packed(BitConverter.GetBytes(5).Concat(Encoding.UTF8.GetBytes("Poles")).Concat(Guid.NewGuid().ToByteArray()));
                // Packed the same way from a four-byte 1 and one random Guid.
                string identifier = Packed(BitConverter.GetBytes(1).Concat(Guid.NewGuid().ToByteArray()));
                // The Style element is empty, so the part type's name can come only from the
                // packed style id that the styleUrl points at.
                File.WriteAllText(Path.Combine(target.Folder, "Poles.kml"), "<kml xmlns=\"http://www.opengis.net/kml/2.2\" hint=\"EvvaBexKmlExporterV1.0\"><Document>" +
                    "<Style id=\"" + styleId + "\"/><Placemark><name>P0</name><styleUrl>#" + styleId + "</styleUrl>" +
                    "<ExtendedData><Data name=\"PackedIdentifier\"><value>" + identifier + "</value></Data></ExtendedData>" +
                    "<Point><coordinates>-81,42</coordinates></Point></Placemark></Document></kml>");

                var errors = Run(new KmlImporter(target.Storage), target.Folder, "Poles.kml");
                Assert.True(errors.Count == 0, Messages(errors));
                var poles = target.Storage.GetFeatureLayerList().Single();
                // The part type is named Poles from the style id, while the placemark's name P0
                // becomes the label.
                Assert.Equal("Poles", poles.Name);
                Assert.Equal("P0", target.Storage.GetFeatureLabel(target.Storage.GetFeatureListByType(poles.LayerKey).Single().Key).Text);
            }
        }

        [Fact]
        public void KmlImport_OfPlacemarksWithIconsOnAWebServer_GivesEachPartTypeItsIcon()
        {
            // A local server gives the icon; more placemarks than the client's two connections to a host.
            var port = new TcpListener(IPAddress.Loopback, 0);
            // Listening on port 0 lets the system pick a free port. The listener is stopped at
            // once so that HttpListener can take the same port.
            port.Start();
            string address = "http://localhost:" + ((IPEndPoint)port.LocalEndpoint).Port + "/";
            port.Stop();
            byte[] icon;
            // A 4x4 PNG held in memory and served for every request.
            using (var bitmap = new Bitmap(4, 4))
            using (var png = new MemoryStream())
            {
                bitmap.Save(png, ImageFormat.Png);
                icon = png.ToArray();
            }
            using (var server = new HttpListener { Prefixes = { address } })
            using (var target = new TestProject(withContent: false))
            {
                server.Start();
                // Answers each request with the PNG until disposing the listener makes GetContext
                // throw. As a background thread, it cannot keep the test process alive.
                new Thread(() =>
                {
                    try
                    {
                        while (true)
                        {
                            HttpListenerContext context = server.GetContext();
                            context.Response.ContentType = "image/png";
                            // Sends the whole icon as the body and closes the response without
                            // waiting for the flush.
                            context.Response.Close(icon, false);
                        }
                    }
                    catch (Exception) { /* the server stopped */ }
                }) { IsBackground = true }.Start();
                // Three placemarks at latitudes 42, 43 and 44, each with its own inline style
                // pointing at the same icon URL.
                string placemarks = string.Concat(Enumerable.Range(0, 3).Select(i => "<Placemark><name>P" + i + "</name><Style><IconStyle><Icon><href>" + address + "icon.png</href></Icon></IconStyle></Style>" +
                    "<Point><coordinates>-81," + (42 + i) + "</coordinates></Point></Placemark>"));
                File.WriteAllText(Path.Combine(target.Folder, "Poles.kml"), "<kml xmlns=\"http://www.opengis.net/kml/2.2\"><Folder>" + placemarks + "</Folder></kml>");

                var errors = Run(new KmlImporter(target.Storage), target.Folder, "Poles.kml");
                Assert.True(errors.Count == 0, Messages(errors));
                var types = target.Storage.GetFeatureLayerList();
                // One part type per placemark.
                Assert.Equal(3, types.Count);
                // All three part types must end with a user-defined symbol, so none of the three
                // downloads may be left out.
                Assert.All(types, type => Assert.Equal(SymbolType.UserDefined, target.Storage.GetSymbolSettings(type.SymbolSettingsKey).SymbolType));
            }
        }

        [Fact]
        public void KmlImport_BoundsWidenedFromPlacemarksOnManyThreads_HoldEveryCoordinate()
        {
            // The placemarks of a folder or document are converted side by side and each coordinate widens the
            // bounds: here eight threads at once give each importer the coordinates 1..800 (and their negatives).
            MethodInfo updateBounds = typeof(KmlImporter).GetMethod("UpdateBounds", BindingFlags.Instance | BindingFlags.NonPublic);
            // Read back after the threads end to check each importer's envelope.
            FieldInfo bounds = typeof(KmlImporter).GetField("_bounds", BindingFlags.Instance | BindingFlags.NonPublic);
            // Two thousand importers repeat the race many times. Null storage is enough because
            // only the bounds are touched.
            var importers = Enumerable.Range(0, 2000).Select(n => new KmlImporter(null)).ToArray();
            var counters = new int[importers.Length];
            // The barrier releases all eight threads together on each importer, so their updates
            // overlap.
            var barrier = new Barrier(8);
            var threads = Enumerable.Range(0, 8).Select(t => new Thread(() =>
            {
                for (int n = 0; n < importers.Length; n++)
                {
                    // Binds the private method to this importer so the inner loop calls it
                    // directly rather than through reflection.
                    var update = (Action<ESRI.ArcGIS.Mobile.Geometries.Coordinate>)Delegate.CreateDelegate(typeof(Action<ESRI.ArcGIS.Mobile.Geometries.Coordinate>), importers[n], updateBounds);
                    barrier.SignalAndWait();
                    for (int i = 0; i < 100; i++)
                    {
                        // The shared counter gives each update a distinct value: 8 threads × 100
                        // updates yields exactly 1..800 per importer.
                        int v = Interlocked.Increment(ref counters[n]);
                        // X runs 1..800 and Y runs -1..-800, so the envelope must span X 1 to 800
                        // and Y -800 to -1. A lost update would leave a narrower range.
                        update(new ESRI.ArcGIS.Mobile.Geometries.Coordinate(v, -v));
                    }
                }
            })).ToList();
            threads.ForEach(t => t.Start());
            threads.ForEach(t => t.Join());

            foreach (var envelope in importers.Select(importer => (Envelope)bounds.GetValue(importer)))
            {
                Assert.Equal(new[] { 1d, -800d, 800d, -1d }, new[] { envelope.XMin, envelope.YMin, envelope.XMax, envelope.YMax });
            }
        }

        [Fact]
        public void ImageExport_WritesEachPhotoUnderItsPartTypeNamedByLabel()
        {
            using (var test = new TestProject(withContent: true))
            {
                // Given the name Site.images, photos land under a folder named Siteimages, with
                // one subfolder per part type.
                var errors = Run(new ImageExporter(test.Storage), test.Folder, "Site.images");
                Assert.True(errors.Count == 0, Messages(errors));

                string poles = Path.Combine(test.Folder, "Siteimages", "Poles");
                // Each photo file is named by its pole's label, with a .jpg extension.
                Assert.Equal(new[] { "P0.jpg", "P1.jpg" }, Directory.GetFiles(poles).Select(Path.GetFileName).OrderBy(x => x));
            }
        }
    }
}
