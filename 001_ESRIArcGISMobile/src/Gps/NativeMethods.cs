/*
 * Wraps the native GPS library named below: private extern imports are paired with internal
 * wrappers that turn a failure return into an exception, and most wrappers route it through one of
 * the CheckResult overloads. A handle from one call is fed into others: port handles go to the
 * port-info calls and to GpsDriver_CreateFromComPort, and driver handles go to the GpsDriver_*
 * calls. Release imports are exposed directly, without any result check. The static constructor
 * passes the library name to WindowsApi.LoadCore before any member of the class is first used, so
 * that call precedes every native call.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Native;

namespace ESRI.ArcGIS.Mobile.Gps
{
    internal static class NativeMethods
    {
        /// <summary>
        /// Shared by every DllImport in this class and by the static constructor; it must stay a
        /// constant because attribute arguments require one.
        /// </summary>
        internal const string c_mobileGpsDllName = "esrigps.dll";

        #region Error messages

        /// <summary>
        /// Thrown by ComPortInfo_Create when it gets a zero handle; unlike CheckResult, that path
        /// does not read the Win32 last error.
        /// </summary>
        internal const string ERROR_INVALID_OPERATION = "An invalid operation has occurred on the specified Port";
        /// <summary>
        /// Thrown by ComPortInfo_FindGpsCOMPort when no handle comes back.
        /// </summary>
        internal const string ERROR_VALID_PORT_NOT_FOUND = "Could not find a valid port";

        #endregion

        /// <summary>
        /// A class with an explicit static constructor runs it before its first static member is
        /// used, so the library name reaches LoadCore before any import below is called.
        /// </summary>
        static NativeMethods()
        {
            WindowsApi.LoadCore(c_mobileGpsDllName);
        }

        /// <summary>
        /// Checks result retrieved by call to native code.
        /// </summary>
        /// <param name="resultValue">The result value.</param>
        static private void CheckResult(IntPtr resultValue)
        {
            // For handle-returning calls, a zero pointer is the failure signal.
            if (resultValue == IntPtr.Zero)
            {
                // The last error is only meaningful because every import of this library declares
                // SetLastError = true, and it has to be read straight after the native call,
                // before other interop can overwrite it.
                int errorCode = Marshal.GetLastWin32Error();
                WindowsExceptionHelper.ThrowWin32ErrorCode(errorCode);
            }
        }

        /// <summary>
        /// Checks result retrieved by call to native code.
        /// </summary>
        /// <param name="resultValue">The result value.</param>
        static private void CheckResult(int resultValue)
        {
            // For count- and interval-returning calls only a negative value is a failure, so zero
            // passes; an empty port collection returns 0 without throwing.
            if (resultValue < 0)
            {
                int errorCode = Marshal.GetLastWin32Error();
                WindowsExceptionHelper.ThrowWin32ErrorCode(errorCode);
            }
        }

        /// <summary>
        /// Checks result retrieved by call to native code.
        /// </summary>
        /// <param name="resultValue">The result value.</param>
        static private void CheckResult(bool resultValue)
        {
            // For the calls that return a one-byte bool, false is the failure signal.
            if (!resultValue)
            {
                int errorCode = Marshal.GetLastWin32Error();
                WindowsExceptionHelper.ThrowWin32ErrorCode(errorCode);
            }
        }

        // COMPortCollection methods
        [DllImport(c_mobileGpsDllName, EntryPoint = "COMPortCollection_Create", SetLastError = true)]
        static private extern IntPtr COMPortCollection_Create_Native(int maxPort);

        /// <summary>
        /// The wrapper treats a negative count as an error.
        /// </summary>
        [DllImport(c_mobileGpsDllName, EntryPoint = "COMPortCollection_GetCount", SetLastError = true)]
        static private extern int COMPortCollection_GetCount_Native(IntPtr collectionHandle);

        /// <summary>
        /// The busy flag is passed by reference as a single byte and is written by the native side
        /// alongside the returned port handle.
        /// </summary>
        [DllImport(c_mobileGpsDllName, EntryPoint = "COMPortCollection_GetPort", SetLastError = true)]
        static private extern IntPtr ComPortCollection_GetPort_Native(IntPtr collectionHandle,
            int index, [MarshalAs(UnmanagedType.U1)] ref bool busy);

        /// <summary>
        /// Called directly with no result check.
        /// </summary>
        [DllImport(c_mobileGpsDllName, EntryPoint = "COMPortCollection_Release", SetLastError = true)]
        internal static extern void ComPortCollection_Release(IntPtr collectionHandle);

        // ComPortInfo methods
        [DllImport(c_mobileGpsDllName, EntryPoint = "COMPortInfo_FindGPSCOMPort", SetLastError = true)]
        static private extern IntPtr ComPortInfo_FindGpsCOMPort_Native(int maxPort);

        /// <summary>
        /// The name is marshaled as a UTF-16 string and the parameter block is passed by reference,
        /// so its field layout must match the native one.
        /// </summary>
        [DllImport(c_mobileGpsDllName, EntryPoint = "COMPortInfo_Create", SetLastError = true)]
        static private extern IntPtr ComPortInfo_Create_Native([MarshalAs(UnmanagedType.LPWStr)] string name, 
                                                               ref ComPortParameters parameters);

        /// <summary>
        /// Returns a pointer to a UTF-16 string; the wrapper copies it into a managed string with
        /// PtrToStringUni.
        /// </summary>
        [DllImport(c_mobileGpsDllName, EntryPoint = "COMPortInfo_GetName", SetLastError = true)]
        static private extern IntPtr ComPortInfo_GetName_Native(IntPtr portHandle);

        /// <summary>
        /// U1 marshaling matches a one-byte native bool; without it the default four-byte BOOL
        /// conversion would be used.
        /// </summary>
        [DllImport(c_mobileGpsDllName, EntryPoint = "COMPortInfo_SetName", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.U1)]
        static private extern bool ComPortInfo_SetName_Native(IntPtr portHandle,
            [MarshalAs(UnmanagedType.LPWStr)] string name);

        [DllImport(c_mobileGpsDllName, EntryPoint = "COMPortInfo_GetParams", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.U1)]
        static private extern bool ComPortInfo_GetParams_Native(IntPtr portHandle, 
                                                                ref ComPortParameters parameters);

        [DllImport(c_mobileGpsDllName, EntryPoint = "COMPortInfo_SetParams", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.U1)]
        static private extern bool ComPortInfo_SetParams_Native(IntPtr portHandle,
                                                                ref ComPortParameters parameters);

        [DllImport(c_mobileGpsDllName, EntryPoint = "COMPortInfo_Release", SetLastError = true)]
        internal static extern void ComPortInfo_Release(IntPtr portHandle);

        /// <summary>
        /// Sequential layout passes the fields in declaration order, so reordering or resizing them
        /// would misalign every port call that takes this struct.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        internal struct ComPortParameters
        {
            internal GpsBaudRate BaudRate;
            internal int Parity;
            internal int StopBitsType;
            internal int ByteSize;
        }

        // GpsDriver methods
        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSDriver_CreateFromCOMPort", SetLastError = true)]
        static private extern IntPtr GpsDriver_CreateFromComPort_Native(IntPtr portHandle,
            IntPtr statusHandler, IntPtr updateHandler, IntPtr gpsSentenceHandler);

        /// <summary>
        /// Takes a file name instead of a port, plus an update interval and a one-byte cyclic flag,
        /// followed by the same three handler pointers as the port-based create.
        /// </summary>
        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSDriver_CreateFromFile", SetLastError = true)]
        static private extern IntPtr GpsDriver_CreateFromFile_Native([MarshalAs(UnmanagedType.LPWStr)] string
            fileName, int updateIterval, [MarshalAs(UnmanagedType.U1)] bool cyclic,
            IntPtr statusHandler, IntPtr updateHandler, IntPtr gpsSentenceHandler);

        /// <summary>
        /// Returns a pointer that no code here checks.
        /// </summary>
        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSDriver_Release", SetLastError = true)]
        internal static extern IntPtr GpsDriver_Release(IntPtr driverHandle);

        /// <summary>
        /// Returns the status directly with no CheckResult, so the negative values of GpsStatus
        /// arrive as ordinary results rather than exceptions.
        /// </summary>
        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSDriver_GetStatus", SetLastError = true)]
        internal static extern GpsStatus GpsDriver_GetStatus(IntPtr driverHandle);

        /// <summary>
        /// Fills the caller's GpsLocationInfo in place and reports success as a one-byte bool.
        /// </summary>
        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSDriver_GetLocation", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.U1)]
        static private extern bool GPSDriver_GetLocation_Native(IntPtr driverHandle, 
                                                                ref GpsLocationInfo location);

        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSDriver_GetSatellitesInfo", SetLastError = true)]
        static private extern IntPtr GPSDriver_GetSatellitesInfo_Native(IntPtr driverHandle);

        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSDriver_GetTimeoutInterval", SetLastError = true)]
        static private extern int GPSDriver_GetTimeoutInterval_Native(IntPtr driverHandle);

        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSDriver_SetTimeoutInterval", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.U1)]
        static private extern bool GPSDriver_SetTimeoutInterval_Native(IntPtr driverHandle, 
                                                                       int nInterval);

        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSDriver_Stop", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.U1)]
        static private extern bool GPSDriver_Stop_Native(IntPtr driverHandle);

        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSDriver_Start", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.U1)]
        static private extern bool GPSDriver_Start_Native(IntPtr driverHandle);

        /// <summary>
        /// Writes the number of entries through count and returns a pointer; the release import
        /// just below takes a pointer of that kind.
        /// </summary>
        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSDriver_GetLocationSatellites", SetLastError = true)]
        internal static extern IntPtr GpsDriver_GetLocationSatellites(IntPtr pDriver, ref int count);

        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSDriver_GetLocationSatellites_Release", SetLastError = true)]
        internal static extern void GpsDriver_GetLocationSatellites_Release(IntPtr pSatellites);


        /// <summary>
        /// Takes the same satMapHandle kind as every GpsSatellitesState_* call below and is exposed
        /// without a check.
        /// </summary>
        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSSatellitesState_Release", SetLastError = true)]
        internal static extern void GpsSatellitesState_Release(IntPtr satMapHandle);

        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSSatellitesState_GetTimeType", SetLastError = true)]
        static private extern int GPSSatellitesState_GetTimeType_Native(IntPtr satMapHandle);

        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSSatellitesState_GetTime", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.U1)]
        static private extern bool GPSSatellitesState_GetTime_Native(IntPtr satMapHandle, ref Double time);

        /// <summary>
        /// Returned unchecked; the GLONASS count is kept separate from the general visible count on
        /// the next import.
        /// </summary>
        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSSatellitesState_GetVisibleGLONASSSatellitesCount", SetLastError = true)]
        internal static extern int GpsSatellitesState_GetVisibleGLONASSSatellitesCount(IntPtr satMapHandle);

        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSSatellitesState_GetVisibleSatellitesCount", SetLastError = true)]
        internal static extern int GpsSatellitesState_GetVisibleSatellitesCount(IntPtr satMapHandle);

        /// <summary>
        /// Fills one GpsSatellite by index; the GLONASS variant below reads from the separate
        /// GLONASS list with the same shape.
        /// </summary>
        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSSatellitesState_GetSatellite", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.U1)]
        static private extern bool GPSSatellitesState_GetSatellite_Native(IntPtr satMapHandle, int index, ref GpsSatellite satellite);

        [DllImport(c_mobileGpsDllName, EntryPoint = "GPSSatellitesState_GetGLONASSSatellite", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.U1)]
        static private extern bool GPSSatellitesState_GetGLONASSSatellite_Native(IntPtr satMapHandle, int index, ref GpsSatellite satellite);

        // kernel methods
        [DllImport("kernel32.dll", EntryPoint = "GlobalSize", CharSet = CharSet.Auto)]
        public static extern int GlobalSize(IntPtr handle);

        /// <summary>
        /// Every failure state is negative and success is zero, so a status check can test for a
        /// value below zero.
        /// </summary>
        internal enum GpsStatus
        {
            /// <summary>
            /// The most severe failure has the lowest value.
            /// </summary>
            CriticalFailure = -4,
            /// <summary>
            /// Failed to parse GPS data.
            /// </summary>
            ParseFailure = -3,
            /// <summary>
            /// Driver is not started.
            /// </summary>
            NotConnected = -2,
            /// <summary>
            /// A timeout has occurred when trying to read data.
            /// </summary>
            Timeout = -1,
            /// <summary>
            /// Everything is OK.
            /// </summary>
            OK = 0,
        }

        /// <summary>
        /// Embedded by value inside GpsLocationInfo, so its three doubles are part of that struct's
        /// native layout.
        /// </summary>
        internal struct GpsDopInfo
        {
            internal double hdop;
            internal double vdop;
            internal double pdop;
        }

        /// <summary>
        /// Each bit marks a field of GpsLocationInfo as holding real data; for example 0x1 | 0x2 |
        /// 0x80 = 0x83 means latitude, longitude and PDOP are valid and the rest should be ignored.
        /// </summary>
        [Flags]
        internal enum GpsLocationValidFields
        {
            Latitude = 0x1,
            Longitude = 0x2,
            Speed = 0x4,
            Course = 0x8,
            MagneticCourse = 0x10,
            Altitude = 0x20,
            EllipsoidHeight = 0x40,
            PositionDop = 0x80,
            HorizontalDop = 0x100,
            VerticalDop = 0x200,
            SatellitesUsed = 0x400,
        }

        /// <summary>
        /// A C# struct defaults to sequential layout, so these fields are marshaled in declaration
        /// order and must mirror the native structure exactly, including the nested GpsDopInfo and
        /// the enum fields.
        /// </summary>
        internal struct GpsLocationInfo
        {
            public double Longitude;
            public double Latitude;
            public double Altitude;
            public double Speed;
            public double Course;
            public double MagneticCourse;
            public double EllipsoidHeight;
            public int SatelitesUsed;
            public GpsFixStatus FixType;
            public GpsDopInfo DopInfo;
            public int Timestamp;
            public GpsDateTimeType TimeType;
            public GpsLocationValidFields ValidType;
        }

        /// <summary>
        /// The implicit values are 0, 1 and 2 in declaration order; GpsSatellitesState_GetTimeType
        /// casts the raw native integer straight to this type, so the order must not change.
        /// </summary>
        internal enum GpsDateTimeType
        {
            /// <summary>
            /// Date and time from device.
            /// </summary>
            UtcDateTime,
            /// <summary>
            /// Date from system, time from device.
            /// </summary>
            SystemDateUtcTime,
            /// <summary>
            /// Date and time from system.
            /// </summary>
            SystemDateTime
        }

        /// <summary>
        /// These delegate types line up by name with the status, update and sentence handler
        /// pointers taken by the driver-create imports. The runtime's interop rules require a
        /// delegate to stay reachable for as long as native code holds its function pointer.
        /// </summary>
        internal delegate void StatusUpdate();
        internal delegate void GpsLocationUpdate(int changeType);
        internal delegate void GpsSentenceUpdate(IntPtr sentence);

        /// <summary>
        /// Every wrapper of this kind calls the import, passes the raw result through CheckResult
        /// and returns it unchanged, so callers get a usable value or an exception, never a failure
        /// code.
        /// </summary>
        internal static IntPtr ComPortCollection_Create(int maxPort)
        {
            IntPtr temp = COMPortCollection_Create_Native(maxPort);
            CheckResult(temp);
            return temp;
        }

        internal static int ComPortCollection_GetCount(IntPtr collectionHandle)
        {
            int result = COMPortCollection_GetCount_Native(collectionHandle);
            CheckResult(result);
            return result;
        }

        /// <summary>
        /// On success the busy flag has been updated through the ref parameter as well as the
        /// handle returned.
        /// </summary>
        internal static IntPtr ComPortCollection_GetPort(IntPtr collectionHandle,int index, ref bool busy)
        {
            IntPtr temp = ComPortCollection_GetPort_Native(collectionHandle, index, ref busy);
            CheckResult(temp);
            return temp;
        }

        /// <summary>
        /// A zero result raises InvalidOperationException with the not-found message instead of a
        /// Win32 error, so callers can catch that one exception type when probing for a port.
        /// </summary>
        internal static IntPtr ComPortInfo_FindGpsCOMPort(int maxPort)
        {
            IntPtr temp = ComPortInfo_FindGpsCOMPort_Native(maxPort);
            if (temp == IntPtr.Zero)
            {
                throw new InvalidOperationException(ERROR_VALID_PORT_NOT_FOUND);
            }
            return temp;
        }

        internal static IntPtr ComPortInfo_Create(string name, ref ComPortParameters parameters)
        {
            IntPtr temp = ComPortInfo_Create_Native(name, ref parameters);
            if (temp == IntPtr.Zero)
            {
                throw new InvalidOperationException(ERROR_INVALID_OPERATION);
            }
            return temp;
        }

        /// <summary>
        /// CheckResult runs before the copy, so PtrToStringUni never sees a zero pointer.
        /// </summary>
        internal static string ComPortInfo_GetName(IntPtr portHandle)
        {
            IntPtr temp = ComPortInfo_GetName_Native(portHandle);
            CheckResult(temp);
            return Marshal.PtrToStringUni(temp);
        }
        /// <summary>
        /// Since a false result throws inside CheckResult, this method and the two parameter
        /// wrappers below return true whenever they return at all.
        /// </summary>
        internal static bool ComPortInfo_SetName(IntPtr portHandle, string name)
        {
            bool result = ComPortInfo_SetName_Native(portHandle, name);
            CheckResult(result);
            return result;
        }

        internal static bool ComPortInfo_GetParams(IntPtr portHandle, ref ComPortParameters parameters)
        {
            bool result = ComPortInfo_GetParams_Native(portHandle, ref parameters);
            CheckResult(result);
            return result;
        }

        internal static bool ComPortInfo_SetParams(IntPtr portHandle, ref ComPortParameters parameters)
        {
            bool result = ComPortInfo_SetParams_Native(portHandle, ref parameters);
            CheckResult(result);
            return result;
        }

        internal static IntPtr GpsDriver_CreateFromComPort(IntPtr portHandle, IntPtr statusHandler, IntPtr updateHandler, IntPtr gpsSentenceHandler)
        {
            IntPtr result = GpsDriver_CreateFromComPort_Native(portHandle, statusHandler, updateHandler, gpsSentenceHandler);
            CheckResult(result);
            return result;
        }

        internal static IntPtr GpsDriver_CreateFromFile(string fileName, int updateIterval, bool cyclic, IntPtr statusHandler, IntPtr updateHandler, IntPtr gpsSentenceHandler)
        {
            IntPtr result = GpsDriver_CreateFromFile_Native(fileName, updateIterval, cyclic, statusHandler, updateHandler, gpsSentenceHandler);
            CheckResult(result);
            return result;
        }

        /// <summary>
        /// The struct starts zeroed and is returned by value after the native call fills it; read
        /// ValidType to tell which fields were set.
        /// </summary>
        internal static GpsLocationInfo GpsDriver_GetLocation(IntPtr driverHandle)
        {
            GpsLocationInfo info = new GpsLocationInfo();
            bool result = GPSDriver_GetLocation_Native(driverHandle, ref info);
            CheckResult(result);
            return info;
        }

        internal static IntPtr GpsDriver_GetSatellitesInfo(IntPtr driverHandle)
        {
            IntPtr result = GPSDriver_GetSatellitesInfo_Native(driverHandle);
            CheckResult(result);
            return result;
        }

        /// <summary>
        /// Any negative interval from the native side throws; zero and positive values come back
        /// as-is.
        /// </summary>
        internal static int GpsDriver_GetTimeoutInterval(IntPtr driverHandle)
        {
            int result = GPSDriver_GetTimeoutInterval_Native(driverHandle);
            CheckResult(result);
            return result;
        }

        /// <summary>
        /// These void wrappers discard the bool after CheckResult, so failure shows up only as an
        /// exception.
        /// </summary>
        internal static void GpsDriver_SetTimeoutInterval(IntPtr driverHandle, int nInterval)
        {
            bool result = GPSDriver_SetTimeoutInterval_Native(driverHandle, nInterval);
            CheckResult(result);
        }

        internal static void GpsDriver_Stop(IntPtr driverHandle)
        {
            bool result = GPSDriver_Stop_Native(driverHandle);
            CheckResult(result);
        }

        internal static void GpsDriver_Start(IntPtr driverHandle)
        {
            bool result = GPSDriver_Start_Native(driverHandle);
            CheckResult(result);
        }

        /// <summary>
        /// No check is made, so a native value outside 0 to 2 becomes an undefined GpsDateTimeType
        /// rather than an error.
        /// </summary>
        internal static GpsDateTimeType GpsSatellitesState_GetTimeType(IntPtr satMapHandle)
        {
            return (GpsDateTimeType)GPSSatellitesState_GetTimeType_Native(satMapHandle);
        }

        /// <summary>
        /// The native time is an OLE Automation date, whole days plus a fraction of a day, so a
        /// value ending in .5 converts to noon on that day; the initial 0 is overwritten on
        /// success, and a failure throws before conversion.
        /// </summary>
        internal static DateTime GpsSatellitesState_GetTime(IntPtr satMapHandle)
        {
            double result = 0;
            bool temp = GPSSatellitesState_GetTime_Native(satMapHandle, ref result);
            CheckResult(temp);
            return DateTime.FromOADate(result);
        }

        /// <summary>
        /// The satellite starts zeroed and is filled by reference; a false return throws before it
        /// is returned.
        /// </summary>
        internal static GpsSatellite GpsSatellitesState_GetSatellite(IntPtr satMapHandle, int index)
        {
            var result = new GpsSatellite();
            bool temp = GPSSatellitesState_GetSatellite_Native(satMapHandle, index, ref result);
            CheckResult(temp);
            return result;
        }

        internal static GpsSatellite GpsSatellitesState_GetGLONASSSatellite(IntPtr satMapHandle, int index)
        {
            var result = new GpsSatellite();
            bool temp = GPSSatellitesState_GetGLONASSSatellite_Native(satMapHandle, index, ref result);
            CheckResult(temp);
            return result;
        }

        /// <summary>
        /// Filled field by field by the native satellite calls, so the declaration order of the two
        /// ints and two doubles is part of the native contract.
        /// </summary>
        internal struct GpsSatellite
        {
            public int Id;
            public int Power;
            public double Elevation;
            public double Azimuth;
        }
    }
}
