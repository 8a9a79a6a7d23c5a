// Stand-in for the RAPI device access library (System.Devices): the storage of the simulated
// handheld. A device folder holds
//   Files\           the handheld's file system (device path \My Documents\a.txt is Files/My Documents/a.txt),
//   registry.xml     its registry,
//   processes.log    the processes started on it, one "program<TAB>command line" a line (recorded, never run),
//   attributes.txt   file attributes this machine's file system can't keep ("device path<TAB>System, Hidden").
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Xml.Linq;

namespace System.Devices
{
    internal sealed class DeviceConnection
    {
        private readonly object _registryLock = new object();

        internal DeviceConnection(string folder)
        {
            Folder = Path.GetFullPath(folder);
            Directory.CreateDirectory(FilesRoot);
            Connected = true;
        }

        internal volatile bool Connected;

        internal string Folder { get; private set; }

        internal string FilesRoot
        {
            get { return Path.Combine(Folder, "Files"); }
        }

        internal static DeviceConnection FromSetting()
        {
            string folder = Environment.GetEnvironmentVariable("SIMULATED_HANDHELD");
            return string.IsNullOrEmpty(folder) ? null : new DeviceConnection(folder);
        }

        /// <summary>Maps a device path (either separator) into the device folder.</summary>
        internal string ToLocal(string devicePath)
        {
            if (devicePath == null)
                throw new ArgumentNullException("devicePath");
            var parts = devicePath.Split(new[] { '\\', '/' }, StringSplitOptions.RemoveEmptyEntries);
            return parts.Aggregate(FilesRoot, Path.Combine);
        }

        internal string ToDevice(string localPath)
        {
            string relative = localPath.Substring(FilesRoot.Length).Replace(Path.DirectorySeparatorChar, '\\');
            return relative.StartsWith("\\") ? relative : "\\" + relative;
        }

        internal void RecordProcess(string applicationName, string commandLine)
        {
            File.AppendAllText(Path.Combine(Folder, "processes.log"), applicationName + "\t" + commandLine + Environment.NewLine);
        }

        internal FileAttributes ExtraAttributes(string devicePath)
        {
            string file = Path.Combine(Folder, "attributes.txt");
            if (!File.Exists(file))
                return 0;
            string local = ToLocal(devicePath);
            FileAttributes result = 0;
            foreach (var line in File.ReadAllLines(file))
            {
                var fields = line.Split('\t');
                if (fields.Length == 2 && string.Equals(ToLocal(fields[0]), local, StringComparison.OrdinalIgnoreCase))
                    result |= (FileAttributes)Enum.Parse(typeof(FileAttributes), fields[1]);
            }
            return result;
        }

        /// <summary>
        /// Runs a registry operation on the registry file; a change is saved when the operation
        /// returns.
        /// </summary>
        internal T WithRegistry<T>(bool save, Func<XElement, T> operation)
        {
            string file = Path.Combine(Folder, "registry.xml");
            lock (_registryLock)
            {
                XElement registry = File.Exists(file) ? XElement.Load(file) : new XElement("registry");
                T result = operation(registry);
                if (save)
                    registry.Save(file);
                return result;
            }
        }

        /// <summary>
        /// The handheld's id hashed with the caller's data, as Windows Mobile's GetDeviceUniqueID
        /// answers; the id itself is made once and kept in the registry (HKLM\Ident, UniqueId).
        /// </summary>
        internal byte[] GetUniqueId(byte[] applicationData)
        {
            byte[] deviceId = WithRegistry(true, registry =>
            {
                var ident = RegistryXml.Find(registry, new[] { "HKEY_LOCAL_MACHINE", "Ident" }, true);
                var value = RegistryXml.FindValue(ident, "UniqueId");
                if (value == null)
                    RegistryXml.SetValue(ident, "UniqueId", Guid.NewGuid().ToByteArray(), Microsoft.Win32.RegistryValueKind.Binary);
                return (byte[])RegistryXml.GetValue(ident, "UniqueId", null);
            });
            using (var sha1 = SHA1.Create())
                return sha1.ComputeHash(deviceId.Concat(applicationData ?? new byte[0]).ToArray());
        }
    }
}
