using System;

namespace SELVEREN.Common.Tasks
{
    /// <summary>
    /// Specifies flags that control optional behavior for the creation and execution of tasks.
    /// </summary>
    [Flags]
    public enum TaskCreationOptions
    {
        /// <summary>
        /// Specifies that the default behavior should be used.
        /// </summary>
        None = 0,
        /// <summary>
        /// A hint to a <see cref="T:System.Threading.Tasks.TaskScheduler"/> that oversubscription may
        /// be warranted. Oversubscription lets you create more threads than the available number of
        /// hardware threads, which accommodates threads that are occasionally blocked or waiting for events.
        /// </summary>
        LongRunning = 1,
    }

    /// <summary>
    /// Represents the current stage in the lifecycle of a <see cref="T:System.Threading.Tasks.Task"/>.
    /// </summary>
    public enum TaskStatus
    {
        /// <summary>
        /// The task has been initialized but has not yet been scheduled.
        /// </summary>
        Created,

        /// <summary>
        /// The task is waiting to be activated and scheduled internally by the .NET Framework infrastructure.
        /// </summary>
        WaitingToRun,

        /// <summary>
        /// The task is running but has not yet completed.
        /// </summary>
        Running,

        /// <summary>
        /// The task completed execution successfully.
        /// </summary>
        RanToCompletion,

        /// <summary>
        /// The task acknowledged cancellation by throwing an OperationCanceledException with its own CancellationToken
        /// while the token was in signaled state, or the task's CancellationToken was already signaled before the
        /// task started executing. For more information, see Task Cancellation.
        /// </summary>
        Canceled,

        /// <summary>
        /// The task completed due to an unhandled exception.
        /// </summary>
        Faulted,
    }
}
