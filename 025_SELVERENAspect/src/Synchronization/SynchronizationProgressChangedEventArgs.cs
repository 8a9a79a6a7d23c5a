/*
 * Event data holding one progress value as a float. The constructor stores it unchanged, and it
 * cannot be set afterwards.
 */
using System;

namespace SELVEREN.Aspect.Synchronization
{
    public class SynchronizationProgressChangedEventArgs: EventArgs
    {
        public SynchronizationProgressChangedEventArgs(float progressPercent)
        { 
            this.ProgressPercent = progressPercent;
        }

        /// <summary>
        /// Gets the progress percent.
        /// </summary>
        public float ProgressPercent { get; private set; }
    }
}
