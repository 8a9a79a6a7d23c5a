using System;
using System.Collections.Generic;

namespace SELVEREN.Common.Tasks
{
    public abstract class TaskScheduler
    {
        #region Members
        /// <summary>
        /// A single shared scheduler, so every use of Current runs its tasks on the thread pool.
        /// </summary>
        public static readonly TaskScheduler Current = new ThreadPoolTaskScheduler(); 
        #endregion

        #region Task Methods (override for specificity of each instance)
        /// <summary>
        /// Notifies the scheduler that a task has been queued.
        /// </summary>
        /// <param name="task">The Task that has been queued.</param>
        protected internal abstract void QueueTask(Task task);

        /// <summary>
        /// Determines if the task can be executed inline.
        /// </summary>
        /// <param name="task">The Task that has been queued.</param>
        /// <returns>Returns true if the task is to execute in the calling thread.</returns>
        protected abstract bool TryExecuteTaskInline(Task task);

        /// <summary>
        /// Generates an enumerator for tasks that are queued.
        /// </summary>
        /// <returns>The list of all scheduled tasks.</returns>
        protected abstract IEnumerable<Task> GetScheduledTasks();
        #endregion

        #region Protected Base Methods
        /// <summary>
        /// Execute the specified task
        /// </summary>
        /// <param name="task">The task to execute</param>
        internal void ExecuteTask(Task task)
        {
            // Inline execution is tried first. The task is queued only when the scheduler declines
            // it.
            if (!TryExecuteTaskInline(task))
                QueueTask(task);
        }

        /// <summary>
        /// Encapulate task execution to attempt.
        /// </summary>
        /// <param name="task">The task to execute.</param>
        /// <returns>Determines if the task was executed successfully.</returns>
        protected bool TryExecuteTask(Task task)
        {
            // If Execute returns false without throwing, the task is neither completed nor
            // disposed, and its status is left as it was.
            bool success = false;
            Exception ex = null;
            try
            {
                success = task.Execute();
            }
            catch (Exception e)
            {
                ex = e;
            }
            finally
            {
                if (success || ex != null)
                {
                    if (ex != null)
                    {
                        // The exception is stored on the task and not rethrown. The task is
                        // faulted, completed and disposed.
                        task.Exception = ex;
                        task.Status = TaskStatus.Faulted;
                        task.CompleteTask();
                        task.Dispose();
                    }
                    // A faulted task no longer reads Running, so it cannot complete twice. A
                    // status changed by Execute itself also skips this branch.
                    if (task.Status == TaskStatus.Running)
                    {
                        task.Status = TaskStatus.RanToCompletion;
                        task.CompleteTask();
                        task.Dispose();
                    }
                }
            }

            return success;
        }
        #endregion
    }
}
