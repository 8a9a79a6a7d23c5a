using System;
using SELVEREN.Common.Storage;

namespace SELVEREN.MobileBridge.MobileDevice
{
    /// <summary>
    /// A handheld attached to this computer: its file system and a transport to copy files to and
    /// from it. Every member but DeviceAvailable needs the device to be available.
    /// </summary>
    public interface IMobileDevice
    {
        /// <summary>Raised when the device is available or unavailable.</summary>
        event EventHandler<MobileDeviceAvailabilityChangedEventArgs> DeviceAvailabilityChanged;

        bool DeviceAvailable { get; }

        FileSystem FileSystem { get; }

        string Name { get; }

        IMobileDeviceTransport Transport { get; }

        /// <summary>Releases this attachment to the device.</summary>
        void Detach();
    }
}
