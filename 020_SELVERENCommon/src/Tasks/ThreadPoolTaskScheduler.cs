using System.Collections.Generic;
using System.Threading;

namespace SELVEREN.Common.Tasks
{
    /// <summary>
    /// Every task runs on a thread-pool thread. None runs inline.
    /// </summary>
    public class ThreadPoolTaskScheduler : TaskScheduler
    {
        #region Private Members
        private readonly List<Task> _queuedTasks = new List<Task>();
        private readonly object _taskLock = new object();                               // lock for our task queue list
        #endregion

        #region Task Methods
        /// <summary>
        /// Queues the Task to be executed, and then executes it all in the scheduler.
        /// </summary>
        /// <param name="task">The Task to queue</param>
        protected internal override void QueueTask(Task task)
        {
            // The task is listed before it is queued, so GetScheduledTasks reports it until a pool
            // thread picks it up.
            lock (_taskLock) _queuedTasks.Add(task);
            ThreadPool.QueueUserWorkItem(RunTask, task);
        }

        /// <summary>
        /// Since all tasks are run asynchronously in the thread pool, the ThreadPoolTaskScheduler doesn't support
        /// doing task other than the one explicitly given to it.
        /// </summary>
        /// <param name="task">The Task that attempt to be inlined.</param>
        /// <returns>The ThreadPoolTaskScheduler will always return false since it can't execute a task inline.</returns>
        protected override bool TryExecuteTaskInline(Task task)
        {
            // Always false, so ExecuteTask always queues.
            return false; // we can't execute any tasks inline
        }

        /// <summary>
        /// Retrieves a list of all queued tasks
        /// </summary>
        /// <returns>The list of tasks.</returns>
        protected override IEnumerable<Task> GetScheduledTasks()
        {
            List<Task> tasks;
            // Copied under the lock, so callers enumerate a snapshot while tasks keep leaving the
            // list.
            lock (_taskLock) tasks = new List<Task>(_queuedTasks);
            return tasks;
        }

        private void RunTask(object context)
        {
            var task = context as Task;
            if (task == null) 
                return;

            // The task leaves the queued list as soon as a pool thread starts it, before it
            // executes.
            lock (_taskLock)
            {
                if (_queuedTasks.Contains(task))
                    _queuedTasks.Remove(task);
            }

            // TryExecuteTask sets the final status and disposes the task. Its result is not used
            // here.
            TryExecuteTask(task);
        }
        #endregion
    }
}
