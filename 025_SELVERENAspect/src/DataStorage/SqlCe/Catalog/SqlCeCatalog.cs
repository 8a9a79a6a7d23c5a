/*
 * Wraps one SQL CE catalog database file: a SqlCeCatalogStorage that owns the connection pool, a
 * CatalogStorage built over it, and an optional lock file. Nothing connects until Open is called,
 * and Storage, Update, CanUpdate and GetProjectVersionInfo each throw InvalidOperationException
 * while the pool is closed; IsOpen reports the pool's state. Open and Close check the pool first,
 * so calling either twice does no harm. Disposing closes the pool, disposes the inner storage and
 * deletes the lock file, so the lock is held for as long as this object lives.
 */
using System;
using System.IO;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.SqlCe;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    public class SqlCeCatalog 
        : IDataContainer<CatalogStorage>, IDisposable
    {
        private readonly SqlCeFileMode _sqlCeFileMode;
        /// <summary>
        /// Not readonly because Dispose clears it after deleting the file, so a second Dispose does
        /// not delete it again.
        /// </summary>
        private LockFile _lockFile;
        private readonly CatalogStorage _storage;

        /// <summary>
        /// A catalog opened without a lock file.
        /// </summary>
        public SqlCeCatalog(string projectPath) : this(projectPath, null)
        {
        }

        public SqlCeCatalog(string projectPath, LockFile lockFile)
            : this(projectPath, lockFile, SqlCeFileMode.ReadWrite)
        {

        }

        /// <summary>
        /// The file mode is kept here and used only when Open creates the connection pool.
        /// </summary>
        public SqlCeCatalog(string projectPath, LockFile lockFile, SqlCeFileMode sqlCeFileMode)
        {
            if (string.IsNullOrEmpty(projectPath))
            {
                throw new ArgumentNullException("projectPath");
            }

            // Building the storage objects does not connect; the connection pool is created later
            // by Open.
            InnerStorage = new SqlCeCatalogStorage(projectPath);
            _storage = new CatalogStorage(InnerStorage);

            _sqlCeFileMode = sqlCeFileMode;
            Path = projectPath;
            _lockFile = lockFile;
        }

        protected SqlCeCatalogStorage InnerStorage { get; private set; }

        public string Path { get; private set; }

        public CatalogStorage Storage
        {
            get
            {
                ThrowIfNotOpen();
                return _storage;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        public void Update()
        {
            ThrowIfNotOpen();
            InnerStorage.Update();
        }

        public virtual void Open()
        {
            if (!InnerStorage.IsConnectionPoolOpen)
            {
                InnerStorage.OpenConnectionPool(_sqlCeFileMode);
            }
            // This runs on every Open, including when the pool was already open, so the Parts
            // table is always left with identity insert turned off.
            InnerStorage.SetIdentityInsertEnabledState("Parts", false);
        }

        public bool IsOpen
        {
            get { return InnerStorage.IsConnectionPoolOpen; }
        }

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

        public virtual void Close()
        {
            if (InnerStorage.IsConnectionPoolOpen)
                InnerStorage.CloseConnectionPool();
        }

        private void ThrowIfNotOpen()
        {
            if (!InnerStorage.IsConnectionPoolOpen)
            {
                throw new InvalidOperationException("The project has not been initialized.");
            }
        }

        /// <summary>
        /// With disposing false nothing happens, so the pool, inner storage and lock file are
        /// handled only through Dispose().
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                Close();
                if (InnerStorage != null)
                {
                    InnerStorage.Dispose();
                }

                //if we've got a lock file, kill it!
                if (_lockFile != null)
                {
                    _lockFile.Delete();
                    _lockFile = null;
                }

            }
        }
    }
}
