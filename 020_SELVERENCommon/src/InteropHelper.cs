using System;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace SELVEREN.Common
{

    /// <summary>
    /// This static helper class is used for performing standardized interoperability
    /// validations.
    /// </summary>
    public static class InteropHelper
    {
        /// <summary>
        /// Call this method to check if a native method has failed, and if so, encapsulate
        /// the underlying error in a .NET framework exception and throw it.
        /// </summary>
        /// <param name="returnValue"></param>
        public static void FailOnError(int returnValue)
        {
            // check the return value to see if an error occurred
            if (returnValue != 0)
            {
                // Any nonzero return counts as failure. GetLastWin32Error is meaningful only when
                // the P/Invoke declares SetLastError, and only if read before any other native
                // call.
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
        }

        /// <summary>
        /// Call this method to check if a native method has failed, and if so, encapsulate
        /// the underlying error in a .NET framework exception and throw it.
        /// </summary>
        /// <param name="returnValue"></param>
        public static void FailOnError(bool returnValue)
        {
            // check the return value to see if an error occurred
            if (!returnValue)
            {
                // False counts as failure, as with Win32 functions that return BOOL.
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
        }

        /// <summary>
        /// Call this method to check if a native method has failed, and if so, encapsulate
        /// the underlying error in a .NET framework exception and throw it.
        /// </summary>
        /// <param name="returnValue"></param>
        public static void FailOnError(IntPtr returnValue)
        {
            // check the return value to see if an error occurred
            if (returnValue == IntPtr.Zero)
            {
                // A null handle or pointer counts as failure.
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
        }
    }
}
