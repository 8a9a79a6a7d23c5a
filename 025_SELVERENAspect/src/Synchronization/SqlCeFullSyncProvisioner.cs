/*
 * Provisions and deprovisions one Sync Framework scope, named Full_Sync with the object prefix
 * Sync, on a SQL Server Compact database. Subclasses supply only the table names. Provision builds
 * a scope description from those tables and applies it only when the database's schema version
 * differs from the provisioned version it records, then records the new version. Deprovision
 * removes the scope and the store-level sync objects and resets the recorded version to Empty.
 */
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Data.SqlCe.Exceptions;
using SELVEREN.Common.Logging;
using Microsoft.Synchronization.Data;
using Microsoft.Synchronization.Data.SqlServerCe;
using System;
using System.Collections.Generic;

using Schema = SELVEREN.Common.Data.Schema.SchemaVersion;

namespace SELVEREN.Aspect.Synchronization
{
    public abstract class SqlCeFullSyncProvisioner : IScopeProvisioner
    {
        #region Constants

        private const string FullSyncObjectPrefix = "Sync";
        private const string FullSyncScopeName = "Full_Sync";

        #endregion

        #region Properties

        public string ObjectPrefix
        {
            get { return FullSyncObjectPrefix; }
        }

        public string ScopeName
        {
            get { return FullSyncScopeName; }
        }

        #endregion

        #region Abstract Methods

        /// <summary>
        /// Each returned name is passed to GetDescriptionForTable against the project connection,
        /// in list order.
        /// </summary>
        protected abstract IList<string> GetTableList();

        #endregion

        #region Methods

        public void Deprovision(SqlCeDatabase project)
        {
            // A recorded version other than Empty is enough to count as provisioned. Otherwise the
            // database is checked for an existing Full_Sync scope description.
            bool provisioned = project.GetProvisionedSchemaVersion() != Schema.Empty;
            if (!provisioned)
            {
                try
                {
                    DbSyncScopeDescription description = SqlCeSyncDescriptionBuilder.GetDescriptionForScope(FullSyncScopeName, FullSyncObjectPrefix, project.ConnectionPool.Connection);
                    if (description != null)
                    {
                        provisioned = true;
                    }
                }
                catch (Exception ex)
                {
                    // Any failure while reading the description is logged as a warning, and the
                    // database is treated as not provisioned, so nothing is removed.
                    ErrorLogger.Warn(ex.Message, ex);
                }
            }

            if (provisioned)
            {
                var provisioning = new SqlCeSyncScopeDeprovisioning(project.ConnectionPool.Connection) { ObjectPrefix = ObjectPrefix };
                provisioning.DeprovisionScope(FullSyncScopeName);
                provisioning.DeprovisionStore();

                try
                {
                    // A missing version table is ignored here, because the sync objects have
                    // already been removed by this point.
                    project.SetProvisionedSchemaVersion(Schema.Empty);
                }
                catch (DatabaseTableDoesNotExistException)
                {
                }
            }
        }

        public void Provision(SqlCeDatabase project)
        {
            // Equal versions mean provisioning for this schema is already recorded, so no
            // description is built or applied.
            if (project.GetSchemaVersion() == project.GetProvisionedSchemaVersion())
            {
                return;
            }

            var scopeDescription = GetScopeDescription(project.ConnectionPool.Connection);

            SqlCeSyncScopeProvisioning provisioning = GetScopeProvisioning(project.ConnectionPool.Connection, scopeDescription);

            if (provisioning.ScopeExists(provisioning.ScopeName) == false)
            {
                // CreateOrUseExisting makes Apply reuse existing tables rather than recreate them.
                provisioning.SetCreateTableDefault(DbSyncCreationOption.CreateOrUseExisting);
                provisioning.Apply();

                project.SetProvisionedSchemaVersion(project.GetSchemaVersion());
            }
            else
            {
                // This branch is reached only when the scope exists but the versions differed at
                // the first check. The versions are read again, and a mismatch throws instead of
                // reprovisioning the existing scope.
                var schemaVersion = project.GetSchemaVersion();
                var provisionedSchemaVersion = project.GetProvisionedSchemaVersion();

                if (schemaVersion != provisionedSchemaVersion)
                {
                    throw new InvalidOperationException("The provisioned schema version does not match the database schema version.");
                }
            }
        }

        private DbSyncScopeDescription GetScopeDescription(System.Data.SqlServerCe.SqlCeConnection connection)
        {
            var scopeDescription = new DbSyncScopeDescription(FullSyncScopeName);

            IList<string> tables = GetTableList();
            foreach (var table in tables)
            {
                scopeDescription.Tables.Add(SqlCeSyncDescriptionBuilder.GetDescriptionForTable(table, connection));
            }

            return scopeDescription;
        }

        private static SqlCeSyncScopeProvisioning GetScopeProvisioning(System.Data.SqlServerCe.SqlCeConnection connection, DbSyncScopeDescription scopeDescription)
        {
            var provisioning = new SqlCeSyncScopeProvisioning(connection, scopeDescription) { ObjectPrefix = FullSyncObjectPrefix };
            return provisioning;
        }

        #endregion
    }
}
