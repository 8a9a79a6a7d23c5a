using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// Abstract base class for runtime crypto services. A runtime implementation 
    /// is provided by the derived class according to the runtime and architecture version 
	/// of the .NET Compact Framework implementation.
    /// </summary>
    [Obsolete]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public abstract class Crypto : IDisposable
    {
        /// <summary>
        /// This private field is only ever assigned IntPtr.Zero, so CryptoHandle always returns
        /// IntPtr.Zero.
        /// </summary>
        private IntPtr m_cryptoHandle;

        /// <summary>
        /// Initializes a new instance of the <see cref="T:ESRI.ArcGIS.Mobile.MobileServices.Crypto"></see> class.
        /// </summary>
        protected Crypto()
        {
            m_cryptoHandle = IntPtr.Zero;
        }

        /// <summary>
        /// Finalizes an instance of the <see cref="T:ESRI.ArcGIS.Mobile.MobileServices.Crypto"></see> class.
        /// </summary>
        ~Crypto()
        {
            Dispose(false);
        }

        /// <summary>
        /// Cleanup only resets the field and releases nothing, so running it from both Dispose and
        /// the finalizer is harmless.
        /// </summary>
        private void Cleanup()
        {
            if (m_cryptoHandle != IntPtr.Zero)
            {
                m_cryptoHandle = IntPtr.Zero;
            }
        }

        /// <summary>
        /// Formerly performed runtime initialization of the crypto service provider handle and key handle.
        /// Crypto is no longer supported; this method always throws an exception.
        /// </summary>
        protected void Initialize(IntPtr providerHandle, IntPtr keyHandle)
        {
            // Always throws, so a derived class that calls it fails at that point.
            throw new Exception("Crypto is no longer supported.");
        }

        internal IntPtr CryptoHandle
        {
            get { return m_cryptoHandle; }
        }

        #region IDisposable Members

        /// <summary>
        /// Performs application-defined tasks associated with freeing, releasing, 
        /// or resetting unmanaged resources.
        /// </summary>
        /// <param name="disposing">
        /// true to release both managed and unmanaged resources; false to release only 
        /// unmanaged resources.
        /// </param>
        protected virtual void Dispose(bool disposing)
        {
            // The disposing flag does not change what happens here. Overrides should call the base
            // method to keep the cleanup.
            Cleanup();
        }

        /// <summary>
		/// Frees the unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            // Suppressing finalization stops the finalizer from running Dispose(false) a second
            // time.
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
