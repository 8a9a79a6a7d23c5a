namespace ESRI.ArcGIS.Mobile.Gps
{
    using System;

    /// <summary>
    /// The event arguments associated with the GpsService.GpsError event
    /// </summary>
    public class GpsErrorEventArgs : EventArgs
    {
        /// <summary>
        /// Creates new instances of GpsErrorEventArgs
        /// </summary>
        /// <param name="exception">The related exception</param>
        public GpsErrorEventArgs(Exception exception)
        {
            // May be null; this class does not check it.
            Exception = exception;
        }

        /// <summary>
        /// Gets the related exception
        /// </summary>
        public Exception Exception { get; private set; }
    }
}
