/*
 * Runs a two-way Sync Framework session between a mobile and a desktop SQL Server Compact project,
 * wrapped by subclass hooks. Synchronize calls PreSync, provisions both databases, attaches a
 * SqlCeSyncProvider to each (mobile as local, desktop as remote), runs the orchestrator, and calls
 * PostSync only on a clean completion. Apply failures go to a conflict strategy from the factory,
 * and session progress is re-raised as a percentage. Disposing the synchronizer disposes both
 * projects.
 */
using SELVEREN.Aspect.Desktop.Synchronization.ConflictResolution;
using SELVEREN.Aspect.Synchronization.ConflictResolution;
using SELVEREN.Common.Data.SqlCe;
using Microsoft.Synchronization;
using Microsoft.Synchronization.Data.SqlServerCe;
using System;

namespace SELVEREN.Aspect.Synchronization
{
    public abstract class SqlCeSynchronizer<T> : ISyncOrchestrator, IDisposable
        where T : SqlCeDatabase
    {
        private readonly IScopeProvisioner _scopeProvisioner;
        private readonly IConflictResolverFactory _conflictResolverFactory;
        protected T DesktopProject;
        protected T MobileProject;
        /// <summary>
        /// A new orchestrator is created on each Synchronize call, and both Cancel and the conflict
        /// handler use it.
        /// </summary>
        private SyncOrchestrator _orchestrator;
        public event EventHandler<SynchronizationProgressChangedEventArgs> ProgressChanged;

        protected abstract void PreSync();
        protected abstract void PostSync();

        protected SqlCeSynchronizer(T mobileProject, T desktopProject, IScopeProvisioner scopeProvisioner, IConflictResolverFactory conflictResolverFactory)
        {
            if (mobileProject == null)
            {
                throw new ArgumentNullException("mobileProject");
            }

            if (desktopProject == null)
            {
                throw new ArgumentNullException("desktopProject");
            }

            if (scopeProvisioner == null)
            {
                throw new ArgumentNullException("scopeProvisioner");
            }

            if (conflictResolverFactory == null)
            {
                throw new ArgumentNullException("conflictResolverFactory");
            }

            MobileProject = mobileProject;
            DesktopProject = desktopProject;
            _scopeProvisioner = scopeProvisioner;
            _conflictResolverFactory = conflictResolverFactory;
        }

        /// <summary>
        /// Stops the orchestrator created by the most recent Synchronize call.
        /// </summary>
        public void Cancel()
        {
            _orchestrator.Cancel();
        }

        public SyncOutcome Synchronize()
        {
            // PreSync runs before provisioning, so subclass work there happens on databases whose
            // sync scope may not exist yet.
            PreSync();

            // UploadAndDownload pushes mobile changes to the desktop first, so a conflict is
            // detected on the desktop (its rows are the LocalChange), then pulls desktop changes.
            _orchestrator = new SyncOrchestrator { Direction = SyncDirectionOrder.UploadAndDownload };

            // provision
            _scopeProvisioner.Provision(MobileProject);
            // Each database is provisioned separately, and the provisioner skips any database
            // whose recorded version already matches its schema.
            _scopeProvisioner.Provision(DesktopProject);

            // create sync providers
            SqlCeSyncProvider mobileSyncProvider = new SqlCeSyncProvider(_scopeProvisioner.ScopeName, MobileProject.ConnectionPool.Connection, _scopeProvisioner.ObjectPrefix);
            mobileSyncProvider.ApplyChangeFailed += OnApplyChangedFailed;
            SqlCeSyncProvider desktopSyncProvider = new SqlCeSyncProvider(_scopeProvisioner.ScopeName, DesktopProject.ConnectionPool.Connection, _scopeProvisioner.ObjectPrefix);
            desktopSyncProvider.ApplyChangeFailed += OnApplyChangedFailed;

            // set sync providers on orchestrator
            _orchestrator.LocalProvider = mobileSyncProvider;
            _orchestrator.RemoteProvider = desktopSyncProvider;

            _orchestrator.SessionProgress += OnOrchestratorSessionProgressChanged;

            _orchestrator.Synchronize();

            // PostSync runs only when the state is Completed. A session that ends with conflicts
            // or is cancelled never reaches the subclass hook.
            if (_orchestrator.State == SyncOrchestratorState.Completed)
            {
                PostSync();
            }

            // Conflicts are reported to the caller through the outcome rather than thrown, and the
            // version info is read from the desktop copy in every case.
            var didConflictOccur = (_orchestrator.State == SyncOrchestratorState.CompletedWithConflicts);
            var projectInfo = DesktopProject.GetProjectVersionInfo();

            return new SyncOutcome(projectInfo, didConflictOccur);
        }

        protected virtual void OnApplyChangedFailed(object sender, Microsoft.Synchronization.Data.DbApplyChangeFailedEventArgs e)
        {
            var conflict = e.Conflict;

            // get internal strategy
            IDbConflictResolutionStrategy<T> internalStrategy = _conflictResolverFactory.GetDbConflictResolutionStrategy<T>(conflict);

            // The desktop row is paired with the desktop project and the mobile row with the
            // mobile project, whichever provider raised the conflict.
            bool raisedByMobile = ReferenceEquals(sender, _orchestrator.LocalProvider);
            // The arguments go in this order: desktop row, desktop project, mobile row, mobile
            // project, then the conflict type.
            Microsoft.Synchronization.Data.ApplyAction? action = internalStrategy.GetConflictResolutionAction(
                raisedByMobile ? conflict.RemoteChange : conflict.LocalChange,
                DesktopProject,
                raisedByMobile ? conflict.LocalChange : conflict.RemoteChange,
                MobileProject,
                conflict.Type);

            // When the strategy returns no action, the whole session is cancelled and e.Action is
            // left unchanged for this row.
            if (!action.HasValue)
            {
                _orchestrator.Cancel();
                return;
            }

            e.Action = action.Value;
        }

        protected virtual void OnOrchestratorSessionProgressChanged(object sender, SyncStagedProgressEventArgs e)
        {
            if (ProgressChanged != null)
            {
                // The float division gives a fraction; for example, 30 of 120 work units yields
                // 25. A TotalWork of zero yields a non-finite value instead of an exception.
                var completedPercent = 100 * ((float)(e.CompletedWork) / e.TotalWork);
                ProgressChanged(this, new SynchronizationProgressChangedEventArgs(completedPercent));
            }
        }

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only managed disposal does anything here. Each project is disposed and its field reset,
        /// so a repeated Dispose call skips it.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (MobileProject != null)
                {
                    MobileProject.Dispose();
                    MobileProject = default(T);
                }

                if (DesktopProject != null)
                {
                    DesktopProject.Dispose();
                    DesktopProject = default(T);
                }
            }
        }

        #endregion
    }
}
