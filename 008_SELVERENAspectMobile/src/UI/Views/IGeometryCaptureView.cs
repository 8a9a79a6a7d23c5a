using System;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Gps;
using ESRI.ArcGIS.Mobile.WinForms;
using MVCSharpCF.Core.Views;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// defines the contract that must be fulfilled by the view.
    /// </summary>
    public interface IGeometryCaptureView : IUserNotifiable, IView
    {

        #region Properties and Events
        /// <summary>
        /// gets the currently captured geometry object, or null if not set yet
        /// </summary>
        Geometry CurrentGeometry { get;  }
        /// <summary>
        /// gets the currnetly capture coordinate collection, or null if not yet defined
        /// </summary>
        CoordinateCollection CurrentCoordinateCollection { get; }
        /// <summary>
        /// Raised when the capture form is activated.
        /// </summary>
        event EventHandler Activated;
        #endregion
        #region Methods

        #region "Map's public UI"
        /// <summary>
        /// sets the header text of the view
        /// </summary>
        void SetHeaderText(string text);
        /// <summary>
        /// attaches a map on the view to the controller for the purposes of
        /// changing it via the controller
        /// </summary>
        /// <param name="map">the Map object holder by the view</param>
        void AttachMap(Map map);

        /// <summary>
        /// Detaches the Map object from the controller due to it going
        /// out of scope in the view, or just not being fully initialized yet
        /// in the view.
        /// </summary>
        void DetachMap();

        /// <summary>
        /// Adds a point to the map display which is the new point being captured
        /// </summary>
        void AddPointToSketchLayer(Point newPoint);

        /// <summary>
        /// Adds a geometry to the map display which ise the old geometry
        /// that fed into the geometry capture.  It is modified in sketchy
        /// place, and the new point added at the body instead
        /// </summary>
        /// <param name="oldGeometry">The geometry object to add as an overlay</param>
        void AddGeometryToSketchLayer(Geometry oldGeometry);

        /// <summary>
        /// Sets up the map action used for capturing geometry; ResetMapAction returns the map to
        /// its normal action.
        /// </summary>
        void InitCurrentMapAction();

        void ResetMapAction();

        #endregion

        #region "Form's public UI and state changes"

        /// <summary>
        /// Marshals a delegate onto the view's UI thread, so controller code driven by GPS events
        /// can update controls from another thread.
        /// </summary>
        object Invoke(Delegate method);

        /// <summary>
        /// closes the form
        /// </summary>
        void Close();
        /// <summary>
        /// adds sketch layer to the map in the view
        /// </summary>
        void AddSketchLayer(GeometryType type);

        /// <summary>
        /// removes the sketch layer from the map in the view
        /// </summary>
        void RemoveSketchLayer();


        /// <summary>
        /// Sets the state for the progress indicator (whether it is visible or not)
        /// </summary>
        void SetProgressVisibility(bool visible);
        /// <summary>
        /// sets whether the capture button is enabled or not
        /// </summary>
        /// <param name="enabled">true to enable, false to disable</param>
        void SetCaptureButtonEnabledState(bool enabled);
        /// <summary>
        /// Changes the value of the progress indicator for the snapshot capture tick rate
        /// </summary>
        void UpdateProgressValue(int percentComplete);


        /// <summary>
        /// Updates the GPS connection statistics text
        /// </summary>
        void UpdateConnectionStatistics(double pdop, double satellitesInView, double satellitesConnected);
        /// <summary>
        /// Updates the GPS status based upon the current GPS settings
        /// </summary>
        void SetGpsStatus();
        /// <summary>
        /// sets the capture button's text to the specified string
        /// </summary>
        void SetCaptureButtonText(string text);
        /// <summary>
        /// sets the finish button's enabled state
        /// </summary>
        void SetFinishButtonEnabledState(bool enabled);
        /// <summary>
        /// sets the move point menu's enabled state
        /// </summary>
        void SetMovePointMenuEnabledState(bool enabled);
        /// <summary>
        /// sets the add area menu's enabled state
        /// </summary>
        void SetAddAreaMenuEnabledState(bool enabled);
        /// <summary>
        /// sets the insert point menu's enabled state
        /// </summary>
        void SetInsertPointMenuEnabledState(bool enabled);
        /// <summary>
        /// sets the add point menu's enabled state
        /// </summary>
        void SetAddPointMenuEnabledState(bool enabled);
        /// <summary>
        /// sets the gps menu's enabled state
        /// </summary>
        void SetGpsMenuEnabledState(bool enabled);
        /// <summary>
        /// sets the settings menu's enabled state
        /// </summary>
        void SetSettingsMenuEnabledState(bool enabled);
        /// <summary>
        /// sets the remove point menu's enabled state
        /// </summary>
        void SetRemovePointMenuEnabledState(bool enabled);
        #endregion


        /// <summary>
        /// Passes the GPS connection to the view so it can show connection status for it.
        /// </summary>
        void SetupGpsConnection(GpsConnection gpsConnection);
        #endregion

        /// <summary>
        /// The capture view runs modally; the result set through SetDialogResult is what ShowDialog
        /// returns to its caller.
        /// </summary>
        DialogResult ShowDialog();

        void SetDialogResult(DialogResult result);
    }
}
