/*
 * Works on a local copy of a catalog kept in a network directory. Open copies the network
 * directory into the local one, deletes any copied open.lock, then opens the database. Close
 * closes the database, copies the local directory back over the network one, and deletes the local
 * copy. The local directory is the folder holding the path given to the constructor.
 */
using System;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    public class SqlCeNetworkedCatalog : SqlCeCatalog
    {
        private readonly string _localDirectory;
        private readonly string _networkDirectory;

        /// <summary>
        /// Opens read-only unless a mode is given.
        /// </summary>
        public SqlCeNetworkedCatalog(string localPath, string networkDirectory, LockFile lockFile) 
            : this(localPath, networkDirectory, lockFile, SqlCeFileMode.ReadOnly) {}

        public SqlCeNetworkedCatalog(
            string projectPath, string networkDirectory, LockFile lockFile, SqlCeFileMode sqlCeFileMode)
            : base(projectPath, lockFile, sqlCeFileMode)
        {
            _localDirectory = PathEx.Default.GetDirectoryName(projectPath);
            _networkDirectory = networkDirectory;
        }

        public override void Close()
        {
            base.Close();
            // If either directory is missing, nothing is copied back or deleted, so the local copy
            // stays in place.
            if(DirectoryEx.Default.Exists(_localDirectory)
               && DirectoryEx.Default.Exists(_networkDirectory))
            {
                DirectoryEx.Default.CopyDirectory(_localDirectory, _networkDirectory, true);
                DirectoryEx.Default.Delete(_localDirectory, true);
            }
        }

        public override void Open()
        {
            // Checked before anything is created locally, so a missing network directory leaves no
            // local folder behind.
            if(!DirectoryEx.Default.Exists(_networkDirectory))
            {
                throw new InvalidOperationException("The network project directory doesn't exist.");
            }

            DirectoryEx.Default.CreateDirectory(_localDirectory);

            DirectoryEx.Default.CopyDirectory(_networkDirectory, _localDirectory, true);

            // The lock file that arrived with the copy is removed before the base Open runs.
            var openLock = PathEx.Default.Combine(_localDirectory, "open.lock");

            if (FileEx.Default.Exists(openLock))
            {
                FileEx.Default.Delete(openLock);
            }

            base.Open();
        }
    }
}
