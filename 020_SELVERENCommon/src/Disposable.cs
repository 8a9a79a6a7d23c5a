using System;

namespace SELVEREN.Common
{
    /// <summary>
    /// Base class for objects that hold other disposable objects: Dispose runs once and hands the
    /// work to <see cref="DisposeManagedFields"/>.
    /// </summary>
    public abstract class Disposable : IDisposable
    {
        public bool IsDisposed { get; private set; }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (IsDisposed)
            {
                return;
            }
            if (disposing)
            {
                DisposeManagedFields();
            }
            IsDisposed = true;
        }

        /// <summary>
        /// Releases the disposable objects this instance holds.
        /// </summary>
        protected virtual void DisposeManagedFields()
        {
        }

        protected void ThrowIfDisposed()
        {
            if (IsDisposed)
            {
                throw new ObjectDisposedException(GetType().FullName);
            }
        }
    }
}
