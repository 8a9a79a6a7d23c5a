/*
 * Wraps a SQL Server Compact catalog file. The constructor builds the inner SqlCeCatalogStorage
 * and a CatalogStorage over it. Open must run before Storage, Update, CanUpdate or
 * GetProjectVersionInfo is used, because each of these throws InvalidOperationException while the
 * connection pool is closed. Dispose closes the pool, disposes the inner storage and deletes the
 * lock file if one was supplied.
 */
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.SqlCe;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    public class SqlCeCatalog : IDataContainer<CatalogStorage>, System.IDisposable
    {
        #region Fields

        /// <summary>
        /// Passed to OpenConnectionPool; the one- and two-argument constructors use ReadWrite.
        /// </summary>
        private readonly SqlCeFileMode _sqlCeFileMode;
        /// <summary>
        /// Optional and owned by this instance: Dispose deletes it and then clears the field.
        /// </summary>
        private LockFile _lockFile;
        /// <summary>
        /// Built once over InnerStorage, so it follows the same open or closed state as the pool.
        /// </summary>
        private readonly CatalogStorage _storage;

        #endregion
        #region Properties

        public string Path { get; private set; }

        protected SqlCeCatalogStorage InnerStorage { get; private set; }

        #endregion
        #region IDataContainer<CatalogStorage> Members

        public CatalogStorage Storage
        {
            get
            {
                ThrowIfNotOpen();
                return _storage;
            }
        }

        #endregion
        #region IDisposable Members

        /// <summary>
        /// Perform cleanup when a SqlCeCatalog object is not needed.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);

            // Tells the runtime that no finalization is needed once cleanup has been done
            // explicitly.
            System.GC.SuppressFinalize(this);
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Update the part catalog stored in Compact Edition format.
        /// </summary>
        public void Update()
        {
            ThrowIfNotOpen();

            InnerStorage.Update();
        }

        /// <summary>
        /// A catalog opened without a lock file.
        /// </summary>
        public SqlCeCatalog(string projectPath) : this(projectPath, null)
        {
        }

        public SqlCeCatalog(string projectPath, LockFile lockFile) : this(projectPath, lockFile, SqlCeFileMode.ReadWrite)
        {
        }

        public SqlCeCatalog(string projectPath, LockFile lockFile, SqlCeFileMode sqlCeFileMode)
        {
            // A null or an empty path both throw ArgumentNullException.
            if (string.IsNullOrEmpty(projectPath)) throw new System.ArgumentNullException("projectPath");

            InnerStorage = new SqlCeCatalogStorage(projectPath);
            _storage = new CatalogStorage(InnerStorage);
            _sqlCeFileMode = sqlCeFileMode;
            Path = projectPath;
            _lockFile = lockFile;
        }

        public virtual void Open()
        {
            // Calling Open again does not reopen an open pool, but it still resets identity insert
            // on every call.
            if (!InnerStorage.IsConnectionPoolOpen)
                InnerStorage.OpenConnectionPool(_sqlCeFileMode);

            // Turns identity insert off for "Parts" so the database generates the identity values
            // of inserted rows.
            InnerStorage.SetIdentityInsertEnabledState("Parts", false);
        }

        public bool IsOpen
        {
            get { return InnerStorage.IsConnectionPoolOpen; }
        }

        /// <summary>
        /// Is there any reason we can't update the project?
        /// </summary>
        /// <returns>true if the user can update the project</returns>
        public bool CanUpdate()
        {
            ThrowIfNotOpen();
            return InnerStorage.CanUpdate();
        }

        public ProjectVersionInfo GetProjectVersionInfo()
        {
            ThrowIfNotOpen();
            return InnerStorage.GetProjectVersionInfo();
        }

        #endregion

        #region Protected Methods

        public virtual void Close()
        {
            // Calling Close while the pool is already closed does nothing.
            if (InnerStorage.IsConnectionPoolOpen)
                InnerStorage.CloseConnectionPool();
        }

        #endregion

        #region Private Methods

        private void ThrowIfNotOpen()
        {
            if (!InnerStorage.IsConnectionPoolOpen)
                throw new System.InvalidOperationException("The project has not been initialized.");
        }

        /// <summary>
        /// Called when Dispose has been called.
        /// </summary>
        /// <param name="disposing">true if Dispose is actually being called.</param>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // The pool is closed before the inner storage is disposed.
                Close();
                if (InnerStorage != null)
                    InnerStorage.Dispose();

                if (_lockFile != null)
                {
                    // Clearing the field after deletion means a second Dispose does not try to
                    // delete the file again.
                    _lockFile.Delete();
                    _lockFile = null;
                }
            }
        }

        #endregion
    }
}
