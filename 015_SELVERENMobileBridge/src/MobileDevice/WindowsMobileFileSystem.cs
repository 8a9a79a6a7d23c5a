/*
 * Implements IFile for the device. Each RemoteFile call, and each opening of a RemoteFileStream,
 * is handed to RunTask from WindowsMobileTasker on the shared task broker. The Open overloads
 * chain down to the four-argument one. On the way they fill in ReadWrite access (Write for Append)
 * and FileShare.None. Create, AppendAllText and ReadAllText open streams through those overloads,
 * and Touch combines Exists with Create. Streams come back wrapped in WindowsMobileFileStream
 * together with this instance.
 */
using System;
using System.Devices;
using System.IO;
using System.Text;
using SELVEREN.Common.Storage;
using SELVEREN.Common.Tasks;

namespace SELVEREN.MobileBridge.MobileDevice
{
    /// <summary>
    /// The files of the device; every call runs through the task broker, so failures surface as
    /// MobileDeviceIOException.
    /// </summary>
    internal class WindowsMobileFileSystem : WindowsMobileTasker<MobileDeviceIOException>, IFile
    {
        private readonly RemoteDevice _remoteDevice;

        internal WindowsMobileFileSystem(RemoteDevice remoteDevice, TaskBroker taskBroker)
            : base(taskBroker)
        {
            if (remoteDevice == null)
                throw new ArgumentNullException("remoteDevice");

            _remoteDevice = remoteDevice;
        }

        #region IFile Members

        public void AppendAllText(string path, string contents)
        {
            // Append mode gets Write access from the two-argument Open. Disposing the writer also
            // closes the device stream. StreamWriter writes UTF-8 without a byte order mark here.
            using (var writer = new StreamWriter(Open(path, FileMode.Append)))
            {
                writer.Write(contents);
            }
        }

        public void Copy(string sourceFileName, string destFileName)
        {
            // Passes overwrite as false; what then happens to an existing destination is left to
            // RemoteFile.Copy.
            Copy(sourceFileName, destFileName, false);
        }

        public void Copy(string sourceFileName, string destFileName, bool overwrite)
        {
            RunTask(() => RemoteFile.Copy(_remoteDevice, sourceFileName, destFileName, overwrite));
        }

        public Stream Create(string path)
        {
            // FileMode.Create empties an existing file, which is why Touch calls this only after
            // Exists returned false.
            return Open(path, FileMode.Create, FileAccess.ReadWrite, FileShare.None);
        }

        public void Delete(string path)
        {
            RunTask(() => RemoteFile.Delete(_remoteDevice, path));
        }

        public bool Exists(string path)
        {
            return RunTask(() => RemoteFile.Exists(_remoteDevice, path));
        }

        public FileAttributes GetAttributes(string path)
        {
            return RunTask(() => RemoteFile.GetAttributes(_remoteDevice, path));
        }

        public DateTime GetCreationTime(string path)
        {
            return RunTask(() => RemoteFile.GetCreationTime(_remoteDevice, path));
        }

        public DateTime GetLastAccessTime(string path)
        {
            return RunTask(() => RemoteFile.GetLastAccessTime(_remoteDevice, path));
        }

        public DateTime GetLastWriteTime(string path)
        {
            return RunTask(() => RemoteFile.GetLastWriteTime(_remoteDevice, path));
        }

        public void Move(string sourcePath, string destinationPath)
        {
            RunTask(() => RemoteFile.Move(_remoteDevice, sourcePath, destinationPath));
        }

        public Stream Open(string path, FileMode mode)
        {
            // Appending allows writing only.
            return Open(path, mode, mode == FileMode.Append ? FileAccess.Write : FileAccess.ReadWrite);
        }

        /// <summary>
        /// Sharing defaults to None, so the file is opened for this caller alone.
        /// </summary>
        public Stream Open(string path, FileMode mode, FileAccess access)
        {
            return Open(path, mode, access, FileShare.None);
        }

        public Stream Open(string path, FileMode mode, FileAccess access, FileShare share)
        {
            // The RemoteFileStream is created inside RunTask, so an open that fails surfaces like
            // any other call here. The wrapper also receives this instance.
            return new WindowsMobileFileStream(RunTask(() => new RemoteFileStream(_remoteDevice, path, mode, access, share)), this);
        }

        public void Touch(string path)
        {
            // An existing file is left as it is, content and times alike. For example, Touch on a
            // 10-byte file keeps its 10 bytes, where Create would empty it.
            if (Exists(path))
                return;

            Create(path).Dispose();
        }

        public string ReadAllText(string path)
        {
            return ReadAllText(path, Encoding.UTF8);
        }

        public string ReadAllText(string path, Encoding encoding)
        {
            // Read access and FileShare.Read are asked for explicitly, since the two-argument Open
            // would ask for ReadWrite. StreamReader also follows a byte order mark in the file
            // over the given encoding.
            using (var reader = new StreamReader(Open(path, FileMode.Open, FileAccess.Read, FileShare.Read), encoding))
            {
                return reader.ReadToEnd();
            }
        }

        #endregion
    }
}
