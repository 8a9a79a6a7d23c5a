namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    using System;
    using SELVEREN.Aspect.Projects;
    using SELVEREN.Common.Data;
    using SELVEREN.Common.Data.SqlCe;

    /// <summary>
    /// Represents a SQL CE database used for storing project data.
    /// </summary>
    public class SqlCeProject : IDataContainer<ProjectStorage>
    {
        private readonly SqlCeFileMode _sqlCeFileMode;
        private LockFile _lockFile;
        private ProjectStorage _storage;

        /// <summary>
        /// A project opened without a lock file.
        /// </summary>
        public SqlCeProject(string projectPath) : this(projectPath, null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SELVEREN.Aspect.DataStorage.SqlCe.Project.SqlCeProject"/> class.
        /// </summary>
        /// <param name="projectPath">
        /// The project path.
        /// </param>
        /// <param name="lockFile">
        /// The lock file.
        /// </param>
        public SqlCeProject(string projectPath, LockFile lockFile)
            : this(projectPath, lockFile, SqlCeFileMode.ReadWrite)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SELVEREN.Aspect.DataStorage.SqlCe.Project.SqlCeProject"/> class.
        /// </summary>
        /// <param name="projectPath">
        /// The project path.
        /// </param>
        /// <param name="lockFile">
        /// The lock file.
        /// </param>
        /// <param name="sqlCeFileMode">
        /// The SQL CE file mode.
        /// </param>
        /// <exception cref="System.ArgumentNullException">
        /// projectPath
        /// </exception>
        public SqlCeProject(string projectPath, LockFile lockFile, SqlCeFileMode sqlCeFileMode)
        {
            // An empty path is rejected the same way as null, both as ArgumentNullException.
            if (string.IsNullOrEmpty(projectPath))
            {
                throw new ArgumentNullException("projectPath");
            }

            // Storage objects are built here but no connection is opened; Open must be called
            // before Storage, CanUpdate, Update or GetProjectVersionInfo.
            InnerStorage = new SqlCeProjectStorage(projectPath);
            _storage = new ProjectStorage(InnerStorage);
            _sqlCeFileMode = sqlCeFileMode;
            // The lock file is owned by this instance and deleted on Dispose; null means there is
            // nothing to release.
            _lockFile = lockFile;
            Path = projectPath;
        }

        /// <summary>
        /// Gets a value indicating whether this instance is open.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is open; otherwise, <c>false</c>.
        /// </value>
        public bool IsOpen
        {
            get
            {
                // Open state is taken from the connection pool, so it turns false again after
                // Close.
                return InnerStorage.IsConnectionPoolOpen;
            }
        }

        /// <summary>
        /// Gets the path.
        /// </summary>
        /// <value>The path.</value>
        public string Path { get; private set; }

        /// <summary>
        /// Gets the storage.
        /// </summary>
        /// <value>The storage.</value>
        public ProjectStorage Storage
        {
            get
            {
                // Throws InvalidOperationException until Open has been called.
                ThrowIfNotOpen();
                return _storage;
            }
        }

        /// <summary>
        /// Gets the inner storage.
        /// </summary>
        /// <value>The inner storage.</value>
        protected SqlCeProjectStorage InnerStorage { get; private set; }

        /// <summary>
        /// Closes this instance.
        /// </summary>
        public virtual void Close()
        {
            if (InnerStorage != null)
            {
                InnerStorage.CloseConnectionPool();
            }
        }

        /// <summary>
        /// Opens this instance.
        /// </summary>
        public virtual void Open()
        {
            // Calling Open twice reuses the existing pool instead of opening a second one.
            if (!InnerStorage.IsConnectionPoolOpen)
            {
                var connectionParameters = new SqlCeConnectionParameters()
                {
                    FileMode = _sqlCeFileMode,
                    MaxBufferSize = 256,
                    MaxDatabaseSize = 1024,
                    FlushInterval = 1
                };

                InnerStorage.OpenConnectionPool(connectionParameters);
            }

            // Runs on every Open, even when the pool was already open, so identity insert on Parts
            // is always reset to off.
            InnerStorage.SetIdentityInsertEnabledState("Parts", false);
        }

        /// <summary>
        /// Determines whether this instance can update.
        /// </summary>
        /// <returns>
        ///   <c>true</c> if this instance can update; otherwise, <c>false</c>.
        /// </returns>
        public bool CanUpdate()
        {
            ThrowIfNotOpen();
            return InnerStorage.CanUpdate();
        }

        /// <summary>
        /// Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Gets the project version info.
        /// </summary>
        /// <returns>
        ///  The project version info.
        /// </returns>
        public ProjectVersionInfo GetProjectVersionInfo()
        {
            ThrowIfNotOpen();
            return InnerStorage.GetProjectVersionInfo();
        }

        /// <summary>
        /// Updates the database to the newest version.
        /// </summary>
        public void Update()
        {
            ThrowIfNotOpen();
            InnerStorage.Update();
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources
        /// </summary>
        /// <param name="disposing">
        /// <c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.
        /// </param>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Close comes before disposing the inner storage so the pool is shut while the
                // storage still exists.
                Close();
                _storage = null;
                InnerStorage.Dispose();

                if (_lockFile != null)
                {
                    // The lock file is deleted only on explicit disposal, not from a finalizer,
                    // and is cleared so a second Dispose does not delete it again.
                    _lockFile.Delete();
                    _lockFile = null;
                }
            }
        }

        private void ThrowIfNotOpen()
        {
            // Shared guard for every member that needs a live connection.
            if (!InnerStorage.IsConnectionPoolOpen)
            {
                throw new InvalidOperationException("The project has not been initialized.");
            }
        }
    }
}
