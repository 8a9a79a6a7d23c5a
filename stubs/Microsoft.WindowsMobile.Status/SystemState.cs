// Stand-in for Microsoft.WindowsMobile.Status.SystemState, the handheld's system state store.
// The camera is the stand-in camera program beside the running program; this machine has no
// cellular radio, so no cellular system is ever available.
using System;
using System.IO;

namespace Microsoft.WindowsMobile.Status
{
    public static class SystemState
    {
        private const string CameraProgram = "SELVEREN.Aspect.Camera.exe";

        public static bool CameraPresent
        {
            get { return File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, CameraProgram)); }
        }

        public static bool CameraEnabled
        {
            get { return CameraPresent; }
        }

        public static bool CellularSystemAvailableEdge
        {
            get { return false; }
        }

        public static bool CellularSystemAvailableGprs
        {
            get { return false; }
        }

        public static bool CellularSystemAvailableHsdpa
        {
            get { return false; }
        }

        public static bool CellularSystemAvailableUmts
        {
            get { return false; }
        }
    }
}
