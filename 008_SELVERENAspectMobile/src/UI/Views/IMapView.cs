using System.Collections.Generic;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Gps;
using ESRI.ArcGIS.Mobile.WinForms;
using SELVEREN.Aspect.Symbology;
using MVCSharpCF.Core.Views;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// defines the currently used resolution options for the app since it
    /// is nt meant to run all on all form factors <para></para>
    /// QVGA - 240 x 320 <para></para>
    /// VGA - 480 x 640
    /// </summary>
    public enum Resolution
    {
        /// <summary>
        /// The device is either 240 x 320 or 320 x 240.
        /// </summary>
        QVGA,
        /// <summary>
        /// The device is either 480 x 640 or 640 x 480.
        /// </summary>
        VGA
    }

    /// <summary>
    /// Screen orientation derived from the display size: width less than height is portrait,
    /// greater is landscape.
    /// </summary>
    public enum Orientation
    {
        /// <summary>
        /// Portrait mode (width less than height).
        /// </summary>
        Portrait,
        /// <summary>
        /// Landscape mode (width greater than height).
        /// </summary>
        Landscape
    }

    /// <summary>
    /// defines the contract that must be fulfilled by the view.
    /// </summary>
    public interface IMapView : IUserNotifiable, IView
    {
        /// <summary>
        /// Gives the map view the GPS connection it should use for position display.
        /// </summary>
        void SetGpsConnection(GpsConnection gpsConnection);
        
        ///<summary>
        /// Closed the view.
        ///</summary>  
        void Close();

        /// <summary>
        /// A boolean value indicating whether the edit menu is enabled or not, based upon
        /// the number of feautres in the data source currently
        /// </summary>
        void UpdateEditEnabledState(bool enabled);

        /// <summary>
        /// A boolean value indicating whether the nav menu is enabled or not, based upon
        /// the number of feautres in the data source currently 
        /// </summary>
        void UpdateNavigateEnabledState(bool enabled);

        ///<summary>
        /// sets the PartTypeSelectors to be displayed on the main application screen
        ///</summary>  
        ///<param name="partTypeSelectorItems">partTypeSelectorItems</param>
        ///<param name="iconPack">IconPackReader being used for these parts</param>
        void LoadPartTypeSelectorItems(IList<PartTypeSelectorItem> partTypeSelectorItems, IconPackReader iconPack);

        ///<param name="partTypeIndex">partTypeIndex</param>
        void SetActivePartTypeIndex(int partTypeIndex);

        ///<param name="extent">extent</param>
        void SetMapExtent(Envelope extent);

        ///<param name="screenPoint">point on the display where the menu should be shown</param>
        ///<param name="contextMenu">menu to show</param>
        void ShowContextMenu(ContextMenu contextMenu, System.Drawing.Point screenPoint);
       
        /// <summary>
        /// lets the view know the map scroll has changed so it can update the selection properly
        /// </summary>
        /// <param name="distanceBetweenSelectedPartAndCurrentPosition">distance in ground units between the current position and the selected part</param>
        void PointCollected(double distanceBetweenSelectedPartAndCurrentPosition);

        /// <summary>
        /// gets the current target resolution being used in the app, depending on the form factor the app
        /// runs on.  Can be <see cref="Resolution.QVGA"/> or <see cref="Resolution.VGA"/>
        /// </summary>
        Resolution Resolution { get; }
    }
}
