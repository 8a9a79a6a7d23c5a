namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// Defines the possible states of the GPS connection.
    /// </summary>
    public enum GpsConnectionStatus
    {
        /// <summary>
        /// There is no GPS connection.
        /// </summary>
        GpsNoConnection = 0,

        /// <summary>
        /// The GPS is connected but has no fix.
        /// </summary>
        GpsConnectionNoFix = 1,

        /// <summary>
        /// The GPS has a 2D fix.
        /// </summary>
        Gps2DFix = 2,

        /// <summary>
        /// The GPS has a 3D fix.
        /// </summary>
        Gps3DFix = 3,

        /// <summary>
        /// No status.
        /// </summary>
        None = 4
    }
}
