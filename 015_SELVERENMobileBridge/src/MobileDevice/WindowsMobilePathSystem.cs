/*
 * Implements IPath for device paths by plain string work on backslashes. Combine,
 * GetDirectoryName, GetFileName and GetFileNameWithoutExtension therefore never reach the device.
 * GetTempPath asks the device through RunTask, and GetRandomFileName comes from the desktop's
 * System.IO.Path.
 */
using System;
using System.Devices;
using SELVEREN.Common.Storage;
using SELVEREN.Common.Tasks;

namespace SELVEREN.MobileBridge.MobileDevice
{
    /// <summary>
    /// Paths on the device, which are rooted at a backslash whatever this computer's separator is.
    /// </summary>
    internal class WindowsMobilePathSystem : WindowsMobileTasker<MobileDeviceIOException>, IPath
    {
        private const char Separator = '\\';
        private readonly RemoteDevice _remoteDevice;

        internal WindowsMobilePathSystem(RemoteDevice remoteDevice, TaskBroker taskBroker)
            : base(taskBroker)
        {
            if (remoteDevice == null)
                throw new ArgumentNullException("remoteDevice");

            _remoteDevice = remoteDevice;
        }

        #region IPath Members

        /// <summary>
        /// A rooted second path replaces the first, as on the desktop.
        /// </summary>
        public string Combine(string path1, string path2)
        {
            if (path1 == null)
                throw new ArgumentNullException("path1");
            if (path2 == null)
                throw new ArgumentNullException("path2");

            // An empty first path, or a second path starting with a backslash, returns the second
            // as is. For example, Combine(\Temp, \Windows) gives \Windows.
            if (path1.Length == 0 || path2.StartsWith(Separator.ToString()))
                return path2;

            // TrimEnd drops every trailing backslash before exactly one is added. So Combine(\, a)
            // gives \a and Combine(\Temp\, a) gives \Temp\a.
            return path1.TrimEnd(Separator) + Separator + path2;
        }

        /// <summary>
        /// Null for the root, empty for a bare name.
        /// </summary>
        public string GetDirectoryName(string path)
        {
            if (path == null || path == Separator.ToString())
                return null;

            int index = path.LastIndexOf(Separator);
            if (index < 0)
                return string.Empty;

            // A separator at index 0 keeps the root: \a.txt gives \, while both \Temp\a.txt and
            // \Temp\ give \Temp.
            return index == 0 ? Separator.ToString() : path.Substring(0, index);
        }

        public string GetFileName(string path)
        {
            if (path == null)
                return null;

            // With no separator, LastIndexOf returns -1, so the whole path is the name. A path
            // ending in a backslash gives an empty name.
            return path.Substring(path.LastIndexOf(Separator) + 1);
        }

        public string GetFileNameWithoutExtension(string path)
        {
            string fileName = GetFileName(path);
            if (fileName == null)
                return null;

            // Only the last dot counts: a.tar.gz gives a.tar, and .profile gives an empty string.
            int dot = fileName.LastIndexOf('.');
            return dot < 0 ? fileName : fileName.Substring(0, dot);
        }

        public string GetRandomFileName()
        {
            return System.IO.Path.GetRandomFileName();
        }

        public string GetTempPath()
        {
            return RunTask(() => _remoteDevice.GetTempPath());
        }

        #endregion
    }
}
