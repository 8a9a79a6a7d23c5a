using SELVEREN.Common.Data.SqlCe;

namespace SELVEREN.Aspect.Synchronization
{
    /// <summary>
    /// The result of syncing one item: the version found and whether the sync stopped early.
    /// </summary>
    public class SyncOutcome
    {
        /// <summary>
        /// Creates a new instance of <see cref="SyncOutcome"/>.
        /// </summary>
        /// <param name="version">The version of the item that was synced.</param>
        /// <param name="canceled">Whether or not the sync was canceled.</param>
        public SyncOutcome(ProjectVersionInfo version, bool canceled)
        {
            // Version is null when the item is not valid for the current mobile version. A
            // non-null version does not mean the item exists remotely.
            Version = version;
            Canceled = canceled;
        }

        /// <summary>
        /// Gets whether or not the sync was canceled.
        /// </summary>
        /// <remarks>
        /// Canceling a sync for a single item just means that the sync operation doesn’t proceed past finding the 
        /// remote item.  If you were to try a sync a second time, it’s possible to pick up where it left off without 
        /// re-syncing everything.
        /// </remarks>
        public bool Canceled { get; private set; }

        /// <summary>
        /// Gets the version of the item that was synced.
        /// </summary>
        /// <remarks>
        /// If the item isn’t valid for the current version of the mobile software, then you haven’t synced the item at 
        /// all, in which case the item is null.  However, just because the item is valid doesn’t mean that the item 
        /// exists remotely.  An item might be valid and still not exist remotely.
        /// </remarks>
        public ProjectVersionInfo Version { get; private set; }
    }
}
