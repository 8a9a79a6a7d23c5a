/*
 * Event data for progress reporting that keeps current and total work, an optional status and a
 * percentage derived from them.
 */
using System;

namespace SELVEREN.Common
{
    public class ProgressEventArgs : EventArgs
    {
        public ProgressEventArgs(long current, long total) : this(current, total, string.Empty)
        {
        }

        public ProgressEventArgs(long current, long total, string status)
        {
            CurrentWork = current > total ? total : current;
            TotalWork = total;
            Status = status;

            // A zero or negative total yields 0 percent instead of dividing by zero; otherwise 25
            // of 200 gives 12.5.
            if (total <= 0)
            {
                ProgressPercent = 0;
                return;
            }

            ProgressPercent = ((double)current / total) * 100;
        }

        public long CurrentWork { get; private set; }

        public long TotalWork { get; private set; }

        public string Status { get; private set; }

        public double ProgressPercent { get; private set; }
    }
}
