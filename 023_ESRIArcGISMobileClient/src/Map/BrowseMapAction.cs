using System.Windows.Forms;

using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Client;
using ESRI.ArcGIS.Mobile.MapActions;

namespace ESRI.ArcGIS.Mobile.Client.Map
{
    /// <summary>
    /// Represents an action that allows panning and calculating the map extent based on the user's 
    /// current users BrowseLayer selection. This action builds upon the PanMapAction by allowing users to 
    /// pan around high probability locations by swiping and/or clicking left or right.  
    /// Typical behavior of this action is to pan in four directions: up/north, right/east, 
    /// down/south, left/west.
    /// </summary>
    public class BrowseMapAction : PanMapAction
    {
        /// <summary>
        /// Gets the layer that holds the locations to browse.
        /// </summary>
        public BrowseLayer BrowseLayer { get; }

        /// <summary>
        /// Gets the currently selected location.
        /// </summary>
        public ILocation SelectedLocation { get; }

        /// <summary>
        /// Gets or sets whether or not map browse mode is on
        /// </summary>
        public bool Enabled { set { } }

        /// <summary>
        /// Called when a key is pressed when this action is active
        /// </summary>
        /// <param name="e"></param>
        protected override void OnMapKeyDown(KeyEventArgs e) { }

        /// <summary>
        /// Called when a key is released when this action is active
        /// </summary>
        /// <param name="e"></param>
        protected override void OnMapKeyUp(KeyEventArgs e) { }

        /// <summary>
        /// Called when the action is activated or deactivated.
        /// </summary>
        /// <param name="active">True if the action has become active.</param>
        protected override void OnActiveChanged(bool active) { }

        /// <summary>
        /// Refreshes the status of the map browse action.
        /// </summary>
        public void RefreshStatus() { }
        
        /// <summary>
        /// Moves the mapping center location to the next high probability location, if browsing is enabled
        /// </summary>
        public void SelectNextLocation() { }

        /// <summary>
        /// Moves the mapping center location to the previous high probability location, if browsing is enabled
        /// </summary>
        public void SelectPreviousLocation() { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing) { }
    }
}
