using System;
using System.Windows.Forms;

namespace SELVEREN.MvvmLight.CF.Extra
{
    /// <summary>
    /// A helper class that restores the default cursor when it is disposed.
    /// </summary>
    /// <example>
    /// using (var cursor = new WaitCursor())
    /// {
    ///     cursor.Enable();
    ///     //Code that executes in this scope uses a wait cursor and the default
    ///     //cursor is restored outside the scope of this block.
    /// }
    /// </example>
    public class WaitCursor : IDisposable
    {
        /// <summary>
        /// Dispose always sets the default cursor, not the one shown before, and it does so even if
        /// Enable was never called.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Turns on the wait cursor.
        /// </summary>
        public void Enable()
        {
            // Cursor.Current is application-wide, so the wait cursor shows over every form until
            // it is reset.
            Cursor.Current = Cursors.WaitCursor;
        }

        /// <summary>
        /// Turns off the wait cursor.
        /// </summary>
        public void Disable()
        {
            Cursor.Current = Cursors.Default;
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources
        /// </summary>
        /// <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
        protected virtual void Dispose(bool disposing)
        {
            // Disposing again simply sets the default cursor once more.
            Disable();
        }
    }
}
