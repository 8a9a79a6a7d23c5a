// Stand-in for the Sync Framework core (Microsoft.Synchronization): the orchestrator runs a
// session between two providers, one phase per direction, and reports progress; the providers
// (here the SQL Server Compact one) find and apply the changes.
using System;
using System.Collections.Generic;

namespace Microsoft.Synchronization
{
    public enum SyncDirectionOrder
    {
        Upload,
        Download,
        UploadAndDownload,
        DownloadAndUpload,
    }

    public enum SyncOrchestratorState
    {
        Ready,
        Uploading,
        Downloading,
        Canceling,
        Canceled,
        Completed,
        CompletedWithConflicts,
    }

    /// <summary>
    /// Thrown by <see cref="SyncOrchestrator.Synchronize"/> when the session was canceled; the
    /// phase that was running is rolled back.
    /// </summary>
    [Serializable]
    public class SyncAbortedException : Exception
    {
        public SyncAbortedException()
            : base("The synchronization session was canceled.")
        {
        }

        public SyncAbortedException(string message)
            : base(message)
        {
        }
    }

    public class SyncStagedProgressEventArgs : EventArgs
    {
        public SyncStagedProgressEventArgs(SyncOrchestratorState stage, uint completedWork, uint totalWork)
        {
            Stage = stage;
            CompletedWork = completedWork;
            TotalWork = totalWork;
        }

        public SyncOrchestratorState Stage { get; private set; }

        public uint CompletedWork { get; private set; }

        public uint TotalWork { get; private set; }
    }

    public class SyncOperationStatistics
    {
        public int UploadChangesApplied { get; internal set; }

        public int DownloadChangesApplied { get; internal set; }

        public int ConflictsReported { get; internal set; }

        /// <summary>
        /// Changes that could not be applied and were left out.
        /// </summary>
        public int ChangesSkipped { get; internal set; }
    }

    public abstract class SyncProvider
    {
    }

    /// <summary>
    /// The changes one replica has that another has not seen. <see cref="Changes"/> is the
    /// provider's own representation.
    /// </summary>
    public class ChangeBatch
    {
        public ChangeBatch(Guid sourceReplicaId, long sourceTick, IList<object> changes)
        {
            SourceReplicaId = sourceReplicaId;
            SourceTick = sourceTick;
            Changes = changes;
        }

        public Guid SourceReplicaId { get; private set; }

        /// <summary>
        /// The source's change counter when the batch was read.
        /// </summary>
        public long SourceTick { get; private set; }

        public IList<object> Changes { get; private set; }
    }

    /// <summary>
    /// What a provider applying a batch reports back to the orchestrator.
    /// </summary>
    public class SyncSessionContext
    {
        private readonly SyncOrchestrator _orchestrator;
        private readonly uint _workBefore;
        private readonly uint _totalWork;

        internal SyncSessionContext(SyncOrchestrator orchestrator, uint workBefore, uint totalWork)
        {
            _orchestrator = orchestrator;
            _workBefore = workBefore;
            _totalWork = totalWork;
        }

        public bool IsCanceled
        {
            get { return _orchestrator.CancelRequested; }
        }

        public int ChangesApplied { get; private set; }

        public int ConflictsReported { get; private set; }

        public int ChangesSkipped { get; private set; }

        public void ReportChangeProcessed()
        {
            ChangesApplied++;
            _orchestrator.OnSessionProgress(new SyncStagedProgressEventArgs(_orchestrator.State, _workBefore + (uint)ChangesApplied, _totalWork));
        }

        public void ReportConflict()
        {
            ConflictsReported++;
        }

        /// <summary>
        /// A change that could not be applied was left out; the replicas then differ.
        /// </summary>
        public void ReportChangeSkipped()
        {
            ChangesSkipped++;
        }
    }

    /// <summary>
    /// A provider that can list its changes for another replica and apply another's changes.
    /// </summary>
    public abstract class KnowledgeSyncProvider : SyncProvider
    {
        public abstract Guid ReplicaId { get; }

        public abstract ChangeBatch GetChangeBatch(Guid destinationReplicaId);

        /// <summary>
        /// Applies the batch in one transaction; throws <see cref="SyncAbortedException"/> when the
        /// context is canceled meanwhile.
        /// </summary>
        public abstract void ProcessChangeBatch(ChangeBatch batch, SyncSessionContext context);

        /// <summary>
        /// Records that the destination now has every change of this replica up to the batch.
        /// </summary>
        public abstract void CommitChangeBatch(ChangeBatch batch, Guid destinationReplicaId);
    }

    public class SyncOrchestrator
    {
        public SyncOrchestrator()
        {
            State = SyncOrchestratorState.Ready;
            Direction = SyncDirectionOrder.UploadAndDownload;
        }

        public event EventHandler<SyncStagedProgressEventArgs> SessionProgress;

        public SyncDirectionOrder Direction { get; set; }

        public SyncProvider LocalProvider { get; set; }

        public SyncProvider RemoteProvider { get; set; }

        public SyncOrchestratorState State { get; private set; }

        internal bool CancelRequested { get; private set; }

        /// <summary>
        /// Asks the running session to stop; <see cref="Synchronize"/> then throws
        /// <see cref="SyncAbortedException"/>.
        /// </summary>
        public void Cancel()
        {
            CancelRequested = true;
            State = SyncOrchestratorState.Canceling;
        }

        public SyncOperationStatistics Synchronize()
        {
            var local = LocalProvider as KnowledgeSyncProvider;
            var remote = RemoteProvider as KnowledgeSyncProvider;
            if (local == null || remote == null)
            {
                throw new InvalidOperationException("Both providers must be set before synchronizing.");
            }

            CancelRequested = false;
            var statistics = new SyncOperationStatistics();
            var uploadFirst = Direction == SyncDirectionOrder.Upload || Direction == SyncDirectionOrder.UploadAndDownload;
            var phases = new List<bool>();
            if (Direction != SyncDirectionOrder.Download)
            {
                phases.Add(true);
            }
            if (Direction != SyncDirectionOrder.Upload)
            {
                if (uploadFirst)
                {
                    phases.Add(false);
                }
                else
                {
                    phases.Insert(0, false);
                }
            }

            uint workDone = 0;
            foreach (var upload in phases)
            {
                var source = upload ? local : remote;
                var destination = upload ? remote : local;
                State = upload ? SyncOrchestratorState.Uploading : SyncOrchestratorState.Downloading;
                var batch = source.GetChangeBatch(destination.ReplicaId);
                var context = new SyncSessionContext(this, workDone, workDone + (uint)batch.Changes.Count);
                try
                {
                    destination.ProcessChangeBatch(batch, context);
                }
                catch (SyncAbortedException)
                {
                    State = SyncOrchestratorState.Canceled;
                    throw;
                }
                if (CancelRequested)
                {
                    State = SyncOrchestratorState.Canceled;
                    throw new SyncAbortedException();
                }
                source.CommitChangeBatch(batch, destination.ReplicaId);
                workDone += (uint)batch.Changes.Count;
                statistics.ConflictsReported += context.ConflictsReported;
                statistics.ChangesSkipped += context.ChangesSkipped;
                if (upload)
                {
                    statistics.UploadChangesApplied += context.ChangesApplied;
                }
                else
                {
                    statistics.DownloadChangesApplied += context.ChangesApplied;
                }
            }

            // Conflicts resolved by the handlers leave both replicas alike; a change left out does not.
            State = statistics.ChangesSkipped > 0 ? SyncOrchestratorState.CompletedWithConflicts : SyncOrchestratorState.Completed;
            return statistics;
        }

        internal void OnSessionProgress(SyncStagedProgressEventArgs e)
        {
            var handler = SessionProgress;
            if (handler != null)
            {
                handler(this, e);
            }
        }
    }
}
