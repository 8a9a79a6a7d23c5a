using System;

namespace SELVEREN.MobileBridge.MobileDevice
{
    /// <summary>
    /// Tells whether the device became available or unavailable.
    /// </summary>
    public class MobileDeviceAvailabilityChangedEventArgs : EventArgs
    {
        public MobileDeviceAvailabilityChangedEventArgs(bool mobileDeviceAvailable)
        {
            MobileDeviceAvailable = mobileDeviceAvailable;
        }

        public bool MobileDeviceAvailable { get; private set; }
    }
}
