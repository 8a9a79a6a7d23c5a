/*
 * Extension strings for the program's file kinds, given without a leading dot. They are static
 * assignable fields, not constants.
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
