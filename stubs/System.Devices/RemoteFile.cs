// Stand-in for System.Devices.RemoteFile, RemoteDirectory and RemoteFileStream of the RAPI device
// access library: files and folders of the simulated handheld, kept under its folder's Files\
// (see DeviceConnection). Paths are device paths such as \My Documents\a.txt.
using System.IO;
using System.Linq;

namespace System.Devices
{
    public static class RemoteFile
    {
        private const int CopyBufferSize = 64 * 1024;

        public static void CopyFileToDevice(RemoteDevice device, string desktopFileName, string deviceFileName, bool overwrite)
        {
            CopyFileToDevice(device, desktopFileName, deviceFileName, overwrite, null);
        }

        /// <summary>The progress handler gets the percentage copied after each block.</summary>
        public static void CopyFileToDevice(RemoteDevice device, string desktopFileName, string deviceFileName, bool overwrite, Action<float> progress)
        {
            Copy(desktopFileName, device.Connection.ToLocal(deviceFileName), overwrite, progress);
        }

        public static void CopyFileFromDevice(RemoteDevice device, string deviceFileName, string desktopFileName, bool overwrite)
        {
            CopyFileFromDevice(device, deviceFileName, desktopFileName, overwrite, null);
        }

        public static void CopyFileFromDevice(RemoteDevice device, string deviceFileName, string desktopFileName, bool overwrite, Action<float> progress)
        {
            Copy(device.Connection.ToLocal(deviceFileName), desktopFileName, overwrite, progress);
        }

        public static void Copy(RemoteDevice device, string sourceFileName, string destinationFileName, bool overwrite)
        {
            File.Copy(device.Connection.ToLocal(sourceFileName), device.Connection.ToLocal(destinationFileName), overwrite);
        }

        public static void Delete(RemoteDevice device, string fileName)
        {
            File.Delete(device.Connection.ToLocal(fileName));
        }

        public static bool Exists(RemoteDevice device, string fileName)
        {
            return File.Exists(device.Connection.ToLocal(fileName));
        }

        public static FileAttributes GetAttributes(RemoteDevice device, string fileName)
        {
            var connection = device.Connection;
            return File.GetAttributes(connection.ToLocal(fileName)) | connection.ExtraAttributes(fileName);
        }

        public static DateTime GetCreationTime(RemoteDevice device, string fileName)
        {
            return File.GetCreationTime(device.Connection.ToLocal(fileName));
        }

        public static DateTime GetLastAccessTime(RemoteDevice device, string fileName)
        {
            return File.GetLastAccessTime(device.Connection.ToLocal(fileName));
        }

        public static DateTime GetLastWriteTime(RemoteDevice device, string fileName)
        {
            return File.GetLastWriteTime(device.Connection.ToLocal(fileName));
        }

        public static void Move(RemoteDevice device, string sourceFileName, string destinationFileName)
        {
            File.Move(device.Connection.ToLocal(sourceFileName), device.Connection.ToLocal(destinationFileName));
        }

        private static void Copy(string source, string destination, bool overwrite, Action<float> progress)
        {
            if (!overwrite && File.Exists(destination))
                throw new IOException(string.Format("The file {0} already exists.", destination));
            using (var input = new FileStream(source, FileMode.Open, FileAccess.Read))
            using (var output = new FileStream(destination, FileMode.Create, FileAccess.Write))
            {
                var buffer = new byte[CopyBufferSize];
                long copied = 0;
                int read;
                while ((read = input.Read(buffer, 0, buffer.Length)) > 0)
                {
                    output.Write(buffer, 0, read);
                    copied += read;
                    if (progress != null)
                        progress(copied * 100f / input.Length);
                }
                if (progress != null && input.Length == 0)
                    progress(100f);
            }
        }
    }

    public static class RemoteDirectory
    {
        /// <summary>Like the device, makes one folder: its parent must exist.</summary>
        public static void CreateDirectory(RemoteDevice device, string path)
        {
            string local = device.Connection.ToLocal(path);
            if (!Directory.Exists(Path.GetDirectoryName(local)))
                throw new DirectoryNotFoundException(string.Format("The parent folder of {0} does not exist.", path));
            Directory.CreateDirectory(local);
        }

        public static void Delete(RemoteDevice device, string path, bool recursive)
        {
            Directory.Delete(device.Connection.ToLocal(path), recursive);
        }

        public static bool Exists(RemoteDevice device, string path)
        {
            return Directory.Exists(device.Connection.ToLocal(path));
        }

        public static DateTime GetCreationTime(RemoteDevice device, string path)
        {
            return Directory.GetCreationTime(device.Connection.ToLocal(path));
        }

        public static DateTime GetLastAccessTime(RemoteDevice device, string path)
        {
            return Directory.GetLastAccessTime(device.Connection.ToLocal(path));
        }

        public static DateTime GetLastWriteTime(RemoteDevice device, string path)
        {
            return Directory.GetLastWriteTime(device.Connection.ToLocal(path));
        }

        public static string[] GetDirectories(RemoteDevice device, string path)
        {
            return GetDirectories(device, path, "*");
        }

        public static string[] GetDirectories(RemoteDevice device, string path, string searchPattern)
        {
            var connection = device.Connection;
            return Directory.GetDirectories(connection.ToLocal(path), searchPattern).Select(connection.ToDevice).ToArray();
        }

        public static string[] GetFiles(RemoteDevice device, string path)
        {
            return GetFiles(device, path, "*");
        }

        public static string[] GetFiles(RemoteDevice device, string path, string searchPattern)
        {
            var connection = device.Connection;
            return Directory.GetFiles(connection.ToLocal(path), searchPattern).Select(connection.ToDevice).ToArray();
        }

        public static void Move(RemoteDevice device, string sourcePath, string destinationPath)
        {
            Directory.Move(device.Connection.ToLocal(sourcePath), device.Connection.ToLocal(destinationPath));
        }
    }

    public class RemoteFileStream : Stream
    {
        private readonly RemoteDevice _device;
        private readonly FileStream _stream;

        public RemoteFileStream(RemoteDevice device, string fileName, FileMode mode, FileAccess access, FileShare share)
        {
            _device = device;
            _stream = new FileStream(device.Connection.ToLocal(fileName), mode, access, share);
            Name = fileName;
        }

        public string Name { get; private set; }

        public override bool CanRead { get { return Checked(_stream).CanRead; } }

        public override bool CanSeek { get { return Checked(_stream).CanSeek; } }

        public override bool CanWrite { get { return Checked(_stream).CanWrite; } }

        public override long Length { get { return Checked(_stream).Length; } }

        public override long Position
        {
            get { return Checked(_stream).Position; }
            set { Checked(_stream).Position = value; }
        }

        public override void Flush()
        {
            Checked(_stream).Flush();
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            return Checked(_stream).Read(buffer, offset, count);
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            return Checked(_stream).Seek(offset, origin);
        }

        public override void SetLength(long value)
        {
            Checked(_stream).SetLength(value);
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            Checked(_stream).Write(buffer, offset, count);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
                _stream.Dispose();
            base.Dispose(disposing);
        }

        private FileStream Checked(FileStream stream)
        {
            _device.CheckConnected();
            return stream;
        }
    }
}
