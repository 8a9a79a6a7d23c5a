/*
 * Uses the same local-copy scheme as the networked catalog, for a project. Open copies the network
 * directory down and removes open.lock before the base Open. Close copies the local directory back
 * and deletes it.
 */
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    public class SqlCeNetworkedProject : SqlCeProject
    {
        private readonly string _networkDirectory;
        private readonly string _localDirectory;

        /// <summary>
        /// Opens read-only unless a mode is given.
        /// </summary>
        public SqlCeNetworkedProject(string localPath, string networkDirectory, LockFile lockFile)
            : this(localPath, networkDirectory, lockFile, SqlCeFileMode.ReadOnly)
        {
        }

        public SqlCeNetworkedProject(
            string projectPath, string networkDirectory, LockFile lockFile, SqlCeFileMode sqlCeFileMode)
            : base(projectPath, lockFile, sqlCeFileMode)
        {
            _localDirectory = PathEx.Default.GetDirectoryName(projectPath);
            _networkDirectory = networkDirectory;
        }

        public override void Close()
        {
            // The connection pool is closed before files are copied and deleted. base.Close runs
            // last, after the local directory is already gone.
            InnerStorage.CloseConnectionPool();

            // This copies unconditionally, so both directories must still exist at close.
            DirectoryEx.Default.CopyDirectory(_localDirectory, _networkDirectory, true);

            DirectoryEx.Default.Delete(_localDirectory, true);

            base.Close();
        }

        public override void Open()
        {
            DirectoryEx.Default.CreateDirectory(_localDirectory);

            DirectoryEx.Default.CopyDirectory(_networkDirectory, _localDirectory, true);

            var openLock = PathEx.Default.Combine(_localDirectory, "open.lock");

            if (FileEx.Default.Exists(openLock))
            {
                FileEx.Default.Delete(openLock);
            }

            base.Open();
        }
    }
}
