/*
 * Wraps a device registry key behind IMobileDeviceRegistryKey and passes every read, write, delete
 * and close through the inherited RunTask. Subkeys opened or created from it are wrapped again
 * with the same TaskBroker, so a whole tree of keys shares one broker.
 */
using System;
using System.Devices;
using SELVEREN.Common.Tasks;
using Microsoft.Win32;

namespace SELVEREN.MobileBridge.MobileDevice
{
    internal class WindowsMobileRegistryKey : WindowsMobileTasker<MobileDeviceRegistryException>, IMobileDeviceRegistryKey
    {
        /// <summary>
        /// The key every call acts on; it is never null after construction.
        /// </summary>
        private readonly RemoteDevice.DeviceRegistryKey _registryKey;

        internal WindowsMobileRegistryKey(RemoteDevice.DeviceRegistryKey registryKey, TaskBroker taskBroker) : base(taskBroker)
        {
            if (registryKey == null)
                throw new ArgumentNullException("registryKey");

            _registryKey = registryKey;
        }

        #region IMobileDeviceRegistryKey Members

        public void Close()
        {
            RunTask(_registryKey.Close);
        }

        public IMobileDeviceRegistryKey CreateSubKey(string subkey)
        {
            // The wrapping happens inside RunTask, so if the underlying CreateSubKey yields null,
            // the constructor throws ArgumentNullException there.
            return RunTask(() => new WindowsMobileRegistryKey(_registryKey.CreateSubKey(subkey), TaskBroker));
        }

        public void DeleteSubKey(string subKey, bool recursive)
        {
            RunTask(() => _registryKey.DeleteSubKey(subKey, recursive));
        }

        public void DeleteValue(string name)
        {
            RunTask(() => _registryKey.DeleteValue(name));
        }

        public string[] GetSubKeyNames()
        {
            return RunTask(() => _registryKey.GetSubKeyNames());
        }

        /// <summary>
        /// defaultValue is returned by the underlying key when the name is absent; this method does
        /// no conversion of its own.
        /// </summary>
        public object GetValue(string name, object defaultValue)
        {
            return RunTask(() => _registryKey.GetValue(name, defaultValue));
        }

        public RegistryValueKind GetValueKind(string name)
        {
            return RunTask(() => _registryKey.GetValueKind(name));
        }

        public string[] GetValueNames()
        {
            return RunTask(() => _registryKey.GetValueNames());
        }

        public IMobileDeviceRegistryKey OpenSubKey(string subkey)
        {
            // A null result from the underlying OpenSubKey is rejected by the wrapping
            // constructor, so this method does not return null for a missing subkey.
            return RunTask(() => new WindowsMobileRegistryKey(_registryKey.OpenSubKey(subkey), TaskBroker));
        }

        public void SetValue(string name, object value, RegistryValueKind valueKind)
        {
            RunTask(() => _registryKey.SetValue(name, value, valueKind));
        }

        public void SetValue(string name, object value)
        {
            RunTask(() => _registryKey.SetValue(name, value));
        }

        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            RunTask(_registryKey.Dispose);
        }

        #endregion
    }
}
