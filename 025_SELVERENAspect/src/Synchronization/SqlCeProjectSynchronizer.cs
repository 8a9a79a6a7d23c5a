/*
 * Adapts the SQL Compact synchronizer to project databases by aligning the last-edited date of
 * both copies and tidying them around a sync. PreSync records the later of the two dates and
 * cleans up deleted features. PostSync writes that date into both project infos, saves them and
 * compacts both databases.
 */
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Aspect.Desktop.Synchronization.ConflictResolution;
using SELVEREN.Aspect.Projects;
using System;

namespace SELVEREN.Aspect.Synchronization
{
    public class SqlCeProjectSynchronizer : SqlCeSynchronizer<SqlCeProjectStorage>
    {
        private DateTime _lastEditedDate;
        private ProjectInfo _localProjectInfo;
        private ProjectInfo _remoteProjectInfo;

        public SqlCeProjectSynchronizer(SqlCeProjectStorage mobileProject, SqlCeProjectStorage desktopProject, IScopeProvisioner scopeProvisioner, IConflictResolverFactory conflictResolverFactory)
            : base(mobileProject, desktopProject, scopeProvisioner, conflictResolverFactory)
        {
        }

        protected override void PreSync()
        {
            _localProjectInfo = MobileProject.GetProjectInfo();
            _remoteProjectInfo = DesktopProject.GetProjectInfo();

            _lastEditedDate = _remoteProjectInfo.LastEditedDate;
            // Only a strictly later local date wins, and on a tie the desktop date is kept. For
            // example, mobile 10:05 against desktop 10:00 gives 10:05.
            if (_localProjectInfo.LastEditedDate > _remoteProjectInfo.LastEditedDate)
            {
                _lastEditedDate = _localProjectInfo.LastEditedDate;
            }

            MobileProject.CleanupDeletedFeatures();
            DesktopProject.CleanupDeletedFeatures();
        }

        protected override void PostSync()
        {
            _localProjectInfo.LastEditedDate = _lastEditedDate;
            _remoteProjectInfo.LastEditedDate = _lastEditedDate;

            MobileProject.Update(_localProjectInfo);
            DesktopProject.Update(_remoteProjectInfo);

            MobileProject.Compact();
            DesktopProject.Compact();
        }
    }
}
