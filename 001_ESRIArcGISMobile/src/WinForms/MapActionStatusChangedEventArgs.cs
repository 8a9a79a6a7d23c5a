using System;
using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.WinForms
{
    /// <summary>
    /// Provides data for the <see cref="MapSurface.MapActionStatusChanged"/> event.
    /// </summary>
    public class MapActionStatusChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Constructs a new <see cref="MapActionStatusChangedEventArgs"/> with the specified status code.
        /// </summary>
        /// <param name="statusId">The id of the current render action that the <see cref="MapActionStatus"/> enum represents.</param>
        public MapActionStatusChangedEventArgs(int statusId)
        {
            // The status is stored as a plain int, so a value with no matching MapActionStatus
            // member is kept as given.
            StatusId = statusId;
        }

        /// <summary>
        /// Gets the <see cref="MapActionStatus"/> id represented as an int.
        /// </summary>
        public int StatusId { get; private set; }
    }
}
