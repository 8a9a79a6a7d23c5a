using System;

namespace SELVEREN.MobileBridge
{
    /// <summary>
    /// OS detection runs once, in the static constructor, and the result is cached for the process
    /// lifetime.
    /// </summary>
    public static class Windows
    {
        /// <summary>
        /// Initializes static members of the <see cref="Windows"/> class.
        /// </summary>
        static Windows()
        {
            OperatingSystem os = Environment.OSVersion;
            int lMajor = os.Version.Major;
            int lMinor = os.Version.Minor;

            // Major 5 with minor 1 or 2 is reported as Xp. Major 5 with minor 0 falls through to
            // Other.
            if (lMajor == 5 && (lMinor == 1 || lMinor == 2))
            {
                OperatingSystemName = OperatingSystemName.Xp;
                return;
            }

            // Any major other than 5 or 6 is reported as Other, so later Windows releases never
            // map to a named value.
            if (lMajor != 6)
            {
                OperatingSystemName = OperatingSystemName.Other;
                return;
            }

            // Within major 6, only minors 0 and 1 are named. For example, 6.2 yields Other.
            switch (lMinor)
            {
                case 0:
                    OperatingSystemName = OperatingSystemName.Vista;
                    break;

                case 1:
                    OperatingSystemName = OperatingSystemName.Seven;
                    break;
                default:
                    OperatingSystemName = OperatingSystemName.Other;
                    break;
            }
        }

        /// <summary>
        /// Gets a value indicating whether the operating system (OS) is a 64-bit operating system.
        /// </summary>
        /// <returns>true if the OS is a 64-bit operating system; otherwise false.</returns>
        /// <remarks>
        /// This operation is not supported on Windows 2000 or earlier.
        /// </remarks>
        public static bool Is64BitOperatingSystem
        {
            get
            {
                // A 64-bit process can only run on a 64-bit OS, so the native probe is skipped.
                if (Is64BitProcess)
                {
                    return true;
                }

                bool isWow64;
                // The export is probed before calling it so the P/Invoke does not fail on systems
                // where kernel32 lacks IsWow64Process. A 32-bit process under WOW64 reports true.
                if (ModuleContainsFunction("kernel32.dll", "IsWow64Process") && NativeMethods.IsWow64Process(NativeMethods.GetCurrentProcess(), out isWow64))
                {
                    return isWow64;
                }

                // Reached when the export is missing or the call fails, and treated as 32-bit.
                return false;
            }
        }

        /// <summary>
        /// Gets a value indicating whether this process is 64 bit.
        /// </summary>
        /// <value><c>true</c> if this process is 64 bit; otherwise, <c>false</c>.</value>
        public static bool Is64BitProcess
        {
            get
            {
                return IntPtr.Size == 8;
            }
        }

        /// <summary>
        /// Gets the name of the windows OS.
        /// </summary>
        /// <value>The name of the OS.</value>
        public static OperatingSystemName OperatingSystemName
        {
            get;
            private set;
        }

        /// <summary>
        /// Determines if a module contains a method.
        /// </summary>
        /// <param name="moduleName">Name of the module.</param>
        /// <param name="methodName">Name of the method.</param>
        /// <returns><c>true</c> if the module contains the method; otherwise <c>false</c>.</returns>
        private static bool ModuleContainsFunction(string moduleName, string methodName)
        {
            IntPtr hModule = NativeMethods.GetModuleHandle(moduleName);
            // Both the module handle and the export address must be non-zero.
            return hModule != IntPtr.Zero && NativeMethods.GetProcAddress(hModule, methodName) != IntPtr.Zero;
        }
    }
}
