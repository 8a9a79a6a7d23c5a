using SELVEREN.Aspect.DataStorage.SqlCe.Catalog;
using SELVEREN.Aspect.Desktop.Synchronization.ConflictResolution;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Common.Data;

namespace SELVEREN.Aspect.Synchronization
{
    /// <summary>
    /// Performs synchronization of Catalog database tables between a remote source and the mobile source
    /// </summary>
    public class SqlCePartCatalogSynchronizer : SqlCeSynchronizer<SqlCeCatalogStorage>
    {        
        private System.DateTime _lastEditedDate;
        private SELVEREN.Aspect.Features.Catalog.CatalogInfo _localCatalogInfo;
        private SELVEREN.Aspect.Features.Catalog.CatalogInfo _remoteCatalogInfo;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="mobileProject">The SqlCe database on the mobile device</param>
        /// <param name="desktopProject">The SqlCe database at the remote location</param>
        /// <param name="scopeProvisioner">Container that defines the parameters of the synchronization relationship</param>
        /// <param name="conflictResolverFactory">The factory class in charge of generating instances of an appropriate conflict resolver</param>
        public SqlCePartCatalogSynchronizer(SqlCeCatalogStorage mobileProject, SqlCeCatalogStorage desktopProject, IScopeProvisioner scopeProvisioner, IConflictResolverFactory conflictResolverFactory) : base(mobileProject, desktopProject, scopeProvisioner, conflictResolverFactory) {}

        #region SqlCeSynchronizer Members

        /// <summary>
        /// After calling Synchronize() by the client, this method is called BEFORE any synchronization of tables takes place
        /// </summary>
        protected override void PreSync()
        {
            // Both catalog infos are read before any table is synced, so the dates compared here
            // are from before this sync.
            _localCatalogInfo   = MobileProject. GetCatalogInfo();
            _remoteCatalogInfo  = DesktopProject.GetCatalogInfo();

            // Keep the later of the two last-edited dates, and keep the remote date on a tie. For
            // example, local 10:00 and remote 09:00 give 10:00.
            _lastEditedDate = _remoteCatalogInfo.LastEditedDate;

            if (_localCatalogInfo.LastEditedDate > _remoteCatalogInfo.LastEditedDate)
                _lastEditedDate = _localCatalogInfo.LastEditedDate;
        }

        /// <summary>
        /// After calling Synchronize() by the client, this method is called after to finalize the synchronization
        /// </summary>
        protected override void PostSync()
        {
            // Both sides get the same date, so after the sync neither catalog looks newer than the
            // other.
            _localCatalogInfo. LastEditedDate = _lastEditedDate;
            _remoteCatalogInfo.LastEditedDate = _lastEditedDate;
            
            // The info rows are written before compaction. The casts need both storages to derive
            // from Database, or they throw InvalidCastException.
            MobileProject.Update(_localCatalogInfo);
            DesktopProject.Update(_remoteCatalogInfo);

            MobileProject. Compact();
            DesktopProject.Compact();
        }

        #endregion
    }
}
