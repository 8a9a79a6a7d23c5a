using System.IO;
using System.Linq;
using SELVEREN.Aspect.BackgroundIo;

namespace SELVEREN.Aspect.GdbExporterApp
{
    /// <summary>
    /// The names under which the shapefile exporter reports errors; each stands for one of the error codes of
    /// BackgroundIoErrorArgs.
    /// </summary>
    internal static class ErrorType
    {
        public const int Unknown = BackgroundIoErrorArgs.GENERIC_ERROR;
        public const int FileAlreadyExists = BackgroundIoErrorArgs.IO_EXCEPTION;
        public const int InvalidFilepath = BackgroundIoErrorArgs.INVALID_INPUT;
        public const int ArgumentNull = BackgroundIoErrorArgs.INVALID_INPUT;
    }

    /// <summary>
    /// The severity under which the KML importer reports an error that ends the import.
    /// </summary>
    internal static class ErrorSeverity
    {
        public const int Fatal = BackgroundIoErrorArgs.ErrorLevel.Fatal;
    }

    internal static class HelperMethods
    {
        /// <summary>
        /// The text without the characters a file name can't hold, e.g. "Pole 1/2" gives "Pole 12".
        /// </summary>
        public static string RemoveInvalidCharacters(string text)
        {
            char[] invalid = Path.GetInvalidFileNameChars();
            return new string(text.Where(c => !invalid.Contains(c)).ToArray());
        }
    }
}
