/*
 * Exception that carries the name of the user holding a lock; every constructor takes that user,
 * and Abandoned can be set only from within this assembly.
 */
namespace SELVEREN.Aspect.Projects
{
    using System;

    /// <summary>
    /// Exception indicating that an item is locked and cannot be modified.
    /// </summary>
    public class ItemLockedException : Exception
    {
        public ItemLockedException(string user)
        {
            User = user;
        }

        public ItemLockedException(string message, string user)
            : base(message)
        {
            User = user;
        }

        public ItemLockedException(string message, Exception innerException, string user)
            : base(message, innerException)
        {
            User = user;
        }

        public bool Abandoned
        {
            get;
            // Only code in this assembly can mark the lock as abandoned; otherwise it stays false.
            internal set;
        }

        public string User
        {
            get;
            private set;
        }
    }
}
