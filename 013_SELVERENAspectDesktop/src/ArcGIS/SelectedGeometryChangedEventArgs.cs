using System;
using ESRI.ArcGIS.Mobile.Geometries;

namespace SELVEREN.Aspect.Desktop.ArcGIS
{
    /// <summary>
    /// Event args for when the geometry selection has changed on the map.
    /// </summary>
    public class SelectedGeometryChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="T:SelectedGeometryChangedEventArgs"/> class.
        /// </summary>
        /// <param name="previousSelection">The previously selected geometry.</param>
        /// <param name="newSelection">The newly selected geometry.</param>
        public SelectedGeometryChangedEventArgs(Geometry previousSelection, Geometry newSelection)
        {
            // Both selections are fixed here. CancelSelectionChange is the only member a handler
            // can set.
            PreviouslySelectedGeometry = previousSelection;
            NewlySelectedGeometry = newSelection;
        }

        /// <summary>
        /// Gets the previously selected geometry.
        /// </summary>
        /// <value>The previously selected geometry.</value>
        public Geometry PreviouslySelectedGeometry { get; private set; }

        /// <summary>
        /// Gets the newly selected geometry.
        /// </summary>
        /// <value>The newly selected geometry.</value>
        public Geometry NewlySelectedGeometry { get; private set; }


        /// <summary>
        /// Gets or sets whether to cancel the selection change
        /// </summary>
        /// <value><c>true</c> if the selection change should be cancelled; otherwise, <c>false</c>.</value>
        public bool CancelSelectionChange { get; set; }
    }

}
