using System;

namespace SELVEREN.Aspect.Synchronization
{
    /// <summary>
    /// A sync of two copies of an item; disposing it closes both.
    /// </summary>
    public interface ISyncOrchestrator : IDisposable
    {
        event EventHandler<SynchronizationProgressChangedEventArgs> ProgressChanged;

        SyncOutcome Synchronize();

        void Cancel();
    }
}
