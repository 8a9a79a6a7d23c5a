/*
 * Drives the mobile geoprocessing tools end to end through a test host: CreateMobileMap builds a
 * cache folder from a map document, edits are saved straight into that cache, and
 * SynchronizeMobileCache sends them back to the document. Each test gets a tool from the host,
 * fills its parameter array by index and runs it. It then reads the outcome from the returned
 * messages through the helper methods, which turn them into error codes or per-position
 * descriptions. Steps within a test share the host's folder, map document and environment, so
 * later runs see the files and the overwrite setting left by earlier ones.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using Xunit;
using Point = ESRI.ArcGIS.Mobile.Geometries.Point;

namespace ESRI.ArcGIS.Mobile.GP.Tests
{
    public class MobileToolsTests
    {
        // The tools' message codes, as the host reports them.
        private const int ErrorOpeningMobileCache = 70004;
        private const int CacheDoesNotExist = 70005;
        private const int OutputAlreadyExists = 70006;
        private const int NotValidMxdFile = 70009;
        private const int MapDocDoesNotExist = 70010;

        private static IEnumerable<IGPMessage> All(IGPMessages messages)
        {
            // Reads messages by index from 0 to Count - 1, in order, so positions in the results
            // match message positions.
            return Enumerable.Range(0, messages.Count).Select(messages.GetMessage);
        }

        private static int[] Errors(IGPMessages messages)
        {
            // Only error messages count; an empty array means the run raised no error, whatever
            // warnings or info it wrote.
            return All(messages).Where(m => m.IsError()).Select(m => m.ErrorCode).ToArray();
        }

        /// <summary>
        /// The errors the tool's checks put on its parameters, by parameter.
        /// </summary>
        private static string[] ParameterErrors(IGPMessages messages)
        {
            // Each message keeps its place and non-errors become null, so the array lines up with
            // the parameters only when the run writes one message per parameter, as the
            // seven-entry expectations below assume.
            return All(messages).Select(m => m.IsError() ? m.Description : null).ToArray();
        }

        private static string Message(int code)
        {
            // Looks the text up through the message manager, so expected descriptions match what
            // the tools themselves write for that code.
            return new GPMessageManagerClass().GetMessage(code);
        }

        [Fact]
        public void CreateMobileMapMakesTheCacheThenSynchronizeSendsItsEditsToTheDocument()
        {
            using (GeoprocessingHost host = new GeoprocessingHost())
            {
                // The output folder must exist before the run; the tool writes Field.amp and a
                // MobileCache folder inside it.
                string output = Directory.CreateDirectory(Path.Combine(host.Folder, "Field")).FullName;
                IGPFunction2 create = host.Tool("CreateMobileMap");
                IArray parameters = create.ParameterInfo;
                GeoprocessingHost.Set(parameters, 0, host.MapDocument);
                GeoprocessingHost.Set(parameters, 1, output);

                GPMessagesClass messages = host.Run(create, parameters);

                Assert.Empty(Errors(messages));
                // A layer whose data could not be extracted is a warning.
                Assert.DoesNotContain(All(messages), m => m.Type == esriGPMessageType.esriGPMessageTypeWarning);
                Assert.Equal(host.ProjectTemplate, File.ReadAllBytes(Path.Combine(output, "Field.amp")));
                string cacheFolder = Path.Combine(output, "MobileCache");
                Assert.Equal(host.MapSchema, File.ReadAllBytes(Path.Combine(cacheFolder, "MapSchema.bin")));
                // Parameter 6 holds the output folder the tool reports back once it has run.
                Assert.Equal(output, GeoprocessingHost.Value(parameters, 6).GetAsText());

                // Run again: the cache is there, and is replaced only when output may be overwritten.
                Assert.Equal(new[] { OutputAlreadyExists }, Errors(host.Run(create, parameters)));
                // Turning overwrite on in the shared environment lets the same parameters run
                // again over the existing cache.
                host.Environment.OverwriteOutput = true;
                Assert.Empty(Errors(host.Run(create, parameters)));

                // Two parcels captured in the field.
                using (MobileCache cache = new MobileCache(cacheFolder))
                {
                    cache.Open();
                    FeatureSource parcels = cache.FeatureSources["Parcels"];
                    FeatureDataTable table = parcels.GetDataTable();
                    foreach (string owner in new[] { "Huber", "Moser" })
                    {
                        FeatureDataRow row = table.NewRow();
                        row.Geometry = new Point(11.5, 47.5);
                        row["OWNER"] = owner;
                        table.Rows.Add(row);
                    }
                    // SaveEdits returns the number of rows it wrote, here the two added points.
                    Assert.Equal(2, parcels.SaveEdits(table));
                }

                IGPFunction2 synchronize = host.Tool("SynchronizeMobileCache");
                IArray syncParameters = synchronize.ParameterInfo;
                GeoprocessingHost.Set(syncParameters, 0, host.MapDocument);
                GeoprocessingHost.Set(syncParameters, 1, cacheFolder);
                ((IGPMultiValue)GeoprocessingHost.Value(syncParameters, 4)).AddValue(new GPStringClass { Value = "Parcels" });

                GPMessagesClass synchronized = host.Run(synchronize, syncParameters);

                Assert.Empty(Errors(synchronized));
                Assert.DoesNotContain(All(synchronized), m => m.Type == esriGPMessageType.esriGPMessageTypeWarning);
                // The upload count is the last token of the message, so the two expected edits
                // show as a trailing " 2".
                Assert.Contains(All(synchronized), m => m.Description.StartsWith("Number of new features uploaded") && m.Description.EndsWith(" 2"));
                // The document took the edits, and has nothing new to send back, then or later.
                Assert.DoesNotContain(All(synchronized), m => m.Description.StartsWith("Number of features"));
                // A second run with unchanged parameters must find nothing to upload or download.
                synchronized = host.Run(synchronize, syncParameters);
                Assert.Empty(Errors(synchronized));
                Assert.DoesNotContain(All(synchronized), m => m.Description.StartsWith("Number of"));
                using (MobileCache cache = new MobileCache(cacheFolder))
                {
                    cache.Open();
                    FeatureSource parcels = cache.FeatureSources["Parcels"];
                    Assert.False(parcels.HasEdits);
                    // After upload the two features count as original rather than added, so the
                    // cache holds no pending edits.
                    Assert.Equal(2, parcels.GetFeatureCount(EditState.Original));
                }
                // Names are sorted so the check does not depend on the order the file system lists
                // them; after synchronizing, the cache folder holds exactly the schema and the
                // database.
                Assert.Equal(new[] { "MapSchema.bin", "MobileCache.db" }, Directory.GetFileSystemEntries(cacheFolder).Select(Path.GetFileName).OrderBy(n => n));
            }
        }

        [Fact]
        public void CreateMobileMapRunFromAScriptWithoutValidationSetsItsOutputFolder()
        {
            using (GeoprocessingHost host = new GeoprocessingHost())
            {
                string output = Directory.CreateDirectory(Path.Combine(host.Folder, "Field")).FullName;
                IGPFunction2 create = host.Tool("CreateMobileMap");
                IArray parameters = create.ParameterInfo;
                GeoprocessingHost.Set(parameters, 0, host.MapDocument);
                GeoprocessingHost.Set(parameters, 1, output);

                GPMessagesClass messages = new GPMessagesClass();
                // Execute is called directly with a fresh message list and a cancel tracker
                // carrying the host's progressor, bypassing the host's Run, so the output
                // parameter must be filled during execution itself.
                create.Execute(parameters, new TrackCancelClass { Progressor = host.Progressor }, host.Environment, messages);

                Assert.Empty(Errors(messages));
                Assert.Equal(output, GeoprocessingHost.Value(parameters, 6).GetAsText());
            }
        }

        [Fact]
        public void ToolsRefuseAMissingOrForeignDocumentAndAFolderWithoutCache()
        {
            using (GeoprocessingHost host = new GeoprocessingHost())
            {
                IGPFunction2 create = host.Tool("CreateMobileMap");
                IArray parameters = create.ParameterInfo;
                GeoprocessingHost.Set(parameters, 0, Path.Combine(host.Folder, "Missing.mxd"));
                GeoprocessingHost.Set(parameters, 1, Directory.CreateDirectory(Path.Combine(host.Folder, "Field")).FullName);
                // A missing document puts MapDocDoesNotExist on parameter 0 and nothing on the
                // other six.
                Assert.Equal(new[] { Message(MapDocDoesNotExist), null, null, null, null, null, null }, ParameterErrors(host.Run(create, parameters)));

                string layerFile = Path.Combine(host.Folder, "Parcels.lyr");
                // A file that holds cache schema bytes under a .lyr name exists but is not a map
                // document.
                File.WriteAllBytes(layerFile, host.MapSchema);
                GeoprocessingHost.Set(parameters, 0, layerFile);
                Assert.Equal(new[] { Message(NotValidMxdFile), null, null, null, null, null, null }, ParameterErrors(host.Run(create, parameters)));
                // Refused input leaves the output folder untouched.
                Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(host.Folder, "Field")));

                IGPFunction2 synchronize = host.Tool("SynchronizeMobileCache");
                IArray syncParameters = synchronize.ParameterInfo;
                GeoprocessingHost.Set(syncParameters, 0, host.MapDocument);
                GeoprocessingHost.Set(syncParameters, 1, host.Folder);
                ((IGPMultiValue)GeoprocessingHost.Value(syncParameters, 4)).AddValue(new GPStringClass { Value = "Parcels" });
                // The host folder exists but holds no cache, so the error lands on parameter 1.
                Assert.Equal(new[] { null, Message(CacheDoesNotExist), null, null, null, null, null }, ParameterErrors(host.Run(synchronize, syncParameters)));

                // A cache whose schema the cache engine can't read.
                File.WriteAllText(Path.Combine(host.Folder, "MapSchema.bin"), "not a schema");
                // A schema file that exists but cannot be read passes the folder check and fails
                // when the cache is opened, giving this as the only error.
                Assert.Equal(new[] { ErrorOpeningMobileCache }, Errors(host.Run(synchronize, syncParameters)));
            }
        }
    }
}
