// Stand-in for System.Devices.RemoteDevice of the RAPI device access library: the simulated
// handheld (see DeviceConnection for its folder). Processes are recorded, not run, so no window
// ever shows on it. Every call fails with RapiException once the handheld is disconnected or this
// object is disposed.
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using Microsoft.Win32;

namespace System.Devices
{
    public enum SpecialFolder
    {
        ApplicationData,
        Desktop,
        Favorites,
        Fonts,
        MyDocuments,
        MyPictures,
        ProgramFiles,
        StartMenu,
        Startup,
        Windows
    }

    public enum GetWindowCommand
    {
        First = 0,
        Last = 1,
        Next = 2,
        Previous = 3,
        Owner = 4,
        Child = 5
    }

    [Flags]
    public enum ProcessCreationFlags
    {
        None = 0
    }

    public class RemoteDevice : IDisposable
    {
        private readonly DeviceConnection _connection;
        private bool _disposed;

        internal RemoteDevice(DeviceConnection connection)
        {
            _connection = connection;
        }

        internal DeviceConnection Connection
        {
            get
            {
                CheckConnected();
                return _connection;
            }
        }

        internal void CheckConnected()
        {
            if (_disposed || !_connection.Connected)
                throw new RapiException("The device is not connected.");
        }

        /// <summary>The device name from HKLM\Ident, Name, else the device folder's name.</summary>
        public string Name
        {
            get
            {
                var name = DeviceRegistryLocalMachine.OpenSubKey("Ident");
                return (name == null ? null : name.GetValue("Name", null) as string) ?? Path.GetFileName(Connection.Folder);
            }
        }

        public DeviceRegistryKey DeviceRegistryClassesRoot
        {
            get { return new DeviceRegistryKey(this, "HKEY_CLASSES_ROOT"); }
        }

        public DeviceRegistryKey DeviceRegistryCurrentUser
        {
            get { return new DeviceRegistryKey(this, "HKEY_CURRENT_USER"); }
        }

        public DeviceRegistryKey DeviceRegistryLocalMachine
        {
            get { return new DeviceRegistryKey(this, "HKEY_LOCAL_MACHINE"); }
        }

        public DeviceRegistryKey DeviceRegistryUsers
        {
            get { return new DeviceRegistryKey(this, "HKEY_USERS"); }
        }

        public string GetFolderPath(SpecialFolder folder)
        {
            CheckConnected();
            switch (folder)
            {
                case SpecialFolder.ApplicationData: return @"\Application Data";
                case SpecialFolder.Desktop: return @"\Windows\Desktop";
                case SpecialFolder.Favorites: return @"\Windows\Favorites";
                case SpecialFolder.Fonts: return @"\Windows\Fonts";
                case SpecialFolder.MyDocuments: return @"\My Documents";
                case SpecialFolder.MyPictures: return @"\My Documents\My Pictures";
                case SpecialFolder.ProgramFiles: return @"\Program Files";
                case SpecialFolder.StartMenu: return @"\Windows\Start Menu";
                case SpecialFolder.Startup: return @"\Windows\StartUp";
                default: return @"\Windows";
            }
        }

        public string GetTempPath()
        {
            Directory.CreateDirectory(Connection.ToLocal(@"\Temp"));
            return @"\Temp\";
        }

        public IntPtr GetWindow(IntPtr hWnd, GetWindowCommand command)
        {
            CheckConnected();
            return IntPtr.Zero;
        }

        public string GetWindowClassName(IntPtr hWnd)
        {
            CheckConnected();
            throw new RapiException("There is no such window on the device.");
        }

        public void CreateProcess(string applicationName, string commandLine, ProcessCreationFlags creationFlags)
        {
            Connection.RecordProcess(applicationName, commandLine);
        }

        /// <summary>
        /// Calls a function of a DLL on the device. The simulated handheld plays the two exports
        /// the desktop calls on the project's device-side helper DLL: GetUniqueId answers the
        /// device id hashed with the input; InstallCab runs wceload (recorded) with the options
        /// and cab path given as a zero-padded string, and answers return value 0 and error 0.
        /// </summary>
        public byte[] Invoke(string dllPath, string functionName, byte[] input)
        {
            var connection = Connection;
            if (!File.Exists(connection.ToLocal(dllPath)))
                throw new RapiException(string.Format("The module {0} was not found on the device.", dllPath));
            switch (functionName)
            {
                case "GetUniqueId":
                    return connection.GetUniqueId(input);
                case "InstallCab":
                    connection.RecordProcess(@"\Windows\wceload.exe", DecodeString(input));
                    return new byte[8];
                default:
                    throw new RapiException(string.Format("The module {0} has no function {1}.", dllPath, functionName));
            }
        }

        public void Dispose()
        {
            _disposed = true;
        }

        /// <summary>UTF-16 when every second byte of the first character is zero, else UTF-8.</summary>
        private static string DecodeString(byte[] input)
        {
            bool utf16 = input.Length > 1 && input[1] == 0;
            string text = (utf16 ? Encoding.Unicode : Encoding.UTF8).GetString(input);
            int end = text.IndexOf('\0');
            return end < 0 ? text : text.Substring(0, end);
        }

        public class DeviceRegistryKey : IDisposable
        {
            private readonly RemoteDevice _device;
            private readonly string[] _path;

            internal DeviceRegistryKey(RemoteDevice device, params string[] path)
            {
                _device = device;
                _path = path;
            }

            /// <summary>
            /// Close and Dispose do nothing in this stub: the key holds only its device and path,
            /// so calls on it still work afterwards, whereas a key of the library closes its
            /// registry handle on the device.
            /// </summary>
            public void Close()
            {
            }

            public void Dispose()
            {
            }

            public DeviceRegistryKey CreateSubKey(string subkey)
            {
                var path = _path.Concat(Split(subkey)).ToArray();
                _device.Connection.WithRegistry(true, r => RegistryXml.Find(r, path, true));
                return new DeviceRegistryKey(_device, path);
            }

            /// <summary>Returns null when the subkey does not exist.</summary>
            public DeviceRegistryKey OpenSubKey(string subkey)
            {
                var path = _path.Concat(Split(subkey)).ToArray();
                bool exists = _device.Connection.WithRegistry(false, r => RegistryXml.Find(r, path, false) != null);
                return exists ? new DeviceRegistryKey(_device, path) : null;
            }

            public void DeleteSubKey(string subkey, bool recursive)
            {
                var path = _path.Concat(Split(subkey)).ToArray();
                _device.Connection.WithRegistry(true, r =>
                {
                    var key = RegistryXml.Find(r, path, false);
                    if (key == null)
                        throw new ArgumentException("The subkey does not exist.", "subkey");
                    if (!recursive && key.Elements("key").Any())
                        throw new InvalidOperationException("The subkey has subkeys.");
                    key.Remove();
                    return true;
                });
            }

            public void DeleteValue(string name)
            {
                Update(key =>
                {
                    var value = RegistryXml.FindValue(key, name);
                    if (value == null)
                        throw new ArgumentException("The value does not exist.", "name");
                    value.Remove();
                });
            }

            public string[] GetSubKeyNames()
            {
                return Read(key => key.Elements("key").Select(k => (string)k.Attribute("name")).ToArray());
            }

            public string[] GetValueNames()
            {
                return Read(key => key.Elements("value").Select(v => (string)v.Attribute("name")).ToArray());
            }

            public object GetValue(string name, object defaultValue)
            {
                return Read(key => RegistryXml.GetValue(key, name, defaultValue));
            }

            public RegistryValueKind GetValueKind(string name)
            {
                return Read(key =>
                {
                    var value = RegistryXml.FindValue(key, name);
                    if (value == null)
                        throw new IOException("The value does not exist.");
                    return RegistryXml.GetKind(value);
                });
            }

            public void SetValue(string name, object value)
            {
                SetValue(name, value, RegistryXml.KindOf(value));
            }

            public void SetValue(string name, object value, RegistryValueKind valueKind)
            {
                Update(key => RegistryXml.SetValue(key, name, value, valueKind));
            }

            private static string[] Split(string subkey)
            {
                return (subkey ?? string.Empty).Split(new[] { '\\' }, StringSplitOptions.RemoveEmptyEntries);
            }

            private T Read<T>(Func<XElement, T> operation)
            {
                return _device.Connection.WithRegistry(false, r =>
                {
                    // A root key is there even while nothing is stored under it.
                    var key = RegistryXml.Find(r, _path, _path.Length == 1);
                    if (key == null)
                        throw new IOException("The key has been deleted.");
                    return operation(key);
                });
            }

            private void Update(Action<XElement> operation)
            {
                _device.Connection.WithRegistry(true, r =>
                {
                    var key = RegistryXml.Find(r, _path, _path.Length == 1);
                    if (key == null)
                        throw new IOException("The key has been deleted.");
                    operation(key);
                    return true;
                });
            }
        }
    }
}
