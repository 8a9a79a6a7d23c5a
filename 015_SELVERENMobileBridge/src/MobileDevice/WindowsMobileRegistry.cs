/*
 * Exposes the four root registry hives of a remote device as IMobileDeviceRegistryKey objects.
 * Each property read creates a new WindowsMobileRegistryKey inside RunTask and hands it the same
 * TaskBroker, so calls made through the key use that broker too.
 */
using System;
using System.Devices;
using SELVEREN.Common.Tasks;

namespace SELVEREN.MobileBridge.MobileDevice
{
    internal class WindowsMobileRegistry : WindowsMobileTasker<MobileDeviceRegistryException>, IMobileDeviceRegistry
    {
        private readonly RemoteDevice _remoteDevice;

        internal WindowsMobileRegistry(RemoteDevice remoteDevice, TaskBroker taskBroker)
            : base(taskBroker)
        {
            // A null device is rejected here, so the properties never need to check for it.
            if (remoteDevice == null)
            {
                throw new ArgumentNullException("remoteDevice");
            }

            _remoteDevice = remoteDevice;
        }

        public IMobileDeviceRegistryKey ClassesRoot
        {
            get
            {
                // Nothing is cached: every read creates a new key wrapper.
                return RunTask(() => new WindowsMobileRegistryKey(_remoteDevice.DeviceRegistryClassesRoot, TaskBroker));
            }
        }

        public IMobileDeviceRegistryKey CurentUser
        {
            get
            {
                // Opens the current-user hive; the property name is kept as spelled.
                return RunTask(() => new WindowsMobileRegistryKey(_remoteDevice.DeviceRegistryCurrentUser, TaskBroker));
            }
        }

        public IMobileDeviceRegistryKey LocalMachine
        {
            get
            {
                return RunTask(() => new WindowsMobileRegistryKey(_remoteDevice.DeviceRegistryLocalMachine, TaskBroker));
            }
        }

        public IMobileDeviceRegistryKey Users
        {
            get
            {
                return RunTask(() => new WindowsMobileRegistryKey(_remoteDevice.DeviceRegistryUsers, TaskBroker));
            }
        }
    }
}
