namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    using System;
    using SELVEREN.Aspect.Projects;
    using SELVEREN.Common.Data;
    using SELVEREN.Common.Data.SqlCe;
    using SELVEREN.Common.Logging;

    /// <summary>
    /// Owns the project storage and an optional lock file. Disposing closes the storage and deletes
    /// the lock file.
    /// </summary>
    public class SqlCeProject : IDataContainer<ProjectStorage>
    {
        #region Fields

        private LockFile _lockFile;
        private ProjectStorage _storage;
        private readonly SqlCeFileMode _sqlCeFileMode;

        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="SqlCeProject"/> class.
        /// </summary>
        /// <param name="projectPath"> The path </param>
        /// <param name="lockFile"> The lock file. </param>
        /// <summary>
        /// A project opened without a lock file.
        /// </summary>
        public SqlCeProject(string projectPath) : this(projectPath, null) { }

        public SqlCeProject(string projectPath, LockFile lockFile) : this(projectPath, lockFile, SqlCeFileMode.ReadWrite) { }


        /// <summary>
        /// Initializes a new instance of the <see cref="SqlCeProject"/> class.
        /// </summary>
        /// <param name="projectPath"> The path </param>
        /// <param name="lockFile"> The lock File. </param>
        /// <param name="sqlCeFileMode"> The SQL Ce File Mode. </param>
        public SqlCeProject(string projectPath, LockFile lockFile, SqlCeFileMode sqlCeFileMode)
        {
            // The exception is ArgumentNullException even when the path is empty.
            if (string.IsNullOrEmpty(projectPath))
            {
                throw new ArgumentNullException("projectPath");
            }

            // Construction does not open the connection. Storage and the methods that check the
            // state throw until Open has been called.
            this.InnerStorage = new SqlCeProjectStorage(projectPath);
            _storage = new ProjectStorage(this.InnerStorage);

            _sqlCeFileMode = sqlCeFileMode;
            _lockFile = lockFile;
            Path = projectPath;
        }

        #region Properties

        /// <summary>
        /// Gets a value indicating whether the project is open or not.
        /// </summary>
        public bool IsOpen
        {
            get
            {
                return this.InnerStorage.IsConnectionPoolOpen;
            }
        }

        /// <summary>
        /// Gets the Project Path.
        /// </summary>
        public string Path { get; private set; }

        /// <summary>
        /// Gets the Project Storage.
        /// </summary>
        public ProjectStorage Storage
        {
            get
            {
                ThrowIfNotOpen();
                return _storage;
            }
        }

        protected SqlCeProjectStorage InnerStorage { get; private set; }

        #endregion

        #region Public Methods

        public virtual void Close()
        {
            if (this.InnerStorage != null)
            {
                this.InnerStorage.CloseConnectionPool();
            }
        }

        /// <summary>
        /// Opens this project.
        /// </summary>
        public virtual void Open()
        {
            // Open can be called again safely, because the pool is reopened only when it is
            // closed.
            if (!this.InnerStorage.IsConnectionPoolOpen)
            {
                // The buffer is 640 KB. The database may grow to 1024 MB, which is 1 GB. Files are
                // flushed to disk every second.
                var connParams = new SqlCeConnectionParameters
                {
                    FileMode = _sqlCeFileMode,
                    MaxBufferSize = 640, // KB size of memory buffer for caching pages
                    MaxDatabaseSize = 1024, // 1024MB(1GB) max DB size on desktop/laptop
                    FlushInterval = 1 // seconds between flushing all files on disk
                };

                this.InnerStorage.OpenConnectionPool(connParams);
            }

            // Identity insert on Parts is disabled on every Open, even when the pool was already
            // open.
            this.InnerStorage.SetIdentityInsertEnabledState("Parts", false);
        }

        /// <summary>
        /// Returns a value indicating whether the underlying database can by synchronized or updated.
        /// This is used to determine if the database needs to be upgraded.
        /// </summary>
        /// <returns>true if the database can be upgraded, false if not.</returns>
        public bool CanUpdate()
        {
            ThrowIfNotOpen();
            return this.InnerStorage.CanUpdate();
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        public ProjectVersionInfo GetProjectVersionInfo()
        {
            ThrowIfNotOpen();

            return this.InnerStorage.GetProjectVersionInfo();
        }

        public void Update()
        {
            ThrowIfNotOpen();

            this.InnerStorage.Update();
        }

        #endregion

        /// <summary>
        /// The order matters here: the pool is closed before the inner storage is disposed, and the
        /// lock file is deleted last so the project stays locked until then.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // close project
                this.Close();
                _storage = null;
                this.InnerStorage.Dispose();

                // Delete the lock file if it is still around.
                if (_lockFile != null)
                {
                    // The field is cleared after the delete, so a second Dispose does not delete
                    // the lock file again.
                    _lockFile.Delete();
                    _lockFile = null;
                }
            }
        }

        #region Utils

        private void ThrowIfNotOpen()
        {
            if (!this.InnerStorage.IsConnectionPoolOpen)
            {
                throw new InvalidOperationException("The project has not been initialized.");
            }
        }

        #endregion
    }
}
