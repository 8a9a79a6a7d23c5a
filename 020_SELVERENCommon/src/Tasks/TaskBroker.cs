/*
 * Turns work that must run on a given scheduler into a synchronous call. RunTask<T> wraps the
 * function in a task, starts it on that scheduler and blocks the calling thread until it finishes.
 * The void overload routes through it with a null result.
 */
using System;
using System.Threading;

namespace SELVEREN.Common.Tasks
{
    /// <summary>
    /// Runs actions on a scheduler and waits for them, handing back their result; a failure comes
    /// back as an <see cref="AggregateException"/> holding the action's exception.
    /// </summary>
    public class TaskBroker
    {
        private readonly TaskScheduler _scheduler;

        public TaskBroker(TaskScheduler scheduler)
        {
            if (scheduler == null)
            {
                throw new ArgumentNullException("scheduler");
            }
            _scheduler = scheduler;
        }

        public void RunTask(Action action)
        {
            RunTask<object>(() =>
            {
                action();
                return null;
            });
        }

        public T RunTask<T>(Func<T> func)
        {
            var result = default(T);
            Exception error = null;
            using (var done = new ManualResetEvent(false))
            {
                var task = new Task(() =>
                {
                    try
                    {
                        result = func();
                    }
                    catch (Exception exception)
                    {
                        error = exception;
                    }
                    finally
                    {
                        // Set in finally, so the caller wakes whether func returns or throws;
                        // result and error are read only after this wait.
                        done.Set();
                    }
                });
                task.Start(_scheduler);
                done.WaitOne();
            }
            if (error != null)
            {
                // For example, an InvalidOperationException thrown by func reaches the caller as
                // the InnerException of this AggregateException.
                throw new AggregateException(error);
            }
            return result;
        }
    }
}
