using System;
using System.IO;
using System.Linq;
using System.Text;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using Microsoft.Win32;

namespace ESRI.ArcGIS.Mobile.GP.Tests
{
    /// <summary>
    /// The desktop's part: the mobile tools installed (their install folder in the registry, with
    /// the project template), a map document, and a tool run as the geoprocessing framework runs
    /// it: parameters set by the user, then UpdateParameters, UpdateMessages and Execute.
    /// </summary>
    sealed class GeoprocessingHost : IDisposable
    {
        private const string InstallKey = @"Software\ESRI\Mobile10.2.1";

        public readonly string Folder;
        public readonly string MapDocument;
        /// <summary>
        /// The mobile cache schema of the document's map (what the desktop generates for it): one
        /// point layer, Parcels.
        /// </summary>
        public readonly byte[] MapSchema = Encoding.UTF8.GetBytes(
            "{\"MapName\":\"Parcels\",\"Version\":14,\"CoordinateSystem\":\"GEOGCS[\\\"GCS_WGS_1984\\\",DATUM[\\\"D_WGS_1984\\\"," +
            "SPHEROID[\\\"WGS_1984\\\",6378137.0,298.257223563]],PRIMEM[\\\"Greenwich\\\",0.0],UNIT[\\\"Degree\\\",0.0174532925199433]]\"," +
            "\"UnitFactoryCode\":9102,\"FullExtent\":[11,47,12,48],\"Layers\":[{\"Id\":0,\"Name\":\"Parcels\",\"GeometryType\":1,\"EditingType\":3," +
            "\"FidField\":\"OBJECTID\",\"Fields\":[{\"Name\":\"OBJECTID\",\"Type\":6,\"Editable\":false,\"Nullable\":false}," +
            "{\"Name\":\"OWNER\",\"Type\":4,\"Length\":40}]}]}");
        public readonly byte[] ProjectTemplate = { 0x3c, 0x61, 0x6d, 0x70, 0x2f, 0x3e };
        public readonly GPEnvironmentManagerClass Environment = new GPEnvironmentManagerClass();
        public readonly StepProgressorClass Progressor = new StepProgressorClass();

        public GeoprocessingHost()
        {
            Folder = Path.Combine(Path.GetTempPath(), "gp-" + Guid.NewGuid().ToString("N"));
            string templates = Path.Combine(Folder, "Mobile", "bin", "Templates", "GP");
            Directory.CreateDirectory(templates);
            File.WriteAllBytes(Path.Combine(templates, "CreateMobileMapTemplate.amp"), ProjectTemplate);
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(InstallKey))
            {
                key.SetValue("InstallDir", Path.Combine(Folder, "Mobile"));
            }

            MapDocument = Path.Combine(Folder, "Parcels.mxd");
            File.WriteAllBytes(MapDocument, MapSchema);
        }

        public IGPFunction2 Tool(string name)
        {
            return new MobileToolsFactory().GetFunction(name);
        }

        /// <summary>
        /// Sets the parameter as the user does in the tool's dialog.
        /// </summary>
        public static void Set(IArray parameters, int index, string text)
        {
            GPParameterClass parameter = (GPParameterClass)parameters.get_Element(index);
            parameter.Value.SetAsText(text);
            parameter.Altered = true;
        }

        public static IGPValue Value(IArray parameters, int index)
        {
            return ((IGPParameter)parameters.get_Element(index)).Value;
        }

        public GPMessagesClass Run(IGPFunction2 tool, IArray parameters)
        {
            tool.UpdateParameters(parameters, Environment);
            GPMessagesClass validation = new GPMessagesClass();
            for (int i = 0; i < parameters.Count; i++)
            {
                validation.AddMessage(string.Empty);
            }
            tool.UpdateMessages(parameters, Environment, validation);
            for (int i = 0; i < validation.Count; i++)
            {
                if (validation.GetMessage(i).IsError())
                {
                    return validation;
                }
            }

            GPMessagesClass messages = new GPMessagesClass();
            tool.Execute(parameters, new TrackCancelClass { Progressor = Progressor }, Environment, messages);
            return messages;
        }

        public void Dispose()
        {
            Registry.LocalMachine.DeleteSubKeyTree(InstallKey, false);
            Directory.Delete(Folder, true);
            // The create tool reads the document's layers from a throw-away cache it leaves in the
            // temporary folder.
            foreach (string cache in Directory.GetDirectories(Path.GetTempPath(), "????????.???"))
            {
                string schema = Path.Combine(cache, "MapSchema.bin");
                if (File.Exists(schema) && File.ReadAllBytes(schema).SequenceEqual(MapSchema))
                {
                    Directory.Delete(cache, true);
                }
            }
        }
    }
}
