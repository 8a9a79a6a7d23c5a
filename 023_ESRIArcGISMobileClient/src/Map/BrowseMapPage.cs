using System.Windows.Forms;

using ESRI.ArcGIS.Mobile.Client;
using ESRI.ArcGIS.Mobile.Client.Controls;
using ESRI.ArcGIS.Mobile.Symbols;

namespace ESRI.ArcGIS.Mobile.Client.Map
{
    /// <summary>
    /// Represents the map page within DataCaptureApplication. This page includes a MapControl, an 
    /// action that allows users to pan and navigate the map, and a few buttons for additional actions.
    /// </summary>
    public class BrowseMapPage : MapPage
    {        
        /// <summary>
        /// Creates a new instance of type BrowseMapPage that allows panning of the map and selecting high probability
        /// locations via the BrowseLayer.
        /// </summary>
        /// <param name="browseLayer">Layer that specifies the high probability locations the user can choose to move to</param>
        public BrowseMapPage(BrowseLayer browseLayer) { }

        /// <summary>
        /// Gets the MapAction that performs the map browsing logic
        /// </summary>
        public BrowseMapAction BrowseMapAction { get; }

        /// <summary>
        /// 
        /// </summary>
        public override void Show() { }

        /// <summary>
        /// 
        /// </summary>
        public override void Hide() { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing) { base.Dispose(disposing); }
    }
}
