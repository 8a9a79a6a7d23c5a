using System;
using System.Collections.Generic;
using SELVEREN.Common.Data.Schema;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Data.SqlCe.Exceptions;

namespace SELVEREN.Common.Data
{
    /// <summary>
    /// Base class for database classes.
    /// </summary>
    public abstract class Database : Disposable
    {
        /// <summary>
        /// Occurs after a record is deleted.
        /// </summary>
        public event EventHandler<EventArgs> RecordDeleted;

        /// <summary>
        /// Occurs after a record is updated.
        /// </summary>
        public event EventHandler<EventArgs> RecordUpdated;

        /// <summary>
        /// Occurs after a schema upgrade has completed successfully.
        /// </summary>
        public event EventHandler<EventArgs> UpgradeCompleted;

        /// <summary>
        /// Returns the current and provisioned versions of the <c>Database</c>.
        /// </summary>
        /// <returns>A <see cref="ProjectVersionInfo"/> object containing the current and provisioned versions of the database.</returns>
        public ProjectVersionInfo GetProjectVersionInfo()
        {
            // Both versions are read from the database on every call; nothing is cached.
            ProjectVersionInfo info = new ProjectVersionInfo
            {
                ProjectVersion = GetSchemaVersion(),
                ProvisionedVersion = GetProvisionedSchemaVersion()
            };


            return info;
        }

        /// <summary>
        /// Creates a table schema for the <c>Database</c>.
        /// </summary>
        public abstract void LoadSchema(IList<string> schemaSqlQueries);

        /// <summary>
        /// Executes the SQL Compact database Compact method.
        /// </summary>
        public abstract void Compact();

        /// <summary>
        /// Sets the base provisioned version of the database.
        /// </summary>
        /// <param name="schemaVersion">The version to set as the provisioned schema version.</param>
        public abstract void SetProvisionedSchemaVersion(SchemaVersion schemaVersion);

        /// <summary>
        /// Gets the current provisioned schema version.
        /// </summary>
        /// <returns>Gets the provisioned version.</returns>
        public abstract SchemaVersion GetProvisionedSchemaVersion();

        /// <summary>
        /// Gets the current schema version of the database.
        /// </summary>
        public abstract SchemaVersion GetSchemaVersion();

        /// <summary>
        /// Determines whether the update path has any steps or not.
        /// </summary>
        /// <returns>Returns <c>true</c> if the schema can be updated, <c>false</c> if it cannot.</returns>
        public bool CanUpdate()
        {
            // Builds the whole update path only to count it; no schema change is made.
            return GetUpdatePath().Count > 0;
        }

        /// <summary>
        /// Updates the local database version to the specified version.
        /// </summary>
        /// <param name="maxVersionToUpdateTo">The target schema version to which you want to update.</param>
        public void Update(SchemaVersion maxVersionToUpdateTo)
        {
            UpdateSchema(maxVersionToUpdateTo);
        }

        /// <summary>
        /// Updates the local database version to the latest version.
        /// </summary>
        public void Update()
        {
            // A null target means run every step in the update path.
            UpdateSchema(null);
        }

        /// <summary>
        /// Determines if a table exists in the database.
        /// </summary>
        /// <param name="tableName">The name of the table for which to check (case insensitive).</param>
        /// <returns>True if the table exists, false if it doesn't.</returns>
        public abstract bool HasTable(string tableName);

        /// <summary>
        /// Executes the specified action in a transaction.
        /// </summary>
        /// <param name="action">The action to execute.</param>
        public abstract void ExecuteInTransaction(Action action);

        /// <summary>
        /// A subclass may return null to mean that no updates are available.
        /// </summary>
        protected abstract SchemaUpdateList GetAvailableUpdates();

        /// <summary>
        /// The handler is copied to a local so an unsubscribe on another thread cannot null it
        /// between the check and the call.
        /// </summary>
        protected virtual void RaiseRecordDeleted()
        {
            EventHandler<EventArgs> handler = RecordDeleted;
            if (handler != null)
            {
                handler(this, EventArgs.Empty);
            }
        }

        protected virtual void RaiseRecordUpdated()
        {
            EventHandler<EventArgs> handler = RecordUpdated;
            if (handler != null)
            {
                handler(this, EventArgs.Empty);
            }
        }

        protected virtual void RaiseUpgradeCompleted()
        {
            EventHandler<EventArgs> handler = UpgradeCompleted;
            if (handler != null)
            {
                handler(this, EventArgs.Empty);
            }
        }

        private IList<SchemaUpdate> GetUpdatePath()
        {
            // A database that reports no version is treated as 1.0 when the update path is chosen.
            SchemaVersion myVersion = GetSchemaVersion() ?? new SchemaVersion(1, 0);
            SchemaUpdateList availableUpdates = GetAvailableUpdates();

            if (availableUpdates == null)
            {
                //No schema updates are available.
                return new List<SchemaUpdate>();
            }

            IList<SchemaUpdate> updates = availableUpdates.GetUpdatePath(myVersion);

            return updates;
        }

        /// <summary>
        /// Called once for each completed step, with that step's post-update version.
        /// </summary>
        protected abstract void SetSchemaVersion(SchemaVersion schemaVersion);

        private void UpdateSchema(SchemaVersion maxVersionToUpdateTo)
        {
            IList<SchemaUpdate> updatePath = GetUpdatePath();

            if (maxVersionToUpdateTo == null)
            {
                // An empty update path (see CanUpdate) means the schema is already current.
                if (updatePath.Count == 0)
                {
                    return;
                }

                maxVersionToUpdateTo = updatePath[updatePath.Count - 1].PostUpdateVersion;
            }
            try
            {
                // Steps run in path order. Each step's version is stored only after its schema and
                // finalizer succeed, so after a failure the stored version names the last
                // completed step.
                foreach (SchemaUpdate schemaUpdate in updatePath)
                {
                    IList<string> schemaSqlQueries = schemaUpdate.GetSchema();

                    LoadSchema(schemaSqlQueries);


                    // Run post-schema update steps, if any
                    IPostSchemaUpdateFinalizer finalizer = schemaUpdate.GetPostSchemaUpdateFinalizer();
                    if (finalizer != null)
                    {
                        finalizer.FinalizeSchemaUpdate(this);
                    }

                    SetSchemaVersion(schemaUpdate.PostUpdateVersion);

                    // If the target never equals a step's version, every step in the path runs.
                    if (schemaUpdate.PostUpdateVersion == maxVersionToUpdateTo)
                    {
                        break;
                    }
                }

                // The event is raised directly, not through RaiseUpgradeCompleted, so an override
                // of that method is not called here.
                if (UpgradeCompleted != null)
                {
                    UpgradeCompleted(this, EventArgs.Empty);
                }
            }
            catch (Exception exception)
            {
                // Any failure, including one in a finalizer or an UpgradeCompleted handler,
                // disposes this Database before the exception is wrapped and rethrown.
                Dispose();
                throw new SqlCeSchemaUpdateException("The update failed.", exception);
            }
        }
    }
}
