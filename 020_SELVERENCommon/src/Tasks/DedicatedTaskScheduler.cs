/*
 * One lock guards the queue and also serves as the monitor: QueueTask enqueues and pulses, and the
 * thread started in the constructor waits in Run. That thread dequeues under the lock but runs
 * each task after releasing it, so QueueTask is never held up by a running task. Dispose marks the
 * end and wakes the thread, which still runs whatever was queued before it exits.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace SELVEREN.Common.Tasks
{
    /// <summary>
    /// Runs every task on one thread of its own, in the order queued, for work that must stay on
    /// one thread (such as a device connection). A task queued from that thread runs inline.
    /// </summary>
    public class DedicatedTaskScheduler : TaskScheduler, IDisposable
    {
        private readonly Queue<Task> _queue = new Queue<Task>();
        private readonly object _queueLock = new object();
        private readonly Thread _thread;
        private bool _disposed;

        public DedicatedTaskScheduler()
        {
            _thread = new Thread(Run) { Name = "Dedicated Task Scheduler", IsBackground = true };
            _thread.Start();
        }

        public void Dispose()
        {
            lock (_queueLock)
            {
                _disposed = true;
                Monitor.PulseAll(_queueLock);
            }
            // Joining from the scheduler's own thread would wait on itself forever, so Dispose
            // called from inside a task only signals.
            if (Thread.CurrentThread != _thread)
            {
                _thread.Join();
            }
        }

        protected internal override void QueueTask(Task task)
        {
            lock (_queueLock)
            {
                if (_disposed)
                {
                    throw new ObjectDisposedException(GetType().FullName);
                }
                _queue.Enqueue(task);
                Monitor.Pulse(_queueLock);
            }
        }

        protected override bool TryExecuteTaskInline(Task task)
        {
            // Inline runs are allowed only on the scheduler thread, which keeps every task on that
            // one thread.
            return Thread.CurrentThread == _thread && TryExecuteTask(task);
        }

        protected override IEnumerable<Task> GetScheduledTasks()
        {
            lock (_queueLock)
            {
                // Returns a copy, so callers can enumerate it without holding the lock while
                // QueueTask keeps adding.
                return new List<Task>(_queue);
            }
        }

        private void Run()
        {
            while (true)
            {
                Task task;
                lock (_queueLock)
                {
                    while (_queue.Count == 0 && !_disposed)
                    {
                        Monitor.Wait(_queueLock);
                    }
                    // The queue can be empty here only after Dispose, so tasks queued before
                    // Dispose still run before the thread returns.
                    if (_queue.Count == 0)
                    {
                        return;
                    }
                    task = _queue.Dequeue();
                }
                TryExecuteTask(task);
            }
        }
    }
}
