/*
 * Public, mutable static fields hold the file extensions used for project, catalog and related
 * files, without the leading dot.
 */
namespace SELVEREN.Aspect
{
    public class FileExtensions
    {
        public static string Project = "jam";
        public static string ItemInfo = "info";
        public static string ProjectVersionInfo = "version";
        public static string Catalog = "jac";
        public static string Backup = "backup";
        public static string Synching = "synching";
        public static string Ignore = "ignore";
    }
}
