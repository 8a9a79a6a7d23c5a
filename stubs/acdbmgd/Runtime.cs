// Stand-in for the CAD drawing database (namespace Autodesk.AutoCAD.Runtime): the runtime's start with the
// host's services and its exception with an error status.
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.Runtime
{
    public enum ErrorStatus
    {
        OK = 0,
        KeyNotFound,
        NullObjectId,
        NotApplicable,
        FileNotFound,
        BadDwgFile,
        NoFileName,
        ExceptionRaised
    }

    public class Exception : System.Exception
    {
        public Exception(ErrorStatus errorStatus) : base(errorStatus.ToString()) => ErrorStatus = errorStatus;

        public Exception(ErrorStatus errorStatus, string message) : base(message) => ErrorStatus = errorStatus;

        public ErrorStatus ErrorStatus { get; }
    }

    public static class RuntimeSystem
    {
        /// <summary>Registers the host's services (file lookup, passwords) with the runtime, once per process.</summary>
        public static void Initialize(HostApplicationServices hostServices, int lcid)
        {
            HostApplicationServices.Current = hostServices;
        }
    }
}
