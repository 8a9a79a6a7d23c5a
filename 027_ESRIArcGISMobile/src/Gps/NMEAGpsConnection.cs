using System;

namespace ESRI.ArcGIS.Mobile.Gps
{
    public abstract partial class NmeaGpsConnection : GpsConnection
    {
        public event EventHandler<NmeaSentenceEventArgs> SentenceReceived
        {
            add { }
            remove { }
        }

        protected override void Dispose(bool disposing)
        {
            ;
        }

        protected void RaiseSentenceReceived(string sentence)
        {
            ;
        }

        /// <summary>
        /// Forwards to the OnOpen(bool) overload in another part of this partial class, always
        /// passing true.
        /// </summary>
        protected override void OnOpen()
        {
            OnOpen(true);
        }

        /// <summary>
        /// Same pattern as OnOpen: forwards to the OnClose(bool) overload, always passing true.
        /// </summary>
        protected override void OnClose()
        {
            OnClose(true);
        }

        protected IntPtr NativeDriverHandle
        {
            set { ; }
        }
    }
}
