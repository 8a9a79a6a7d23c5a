/*
 * Provides directory operations on a connected device behind IDirectory, routing each one through
 * the inherited RunTask with the RemoteDevice fixed at construction. Recursive creation and
 * recursive file listing are built here from single-level calls. Creation walks up to the first
 * existing ancestor and then creates downward, while listing walks the tree depth-first. The UTC
 * variants convert the local-time results, and all six timestamp setters throw
 * NotSupportedException.
 */
using System;
using System.Collections.Generic;
using System.Devices;
using System.IO;
using SELVEREN.Common;
using SELVEREN.Common.Storage;
using SELVEREN.Common.Tasks;

namespace SELVEREN.MobileBridge.MobileDevice
{
    internal partial class WindowsMobileDirectorySystem : WindowsMobileTasker<MobileDeviceIOException>, IDirectory
    {
        private readonly RemoteDevice _remoteDevice;

        internal WindowsMobileDirectorySystem(RemoteDevice remoteDevice, TaskBroker taskBroker)
            : base(taskBroker)
        {
            if (remoteDevice == null)
                throw new ArgumentNullException("remoteDevice");
            if (taskBroker == null)
                throw new ArgumentNullException("taskBroker");

            _remoteDevice = remoteDevice;
        }

        #region IDirectory Members

        public void CreateDirectory(string path)
        {
            RunTask(() => RemoteDirectory.CreateDirectory(_remoteDevice, path));
        }

        public void CreateDirectory(string path, bool recursive)
        {
            if (recursive)
                CreateDirectoryRecursive(path);
            else
                CreateDirectory(path);
        }

        /// <summary>
        /// Collects the missing ancestors by walking up with Path.GetDirectoryName until a path
        /// exists or no parent is left. Each one is inserted at the front, so parents are created
        /// before children. For \A\B\C with only \A present, the list becomes \A\B then \A\B\C. If
        /// the whole path already exists, nothing is created.
        /// </summary>
        private void CreateDirectoryRecursive(string path)
        {
            var list = new List<string>();
            var currPath = path;
            // The null-or-empty check ends the walk once GetDirectoryName has gone past the root
            // and has no parent to return.
            while (!string.IsNullOrEmpty(currPath) && !Exists(currPath))
            {
                list.Insert(0, currPath);
                currPath = Path.GetDirectoryName(currPath);
            }

            foreach (var fullPath in list)
            {
                CreateDirectory(fullPath);
            }
        }

        public void Delete(string path)
        {
            RunTask(() => RemoteDirectory.Delete(_remoteDevice, path, false));
        }

        public void Delete(string path, bool recursive)
        {
            RunTask(() => RemoteDirectory.Delete(_remoteDevice, path, recursive));
        }

        public bool Exists(string path)
        {
            return RunTask(() => RemoteDirectory.Exists(_remoteDevice, path));
        }

        public DateTime GetCreationTime(string path)
        {
            return RunTask(() => RemoteDirectory.GetCreationTime(_remoteDevice, path));
        }

        /// <summary>
        /// ToUniversalTime treats the value as local time unless its Kind is already Utc; the two
        /// other Utc getters work the same way.
        /// </summary>
        public DateTime GetCreationTimeUtc(string path)
        {
            return RunTask(() => GetCreationTime(path).ToUniversalTime());
        }

        public string[] GetDirectories(string path)
        {
            return RunTask(() => RemoteDirectory.GetDirectories(_remoteDevice, path));
        }

        public string[] GetDirectories(string path, string searchPattern)
        {
            return RunTask(() => RemoteDirectory.GetDirectories(_remoteDevice, path, searchPattern));
        }

        public string[] GetFiles(string path, string searchPattern)
        {
            return RunTask(() => RemoteDirectory.GetFiles(_remoteDevice, path, searchPattern));
        }

        /// <summary>
        /// Without recursion this is the single-level overload. With recursion, the whole tree walk
        /// runs inside one RunTask.
        /// </summary>
        public string[] GetFiles(string path, string searchPattern, bool recursive)
        {
            if (!recursive)
                return GetFiles(path, searchPattern);

            return RunTask(() => GetFilesRecursive(path, searchPattern));
        }

        public string[] GetFiles(string path)
        {
            return RunTask(() => RemoteDirectory.GetFiles(_remoteDevice, path));
        }

        /// <summary>
        /// The recursive case uses "*" as the pattern, which matches every file name.
        /// </summary>
        public string[] GetFiles(string path, bool recursive)
        {
            if (!recursive)
                return GetFiles(path);

            return RunTask(() => GetFilesRecursive(path, "*"));
        }

        /// <summary>
        /// Lists the files of path first, then, for each subdirectory in the order returned, that
        /// subdirectory's full subtree. It calls RemoteDirectory directly because its public
        /// callers already wrap the whole walk in RunTask. The search pattern filters files in
        /// every folder, but GetDirectories is unfiltered, so every subfolder is visited.
        /// </summary>
        private string[] GetFilesRecursive(string path, string searchPattern)
        {
            var files = new List<string>(RemoteDirectory.GetFiles(_remoteDevice, path, searchPattern));
            var directories = RemoteDirectory.GetDirectories(_remoteDevice, path);
            foreach (var directory in directories)
            {
                files.AddRange(GetFilesRecursive(directory, searchPattern));
            }

            return files.ToArray();
        }

        public DateTime GetLastAccessTime(string path)
        {
            return RunTask(() => RemoteDirectory.GetLastAccessTime(_remoteDevice, path));
        }

        public DateTime GetLastAccessTimeUtc(string path)
        {
            return RunTask(() => GetLastAccessTime(path).ToUniversalTime());
        }

        public DateTime GetLastWriteTime(string path)
        {
            return RunTask(() => RemoteDirectory.GetLastWriteTime(_remoteDevice, path));
        }

        public DateTime GetLastWriteTimeUtc(string path)
        {
            return RunTask(() => GetLastWriteTime(path).ToUniversalTime());
        }

        public void Move(string source, string destination)
        {
            RunTask(() => RemoteDirectory.Move(_remoteDevice, source, destination));
        }

        /// <summary>
        /// Device timestamps cannot be set through this class; this setter and the five below
        /// always throw.
        /// </summary>
        public void SetCreationTime(string path, DateTime creationTime)
        {
            throw new NotSupportedException();
        }

        public void SetCreationTimeUtc(string path, DateTime creationTimeUtc)
        {
            throw new NotSupportedException();
        }

        public void SetLastAccessTime(string path, DateTime lastAccessTime)
        {
            throw new NotSupportedException();
        }

        public void SetLastAccessTimeUtc(string path, DateTime lastAccessTimeUtc)
        {
            throw new NotSupportedException();
        }

        public void SetLastWriteTime(string path, DateTime lastWriteTime)
        {
            throw new NotSupportedException();
        }

        public void SetLastWriteTimeUtc(string path, DateTime lastWriteTimeUtc)
        {
            throw new NotSupportedException();
        }

        #endregion
    }
}
