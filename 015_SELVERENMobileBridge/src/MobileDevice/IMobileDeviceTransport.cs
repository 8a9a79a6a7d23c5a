using System;

namespace SELVEREN.MobileBridge.MobileDevice
{
    /// <summary>
    /// Copies files between this computer and the device. Without an overwrite flag an existing
    /// destination is not overwritten; a progress handler gets the percentage copied.
    /// </summary>
    public interface IMobileDeviceTransport
    {
        void CopyFileFromMobileDevice(string mobileDevicePath, string desktopPath);

        void CopyFileFromMobileDevice(string mobileDevicePath, string desktopPath, Action<float> progressHandler);

        void CopyFileFromMobileDevice(string mobileDevicePath, string desktopPath, bool overwrite);

        void CopyFileFromMobileDevice(string mobileDevicePath, string desktopPath, bool overwrite, Action<float> progressHandler);

        void CopyFileToMobileDevice(string desktopPath, string mobileDevicePath);

        void CopyFileToMobileDevice(string desktopPath, string mobileDevicePath, Action<float> progressHandler);

        void CopyFileToMobileDevice(string desktopPath, string mobileDevicePath, bool overwrite);

        void CopyFileToMobileDevice(string desktopPath, string mobileDevicePath, bool overwrite, Action<float> progressHandler);
    }
}
