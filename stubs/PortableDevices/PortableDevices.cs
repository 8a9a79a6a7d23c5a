// Stand-in for the PortableDevices wrapper of Windows Portable Devices (MTP): a simulated device is a
// local folder. The devices are the sub-folders of the folder named by the PORTABLE_DEVICES_ROOT
// environment variable (none when it is unset); a device's sub-folders are its storages. Object ids
// are full local paths.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace PortableDevices
{
    public abstract class PortableDeviceObject
    {
        protected PortableDeviceObject(string id, string name) { Id = id; Name = name; }
        public string Id { get; }
        public string Name { get; }
    }

    public class PortableDeviceFile : PortableDeviceObject
    {
        public PortableDeviceFile(string id, string name) : base(id, name) { }
        public string Path => Id;
    }

    public class PortableDeviceFolder : PortableDeviceObject
    {
        public PortableDeviceFolder(string id, string name) : base(id, name) { }
        public IList<PortableDeviceObject> Files { get; } = new List<PortableDeviceObject>();
    }

    public class PortableDevice
    {
        private bool _connected;
        public PortableDevice(string deviceId) { DeviceId = deviceId; }
        public string DeviceId { get; }
        /// <summary>
        /// A device's name here is its folder's name; under Windows Portable Devices it is the
        /// friendly name the device itself reports.
        /// </summary>
        public string FriendlyName => System.IO.Path.GetFileName(DeviceId);

        /// <summary>
        /// Connecting here only sets the flag that the other calls check. No device is opened,
        /// unlike Windows Portable Devices, where a device must be opened before its content can be
        /// read.
        /// </summary>
        public void Connect() => _connected = true;
        public void Disconnect() => _connected = false;

        public PortableDeviceFolder GetContentsNonRecursive()
        {
            var root = new PortableDeviceFolder(DeviceId, "DEVICE");
            GetContentsNonRecursive(root);
            return root;
        }

        public void GetContentsNonRecursive(PortableDeviceFolder folder)
        {
            AssertConnected();
            folder.Files.Clear();
            foreach (var d in Directory.GetDirectories(folder.Id).OrderBy(x => x)) folder.Files.Add(new PortableDeviceFolder(d, System.IO.Path.GetFileName(d)));
            foreach (var f in Directory.GetFiles(folder.Id).OrderBy(x => x)) folder.Files.Add(new PortableDeviceFile(f, System.IO.Path.GetFileName(f)));
        }

        public byte[] DownloadFileToStream(PortableDeviceFile file) { AssertConnected(); return File.ReadAllBytes(file.Id); }

        public void DownloadFile(PortableDeviceFile file, string saveToPath)
        {
            AssertConnected();
            var target = Directory.Exists(saveToPath) ? System.IO.Path.Combine(saveToPath, file.Name) : saveToPath;
            File.Copy(file.Id, target, true);
        }

        public void TransferContentToDevice(string fileName, string parentObjectId)
        {
            AssertConnected();
            File.Copy(fileName, System.IO.Path.Combine(parentObjectId, System.IO.Path.GetFileName(fileName)), true);
        }

        public void TransferContentToDeviceFromStream(string fileName, Stream stream, string parentObjectId)
        {
            AssertConnected();
            using (var target = File.Create(System.IO.Path.Combine(parentObjectId, fileName))) stream.CopyTo(target);
        }

        public string CreateFolder(string parentObjectId, string folderName)
        {
            AssertConnected();
            return Directory.CreateDirectory(System.IO.Path.Combine(parentObjectId, folderName)).FullName;
        }

        public void DeleteFile(PortableDeviceFile file) { AssertConnected(); File.Delete(file.Id); }

        private void AssertConnected()
        {
            if (!_connected) throw new InvalidOperationException("The device is not connected.");
        }
    }

    public class PortableDeviceCollection : IEnumerable<PortableDevice>
    {
        private readonly List<PortableDevice> _devices = new List<PortableDevice>();

        public void Refresh()
        {
            _devices.Clear();
            var root = Environment.GetEnvironmentVariable("PORTABLE_DEVICES_ROOT");
            if (string.IsNullOrEmpty(root) || !Directory.Exists(root)) return;
            foreach (var d in Directory.GetDirectories(root).OrderBy(x => x)) _devices.Add(new PortableDevice(d));
        }

        public IEnumerator<PortableDevice> GetEnumerator() => _devices.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
