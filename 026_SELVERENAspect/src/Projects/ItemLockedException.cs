namespace SELVEREN.Aspect.Projects {
    using System;

    /// <summary>
    /// Represents an exception that indicates that something requested for use
    /// is currently being used by another user.
    /// </summary>
    public class ItemLockedException : Exception {
        /// <summary>
        /// Initializes a new instance of the <see cref="SELVEREN.Aspect.Projects.ItemLockedException"/> class.
        /// </summary>
        /// <param name="user">
        /// The user.
        /// </param>
        public ItemLockedException(string user) {
            // Only the owner is recorded here; Abandoned stays false until set from inside the
            // assembly.
            User = user;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SELVEREN.Aspect.Projects.ItemLockedException"/> class.
        /// </summary>
        /// <param name="message">
        /// The message.
        /// </param>
        /// <param name="user">
        /// The user.
        /// </param>
        public ItemLockedException(string message, string user)
            : base(message) {
            // The message goes to the base exception while the owning user is kept separately for
            // callers.
            User = user;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SELVEREN.Aspect.Projects.ItemLockedException"/> class.
        /// </summary>
        /// <param name="message">
        /// The message.
        /// </param>
        /// <param name="innerException">
        /// The inner exception.
        /// </param>
        /// <param name="user">
        /// The user.
        /// </param>
        public ItemLockedException(string message, Exception innerException, string user)
            : base(message, innerException) {
            // The inner exception is preserved so the lock failure can be traced to its cause.
            User = user;
        }

        /// <summary>
        /// Gets a value indicating whether the lock abandoned.
        /// </summary>
        public bool Abandoned { get; internal set; }

        /// <summary>
        /// Gets the name of the user who owns the item.
        /// </summary>
        public string User { get; private set; }
    }
}
