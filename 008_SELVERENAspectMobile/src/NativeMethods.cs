using System;
using System.Runtime.InteropServices;
using System.Text;

namespace SELVEREN.Aspect.Mobile
{
    /// <summary>Various Windows Mobile Native Methods.</summary>
    internal static class NativeMethods
    {
        #region NativeMethods Members

        /// <summary>
        /// This windows native function is used to create a mutex, 
        /// or sempaphore which can be gaurenteed to shared between 
        /// other instances of the same program, even after an AppStation
        /// switch
        /// </summary>
        /// <param name="lpMutexAttributes">Pointer to the security attributes of the mutex</param>
        /// <param name="InitialOwner">True if the calling thread should initially own the mutex</param>
        /// <param name="MutexName">Name of the mutex</param>
        /// <returns>Handle to the mutex object</returns>
        [DllImport("coredll.dll", SetLastError = true)]
        internal static extern IntPtr CreateMutex(IntPtr lpMutexAttributes, bool InitialOwner, string MutexName);

        /// <summary>
        /// This windows native function gets information about 
        /// the current available physical and virtual memory. 
        /// This function is similar to GetSystemInfo, 
        /// except that GlobalMemoryStatus returns 
        /// the size of physical memory available for 
        /// allocation whereas GetSystemInfo returns 
        /// the total physical memory available for allocation.
        /// </summary>
        /// <param name="lpBuffer">variable to hold the static memory</param>
        [DllImport("coredll.dll")]
        internal static extern void GlobalMemoryStatus(ref MEMORYSTATUS lpBuffer);

        /// <summary>
        /// This windows native function sets a mutex back to unlock, sot
        /// that the same method can be locked again
        /// </summary>
        /// <param name="hMutex">Handle to a mutex object</param>
        /// <returns>True if succeeded, else false</returns>
        [DllImport("coredll.dll", SetLastError = true)]
        internal static extern bool ReleaseMutex(IntPtr hMutex);

        #endregion

        #region Error codes

        /// <summary>
        /// Win32 error code checked after CreateMutex, through the last error because SetLastError
        /// is set, to find that the named mutex already exists.
        /// </summary>
        internal const int NATIVE_ERROR_ALREADY_EXISTS = 183;

        #endregion

        /// <summary>
        /// GDI helpers from coredll for drawing through a memory device context: create a
        /// compatible DC, select a bitmap into it, copy it with BitBlt, then delete the DC.
        /// </summary>
        [DllImport("coredll.dll")]
        internal static extern IntPtr SelectObject(IntPtr hdc, IntPtr gdiobj);


        [DllImport("coredll.dll")]
        internal static extern bool DeleteDC(IntPtr hdc);

        [DllImport("coredll.dll")]
        internal static extern IntPtr CreateCompatibleDC(IntPtr hdc);

        /// <summary>
        /// The rop argument is a raster operation code that tells BitBlt how to combine source and
        /// destination pixels.
        /// </summary>
        [DllImport("coredll.dll")]
        internal static extern bool BitBlt(
            IntPtr hdcDst,
            int xDst,
            int yDst,
            int width,
            int height,
            IntPtr hdcSrc,
            int xSrc,
            int ySrc,
            uint rop);

        /// <summary>
        /// pdwLen is passed by reference: on input it is the buffer capacity, and on return it
        /// holds the length written.
        /// </summary>
        [DllImport("jsapi.dll", SetLastError = true)]
        internal static extern Int32 JSGetPlatformName(StringBuilder szDeviceString, ref Int32 pdwLen);
    }

    /// <summary>
    /// The MEMORYSTATUS structure is used by the GlobalMemoryStatus function.
    /// </summary>
    /// <remarks>
    /// The MEMORYSTATUS structure provides information about current memory availability. The
    /// fields are in the order of the native structure, which GlobalMemoryStatus fills.
    /// </remarks>
    internal struct MEMORYSTATUS
    {
        #region MemoryStatus Members

        /// <summary>
        /// The size of the MEMORYSTATUS structure, in bytes.
        /// </summary>
        public Int32 dwLength;

        /// <summary>
        /// The approximate percentage of memory in use.
        /// </summary>
        public Int32 dwMemoryLoad;

        /// <summary>
        /// The total bytes of physical memory.
        /// </summary>
        public Int32 dwTotalPhys;

        /// <summary>
        /// The available bytes of physical memory.
        /// </summary>
        public Int32 dwAvailPhys;

        /// <summary>
        /// The total bytes of the paging file.
        /// </summary>
        public Int32 dwTotalPageFile;

        /// <summary>
        /// The available bytes in the paging file.
        /// </summary>
        public Int32 dwAvailPageFile;

        /// <summary>
        /// The total bytes of virtual memory.
        /// </summary>
        public Int32 dwTotalVirtual;

        /// <summary>
        /// The available bytes of virtual memory.
        /// </summary>
        public Int32 dwAvailVirtual;

        #endregion
    }
}
