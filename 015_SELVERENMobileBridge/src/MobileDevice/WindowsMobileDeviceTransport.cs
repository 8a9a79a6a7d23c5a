/*
 * Copies single files between the desktop and a connected device, in both directions. Each
 * overload hands one RemoteFile copy call to the inherited RunTask instead of calling the device
 * directly, so every copy goes through the TaskBroker given at construction. Overloads without an
 * overwrite flag pass false. Overloads with a progress handler forward it unchanged as an
 * Action<float>.
 */
using System;
using System.Devices;
using SELVEREN.Common;
using SELVEREN.Common.Storage;
using SELVEREN.Common.Tasks;

namespace SELVEREN.MobileBridge.MobileDevice
{
    internal partial class WindowsMobileDeviceTransport : WindowsMobileTasker<MobileDeviceIOException>, IMobileDeviceTransport
    {
        /// <summary>
        /// The device every copy targets; it is set once and is never null after construction.
        /// </summary>
        private readonly RemoteDevice _remoteDevice;

        internal WindowsMobileDeviceTransport(RemoteDevice remoteDevice, TaskBroker taskBroker)
            : base(taskBroker)
        {
            if (remoteDevice == null)
                throw new ArgumentNullException("remoteDevice");
            if (taskBroker == null)
                throw new ArgumentNullException("taskBroker");

            // Only the device is stored here; the broker has already been handed to the base
            // constructor.
            _remoteDevice = remoteDevice;
        }

        #region ITransport Members

        /// <summary>
        /// An existing desktop file is not overwritten by this overload, since overwrite is passed
        /// as false.
        /// </summary>
        public void CopyFileFromMobileDevice(string mobileDevicePath, string desktopPath)
        {
            RunTask(() => RemoteFile.CopyFileFromDevice(_remoteDevice, mobileDevicePath, desktopPath, false));
        }

        public void CopyFileFromMobileDevice(string mobileDevicePath, string desktopPath, Action<float> progressHandler)
        {
            RunTask(() => RemoteFile.CopyFileFromDevice(_remoteDevice, mobileDevicePath, desktopPath, false, progressHandler));
        }

        public void CopyFileFromMobileDevice(string mobileDevicePath, string desktopPath, bool overwrite)
        {
            RunTask(() => RemoteFile.CopyFileFromDevice(_remoteDevice, mobileDevicePath, desktopPath, overwrite));
        }

        /// <summary>
        /// Full from-device form. The shorter from-device overloads differ only in passing false
        /// for overwrite or leaving out the handler.
        /// </summary>
        public void CopyFileFromMobileDevice(string mobileDevicePath, string desktopPath, bool overwrite, Action<float> progressHandler)
        {
            RunTask(() => RemoteFile.CopyFileFromDevice(_remoteDevice, mobileDevicePath, desktopPath, overwrite, progressHandler));
        }

        /// <summary>
        /// Argument order flips for this direction: the desktop source comes first and the device
        /// target second. Overwrite is false.
        /// </summary>
        public void CopyFileToMobileDevice(string desktopPath, string mobileDevicePath)
        {
            RunTask(() => RemoteFile.CopyFileToDevice(_remoteDevice, desktopPath, mobileDevicePath, false));
        }

        public void CopyFileToMobileDevice(string desktopPath, string mobileDevicePath, Action<float> progressHandler)
        {
            RunTask(() => RemoteFile.CopyFileToDevice(_remoteDevice, desktopPath, mobileDevicePath, false, progressHandler));
        }

        public void CopyFileToMobileDevice(string desktopPath, string mobileDevicePath, bool overwrite)
        {
            RunTask(() => RemoteFile.CopyFileToDevice(_remoteDevice, desktopPath, mobileDevicePath, overwrite));
        }

        /// <summary>
        /// Full to-device form: overwrite and the progress handler are both forwarded as given.
        /// </summary>
        public void CopyFileToMobileDevice(string desktopPath, string mobileDevicePath, bool overwrite, Action<float> progressHandler)
        {
            RunTask(() => RemoteFile.CopyFileToDevice(_remoteDevice, desktopPath, mobileDevicePath, overwrite, progressHandler));
        }

        #endregion
    }
}
