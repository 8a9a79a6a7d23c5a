// Stand-in for the CAD drawing database (namespace Autodesk.AutoCAD.DatabaseServices): the services a host
// program hands the runtime (product names, file lookup, remote files, passwords) and the working drawing.
using System;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum FindFileHint
    {
        Default,
        FontFile,
        CompiledShapeFile,
        TrueTypeFontFile,
        EmbeddedImageFile,
        XRefDrawing,
        PatternFile,
        ArxApplication,
        FontMapFile
    }

    public class PasswordOptions
    {
    }

    public abstract class HostApplicationServices
    {
        internal static HostApplicationServices Current { get; set; }

        public static Database WorkingDatabase { get; set; }

        public virtual string RegistryProductRootKey => string.Empty;

        public virtual string CompanyName => string.Empty;

        public virtual string Product => string.Empty;

        public virtual string Program => string.Empty;

        public abstract string FindFile(string fileName, Database database, FindFileHint hint);

        public virtual string GetRemoteFile(Uri url, bool ignoreCache) => throw new NotSupportedException();

        public virtual bool IsUrl(string filePath) => false;

        public virtual Uri GetUrl(string localFile) => throw new NotSupportedException();

        public virtual string GetPassword(string dwgName, PasswordOptions options) => string.Empty;
    }
}
