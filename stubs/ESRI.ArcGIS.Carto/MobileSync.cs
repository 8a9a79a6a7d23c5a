// Stand-in for the desktop GIS's mobile sync object (host of the desktop connection). Its caller
// reaches it through its own declaration of the object's interface, as COM does; here the object
// answers that interface by its identifier (see ComObjectAttribute).
//
// The desktop's data is not rebuilt: the map's data is taken to hold just what the mobile
// client holds. Generating a replica writes the map's cache schema; edits a client posts are
// taken as they are (the answer package is the posted one), a client asking for changes gets
// its own state back (nothing new), and there are no attachments to send.
using System.IO;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Carto
{
    [ComObject(typeof(MobileSync), "8EFEEBC0-8C49-442f-B495-E5F9B416C11B")]
    public class MobileSyncClass : System.ContextBoundObject
    {
    }

    /// <summary>
    /// What the mobile sync object does; packages are written to the output folder given to
    /// InitDT.
    /// </summary>
    public class MobileSync
    {
        private string m_outputDir;

        public void InitDT(IPropertySet props)
        {
            m_outputDir = (string)props.GetProperty("OutputDir");
        }

        public void GenerateReplicaMXD(IMap map, int clientVersion, ISpatialReference spatialRef, out string outPackPath, out string outErrorString, out int runtimeVersion)
        {
            outPackPath = Path.Combine(m_outputDir, map.Name + ".bin");
            runtimeVersion = clientVersion;
            if (!Directory.Exists(m_outputDir))
            {
                outErrorString = "The output folder " + m_outputDir + " does not exist.";
                return;
            }
            File.Copy(((MapClass)map).DocumentPath, outPackPath, true);
            outErrorString = string.Empty;
        }

        public void ExportChanges(string inputPackagePath, WKSEnvelope boundingBox, string whereClause, out string outPackPath, out string outErrorString)
        {
            Answer(inputPackagePath, out outPackPath, out outErrorString);
        }

        public void ImportChanges(string inputPackagePath, out string outPackPath, out string outErrorString)
        {
            Answer(inputPackagePath, out outPackPath, out outErrorString);
        }

        public void ExportAttachments(string inputPackagePath, out ILongArray ppAttachmentIDs, out IStringArray ppAttachmentURLs, out string outErrorString)
        {
            ppAttachmentIDs = new LongArrayClass();
            ppAttachmentURLs = new StrArrayClass();
            outErrorString = File.Exists(inputPackagePath) ? string.Empty : "The package " + inputPackagePath + " does not exist.";
        }

        public void ImportAttachments(string inputPackagePath, IPropertySet props, out string outPackPath, out string outErrorString)
        {
            Answer(inputPackagePath, out outPackPath, out outErrorString);
        }

        /// <summary>
        /// The answer package is the given one, written beside it with "_out" added to its name.
        /// </summary>
        private static void Answer(string inputPackagePath, out string outPackPath, out string outErrorString)
        {
            outPackPath = Path.ChangeExtension(inputPackagePath, null) + "_out" + Path.GetExtension(inputPackagePath);
            if (!File.Exists(inputPackagePath))
            {
                outErrorString = "The package " + inputPackagePath + " does not exist.";
                return;
            }
            File.Copy(inputPackagePath, outPackPath, true);
            outErrorString = string.Empty;
        }
    }
}
