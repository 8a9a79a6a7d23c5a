using System.Collections.Generic;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using Xunit;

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
            return Enumerable.Range(0, messages.Count).Select(messages.GetMessage);
        }

        private static int[] Errors(IGPMessages messages)
        {
            return All(messages).Where(m => m.IsError()).Select(m => m.ErrorCode).ToArray();
        }

        /// <summary>
        /// The errors the tool's checks put on its parameters, by parameter.
        /// </summary>
        private static string[] ParameterErrors(IGPMessages messages)
        {
            return All(messages).Select(m => m.IsError() ? m.Description : null).ToArray();
        }

        private static string Message(int code)
        {
            return new GPMessageManagerClass().GetMessage(code);
        }

        [Fact]
        public void CreateMobileMapWritesTheProjectAndTheMapSchemaThenSynchronizeOpensTheCache()
        {
            using (GeoprocessingHost host = new GeoprocessingHost())
            {
                string output = Directory.CreateDirectory(Path.Combine(host.Folder, "Field")).FullName;
                IGPFunction2 create = host.Tool("CreateMobileMap");
                IArray parameters = create.ParameterInfo;
                GeoprocessingHost.Set(parameters, 0, host.MapDocument);
                GeoprocessingHost.Set(parameters, 1, output);
                GeoprocessingHost.Set(parameters, 2, "true");

                GPMessagesClass messages = host.Run(create, parameters);

                Assert.Empty(Errors(messages));
                Assert.DoesNotContain(All(messages), m => m.Type == esriGPMessageType.esriGPMessageTypeWarning);
                Assert.Equal(host.ProjectTemplate, File.ReadAllBytes(Path.Combine(output, "Field.amp")));
                Assert.Equal(host.MapSchema, File.ReadAllBytes(Path.Combine(output, "MobileCache", "MapSchema.bin")));
                Assert.Equal(output, GeoprocessingHost.Value(parameters, 6).GetAsText());

                // Run again: the cache is there, and is replaced only when output may be overwritten.
                Assert.Equal(new[] { OutputAlreadyExists }, Errors(host.Run(create, parameters)));
                host.Environment.OverwriteOutput = true;
                Assert.Empty(Errors(host.Run(create, parameters)));
                Assert.True(File.Exists(Path.Combine(output, "MobileCache", "MapSchema.bin")));

                IGPFunction2 synchronize = host.Tool("SynchronizeMobileCache");
                IArray syncParameters = synchronize.ParameterInfo;
                GeoprocessingHost.Set(syncParameters, 0, host.MapDocument);
                GeoprocessingHost.Set(syncParameters, 1, Path.Combine(output, "MobileCache"));
                ((IGPMultiValue)GeoprocessingHost.Value(syncParameters, 4)).AddValue(new GPStringClass { Value = "Parcels" });

                // The cache engine (001's native core) has no stand-in yet: opening the cache is
                // as far as the synchronization goes.
                Assert.Equal(new[] { ErrorOpeningMobileCache }, Errors(host.Run(synchronize, syncParameters)));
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
                Assert.Equal(new[] { Message(MapDocDoesNotExist), null, null, null, null, null, null }, ParameterErrors(host.Run(create, parameters)));

                string layerFile = Path.Combine(host.Folder, "Parcels.lyr");
                File.WriteAllBytes(layerFile, host.MapSchema);
                GeoprocessingHost.Set(parameters, 0, layerFile);
                Assert.Equal(new[] { Message(NotValidMxdFile), null, null, null, null, null, null }, ParameterErrors(host.Run(create, parameters)));
                Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(host.Folder, "Field")));

                IGPFunction2 synchronize = host.Tool("SynchronizeMobileCache");
                IArray syncParameters = synchronize.ParameterInfo;
                GeoprocessingHost.Set(syncParameters, 0, host.MapDocument);
                GeoprocessingHost.Set(syncParameters, 1, host.Folder);
                ((IGPMultiValue)GeoprocessingHost.Value(syncParameters, 4)).AddValue(new GPStringClass { Value = "Parcels" });
                Assert.Equal(new[] { null, Message(CacheDoesNotExist), null, null, null, null, null }, ParameterErrors(host.Run(synchronize, syncParameters)));
            }
        }
    }
}
