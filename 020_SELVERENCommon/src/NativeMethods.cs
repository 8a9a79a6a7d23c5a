/*
 * Declares P/Invoke entry points into native Windows and Windows CE libraries: volume information,
 * idle timer resets, device power requirements and power notifications, a per-device identifier,
 * message queues, Internet connection state and alpha blending. The internal enums in Enums.cs and
 * the structs in Structs.cs supply the argument types passed to these calls.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace SELVEREN.Common
{
    internal static class NativeMethods
    {
        #region Kernel32 methods
        /// <summary>
        /// The native call writes into both StringBuilder buffers, so each must be created with at
        /// least the capacity passed as its size argument.
        /// </summary>
        [DllImport("kernel32.dll")]
        internal static extern long GetVolumeInformation(string pathName,
           StringBuilder volumeNameBuffer,
           uint volumeNameSize,
           ref uint volumeSerialNumber,
           ref uint maximumComponentLength,
           ref uint fileSystemFlags,
           StringBuilder fileSystemNameBuffer,
           uint fileSystemNameSize);

        #endregion

        #region Aygshell methods
        /// <summary>
        /// Resets the shell's idle timer, holding off idle actions such as turning the screen off.
        /// </summary>
        [DllImport("aygshell.dll", SetLastError = true)]
        internal static extern void SHIdleTimerReset();
        #endregion

        #region Coredll methods
        /// <summary>
        /// State takes a DevicePowerState, whose values D0 to D4 are the native device power
        /// levels.
        /// </summary>
        [DllImport("coredll.dll", SetLastError = true)]
        internal static extern int SetPowerRequirement(string DeviceName, DevicePowerState State,
        uint dwDeviceFlags, string Name, UInt64 Reserved);

        /// <summary>
        /// SetLastError keeps the native error code for Marshal.GetLastWin32Error; id is marshalled
        /// in and out so the native call fills the caller's buffer.
        /// </summary>
        [DllImport("coredll.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        internal static extern int GetDeviceUniqueID(
            byte[] applicationSalt, int applicationSaltSize, int idVersion, 
            // Pointer to data buffer
            [In, Out] byte[] id, out UInt32 idSize);

        /// <summary>
        /// MsgQOptions is read by reference, with dwSize expected to hold the struct's size; the
        /// returned handle is what the power notification, read, wait and close calls take.
        /// </summary>
        [DllImport("coredll.dll")]
        internal static extern IntPtr CreateMsgQueue(string name, ref MsgQOptions options);

        [DllImport("coredll.dll")]
        internal static extern IntPtr RequestPowerNotifications(IntPtr hMsgQ, uint Flags);

        [DllImport("coredll.dll")]
        internal static extern uint StopPowerNotifications(IntPtr handle);

        [DllImport("coredll.dll")]
        internal static extern uint GetSystemPowerState(StringBuilder pBuffer, uint Length, out uint pFlags);

        [DllImport("coredll.dll")]
        internal static extern bool CloseMsgQueue(IntPtr handle);

        [DllImport("coredll.dll")]
        internal static extern bool ReadMsgQueue(IntPtr hMsgQ, byte[] lpBuffer, uint cbBufSize, ref uint lpNumRead,
            int dwTimeout, ref uint pdwFlags);

        [DllImport("coredll.dll")]
        internal static extern uint WaitForSingleObject(IntPtr handle, uint wait);

        #endregion
        
        #region Wininet methods
        /// <summary>
        /// Fills lpdwFlags with InternetConnectionState bits, which may be combined.
        /// </summary>
        [DllImport("WININET", CharSet = CharSet.Auto)]
        internal static extern bool InternetGetConnectedState(ref InternetConnectionState lpdwFlags, int dwReserved);
        #endregion
        
		#region System idle timer
		[DllImport("coredll.dll")]
		internal static extern void SystemIdleTimerReset();
		#endregion
        
		#region GDI 
        /// <summary>
        /// BlendFunction is passed by value as four bytes, in the field order the native call
        /// reads.
        /// </summary>
        [DllImport("coredll.dll")]
        internal static extern int AlphaBlend(IntPtr hdcDest, int xDest, int yDest,
            int cxDest, int cyDest, IntPtr hdcSource,
            int xSrc, int ySrc, int cxSrc, int cySrc,
            BlendFunction blendFunction);
        #endregion
    }
}
