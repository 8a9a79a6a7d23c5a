namespace ESRI.ArcGIS.Mobile.CatalogServices
{
    /// <summary>
    /// Marshals callbacks onto the thread that created the hidden control, which is the thread that
    /// first touched Current.
    /// </summary>
    internal class SynchronizationContext
    {
        public static SynchronizationContext Current
        {
            get
            {
                return _instance;
            }
        }

        public delegate void SendOrPostCallback(object state);

        private readonly System.Windows.Forms.Control _uicontextControl = null;
        private SynchronizationContext()
        {
            // Invoke and BeginInvoke need the control's window handle to exist, so reading
            // Handle forces it to be created on this thread.
            this._uicontextControl = new System.Windows.Forms.Control();
            System.IntPtr handle = this._uicontextControl.Handle;
        }

        /// <summary>
        /// Queues the callback and returns without waiting.
        /// </summary>
        public void Post(SendOrPostCallback d, object state)
        {
            this._uicontextControl.BeginInvoke(d, new object[] { state });
        }

        /// <summary>
        /// Blocks until the callback has run on the control's thread.
        /// </summary>
        public void Send(SendOrPostCallback d, object state)
        {
            this._uicontextControl.Invoke(d, new object[] { state });
        }

        private static readonly SynchronizationContext _instance = new SynchronizationContext();
    }
}
