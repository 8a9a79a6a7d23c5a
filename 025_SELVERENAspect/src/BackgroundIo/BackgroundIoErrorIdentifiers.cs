/*
 * Gives the error codes of BackgroundIoErrorArgs further names, as one enum and several static
 * classes of int constants grouped by use. Several names share one code, so code that receives
 * only the number cannot tell which name was meant.
 */
namespace SELVEREN.Aspect.BackgroundIo
{
    // The names under which importers and exporters report errors; each stands for one of the
    // error codes of BackgroundIoErrorArgs.

    public enum BackgroundIoErrorIdentifiers
    {
        InputReadFailure = BackgroundIoErrorArgs.IO_EXCEPTION,
        InvalidInputFile = BackgroundIoErrorArgs.INCORRECT_FILE_FORMAT,
        InvalidInputData = BackgroundIoErrorArgs.INVALID_INPUT,
        GeneralError = BackgroundIoErrorArgs.GENERIC_ERROR,
        /// <summary>
        /// GeneralWarning has the same value as GeneralError, so a comparison against either
        /// matches both, and ToString on that value may yield either name.
        /// </summary>
        GeneralWarning = BackgroundIoErrorArgs.GENERIC_ERROR,
    }

    public static class BackgroundIoErrorType
    {
        public const int DataStorageException = BackgroundIoErrorArgs.GENERIC_ERROR;
        public const int AttemptedActionWhileBusy = BackgroundIoErrorArgs.BUSY;
    }

    public static class BackgroundIoError
    {
        public const int Undefined = BackgroundIoErrorArgs.EXPORT_ERROR;
        public const int UnhandledExceptionOccured = BackgroundIoErrorArgs.EXPORT_ERROR;
    }

    public static class BackgroundIoErrorCode
    {
        public const int FileCreateFailed = BackgroundIoErrorArgs.IO_EXCEPTION;
        public const int NoDataToExport = BackgroundIoErrorArgs.EXPORT_ERROR;
    }

    public static class BackgroundIoErrorSeverity
    {
        public const int Notify = BackgroundIoErrorArgs.GENERIC_ERROR;
    }

    public static class ErrorCodes
    {
        public const int AlreadyExistsError = BackgroundIoErrorArgs.IO_EXCEPTION;
        public const int UnknownException = BackgroundIoErrorArgs.GENERIC_ERROR;
    }
}
