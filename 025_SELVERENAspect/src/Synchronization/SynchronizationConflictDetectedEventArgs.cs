using System;
using Microsoft.Synchronization.Data;

namespace SELVEREN.Aspect.Synchronization
{
    /// <summary>
    /// Represents dynamic EventArgs that contain information about validity of a conflict data row
    /// </summary>
    public class SynchronizationConflictDetectedEventArgs : EventArgs
    {
        /// <summary>
        /// Initializes an instance of the SynchronizationConflictDetectedEventArgs class
        /// </summary>
        /// <param name="conflict">A record containing the conflict data row</param>
        public SynchronizationConflictDetectedEventArgs( DbSyncConflict conflict )
        {
            // The conflict is read-only for handlers, while ApplyAction is the value a handler
            // sets to choose how the conflict is resolved.
            Conflict = conflict;
        }

        /// <summary>
        /// Gets a value that represents a conflict from the metadata file that corresponds to with the conflict data row
        /// </summary>
        public DbSyncConflict Conflict { get; private set; }

        /// <summary>
        /// Gets or sets a pending change for a conflict
        /// </summary>
        public ApplyAction ApplyAction { get; set; }
    }
}
