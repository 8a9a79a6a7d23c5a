using System;
using Microsoft.Win32;

namespace SELVEREN.MobileBridge.MobileDevice
{
    /// <summary>
    /// The root keys of the device registry.
    /// </summary>
    public interface IMobileDeviceRegistry
    {
        IMobileDeviceRegistryKey ClassesRoot { get; }

        IMobileDeviceRegistryKey CurentUser { get; }

        IMobileDeviceRegistryKey LocalMachine { get; }

        IMobileDeviceRegistryKey Users { get; }
    }

    /// <summary>
    /// A key of the device registry; subkey paths are separated by backslashes.
    /// </summary>
    public interface IMobileDeviceRegistryKey : IDisposable
    {
        void Close();

        IMobileDeviceRegistryKey CreateSubKey(string subkey);

        void DeleteSubKey(string subKey, bool recursive);

        void DeleteValue(string name);

        string[] GetSubKeyNames();

        object GetValue(string name, object defaultValue);

        RegistryValueKind GetValueKind(string name);

        string[] GetValueNames();

        IMobileDeviceRegistryKey OpenSubKey(string subkey);

        void SetValue(string name, object value, RegistryValueKind valueKind);

        void SetValue(string name, object value);
    }
}
