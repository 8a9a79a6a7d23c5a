/*
 * Drives a screen that captures a point, line or polygon sketch from averaged GPS readings or from
 * manual entry without GPS. Activate builds a GpsAveragingTool around the shared _averagedPoint,
 * hooks GPS status events and starts a timer that keeps the device awake. ToggleCapture then
 * starts or stops averaging. Each good reading reaches OnGpsAveragingGoodPositionAcquired. Once
 * enough readings are in and the time or distance rule passes, it hands the averaged point to
 * ProcessCoordinate, which adds a vertex and then stops capture or restarts averaging on a worker
 * thread. The Update*State methods recompute the menus and the Finish button from
 * CapturingEnabled, _geoType and the view's current geometry, and Deactivate undoes Activate.
 */
namespace SELVEREN.Aspect.Mobile.UI.Controllers
{
    using System;
    using System.IO;
    using System.Linq;
    using System.Threading;
    using System.Windows.Forms;
    using ESRI.ArcGIS.Mobile.Geometries;
    using ESRI.ArcGIS.Mobile.Gps;
    using ESRI.ArcGIS.Mobile.SpatialReferences;
    using SELVEREN.Aspect.ArcGIS;
    using SELVEREN.Aspect.Mobile.ArcGIS;
    using SELVEREN.Aspect.Mobile.UI.Views;
    using SELVEREN.Aspect.Mobile.Views;
    using SELVEREN.Common.Logging;
    using SELVEREN.Common.Power;
    using MVCSharpCF.Core;
    using Ninject;
    using Timer = System.Threading.Timer;

    public class GeometryCaptureController
        : ControllerBase<IGeometryCaptureView>
    {
        /// <summary>
        /// Passed to every averaging tool built in Activate and read as the captured position after
        /// AcceptCurrentVertex; being readonly, the tools and the readers always share this one
        /// instance.
        /// </summary>
        private readonly Point _averagedPoint = new Point();
        private readonly SerialPortGpsConnection _gpsConnection;
        private readonly MapLayerManager _mapLayerManager;
        private GeometryType _geoType;
        /// <summary>
        /// Null before Activate and after Deactivate or ShowCollectionSettings; StartAveragingTool
        /// rebuilds it through Activate(false) when it is null.
        /// </summary>
        private GpsAveragingTool _gpsAveragingTool;
        private Timer _idleTimerResetTimer;
        /// <summary>
        /// When true, ProcessCoordinate adds the vertex but neither stops nor restarts averaging;
        /// ToggleGpsConnection sets it through SetPointCaptureWithoutGps.
        /// </summary>
        private bool _inAddNewPointWithoutGps;
        /// <summary>
        /// Last vertex kept in Distance style; while it is null, the first reading always passes
        /// ShouldCollectPoint(Point).
        /// </summary>
        private Point _previousPoint;
        /// <summary>
        /// Last vertex time in Time style; it starts at DateTime.MinValue, so the first reading's
        /// interval is huge and passes.
        /// </summary>
        private DateTime _previousTime;

        public GeometryCaptureController(MapLayerManager mapLayerManager)
        {
            if (mapLayerManager == null) throw new ArgumentNullException("mapLayerManager");
            _mapLayerManager = mapLayerManager;
            // The View setter and ToggleGpsConnection resolve the connection again, so all three
            // refer to this one object only if the kernel binding returns a shared instance.
            _gpsConnection = Runner.NinjectKernel.Get<SerialPortGpsConnection>();
        }

        public override IGeometryCaptureView View
        {
            get { return base.View; }
            set
            {
                base.View = value;
                if (base.View == null) return;

                View.Controller = this;
                View.SetupGpsConnection(Runner.NinjectKernel.Get<SerialPortGpsConnection>());
                // The counters show zero until the first GpsChanged event supplies PDOP and
                // satellite counts.
                View.UpdateConnectionStatistics(0, 0, 0);
            }
        }

        public bool CapturingEnabled { get; private set; }

        public void Activate()
        {
            // The public overload also starts capture immediately; StartAveragingTool uses
            // Activate(false) to rebuild the tool without toggling.
            Activate(true);
        }

        public bool CanFinishPolygon()
        {
            if (View.CurrentGeometry == null) return false;
            if (View.CurrentGeometry.Parts.Count < 1) return false;

            bool result = false;

            // Empty parts are skipped, any part with 1 to 3 coordinates fails at once, and the
            // result is true only if some part has 4 or more. For example, parts of 5 and 0 give
            // true, while parts of 5 and 2 give false.
            foreach (CoordinateCollection part in View.CurrentGeometry.Parts)
            {
                switch (part.Count)
                {
                    // an empty collection is not valid
                    case 0:
                        break;

                    // 3 points does not exceed 1 point and 2 duplicate points
                    case 1:
                    case 2:
                    case 3:
                        return false;

                    default:
                        result = true;
                        break;
                }
            }

            return result;
        }

        public void Deactivate()
        {
            // The tool is stopped and unhooked before it is disposed, then nulled so a later
            // StartAveragingTool builds a fresh one.
            if (_gpsAveragingTool != null)
            {
                _gpsAveragingTool.Stop();
                _gpsAveragingTool.GoodPositionAcquired -= OnGpsAveragingGoodPositionAcquired;
                _gpsAveragingTool.Dispose();
                _gpsAveragingTool = null;
            }

            if (_gpsConnection != null)
            {
                _gpsConnection.GpsChanged -= OnGpsChanged;
            }

            if (_idleTimerResetTimer != null)
            {
                _idleTimerResetTimer.Dispose();
                _idleTimerResetTimer = null;
            }

            View.RemoveSketchLayer();
        }

        public void FinishCollection()
        {
            bool closeView = false;

            // Only a geometry that passes validation sets DialogResult.OK and closes the view.
            // Otherwise a message is shown and the view stays open for more mapping, and any other
            // geometry type does nothing.
            if (_geoType == GeometryType.Point)
            {
                if (!PointIsValid())
                {
                    MessageBox.Show(
                        "The point's geometry was unable to be captured. Click map it again after closing this message to try again.");
                }
                else
                {
                    closeView = true;
                    View.SetDialogResult(DialogResult.OK);
                }
            }
            else if (_geoType == GeometryType.Polygon)
            {
                if (!CanFinishPolygon())
                {
                    MessageBox.Show("Map at least three points to complete the part's geometry.");
                }
                else
                {
                    closeView = true;
                    // CanFinishPolygon only skips empty rings, so they are removed here to return
                    // a polygon whose rings all hold coordinates.
                    CleanupPolygon(View.CurrentGeometry as Polygon);
                    View.SetDialogResult(DialogResult.OK);
                }
            }
            else if (_geoType == GeometryType.Polyline)
            {
                if (!CanFinishPolyline())
                {
                    MessageBox.Show("Map at least two points to complete the part's geometry.");
                }
                else
                {
                    closeView = true;
                    View.SetDialogResult(DialogResult.OK);
                }
            }

            if (closeView) View.Close();
        }

        /// <summary>
        /// Runs on each good averaged reading. Points and manual capture wait for
        /// NumberOfPointsToAverage readings; time and distance styles accept after a single one.
        /// </summary>
        public void OnGpsAveragingGoodPositionAcquired(object sender, EventArgs e)
        {
            Preferences preferences = Runner.NinjectKernel.Get<Preferences>();

            // With NumberOfPointsToAverage set to 5, a point or a Manual capture accepts on the
            // 5th good reading. Time and Distance capture of lines or polygons accepts after the
            // first.
            var numberOfPoints = 1;

            if (preferences.GeometryCollectionSettings.Style == GeometryCollectionStyle.Manual ||
                _geoType == GeometryType.Point)
            {
                numberOfPoints = preferences.GeometryCollectionSettings.NumberOfPointsToAverage;
            }

            if (_gpsAveragingTool.GoodPositionsAcquired >= numberOfPoints)
            {
                View.UpdateProgressValue(100);

                // Accepting the vertex comes before any read of _averagedPoint below.
                _gpsAveragingTool.AcceptCurrentVertex();

                // if capture is off after the above finish
                if (!CapturingEnabled) return;

                if (_geoType == GeometryType.Point)
                {
                    ProcessCoordinate(_averagedPoint);
                }
                else
                {
                    switch (preferences.GeometryCollectionSettings.Style)
                    {
                        case GeometryCollectionStyle.Time:
                            DateTime dateTime = DateTime.Now;
                            // A vertex is kept only once Interval seconds have passed since the
                            // last kept one. With Interval 10, a reading 7 seconds after it is
                            // dropped and averaging restarts on a worker thread for fresh
                            // readings.
                            if (ShouldCollectPoint(DateTime.Now))
                            {
                                _previousTime = dateTime;

                                View.UpdateProgressValue(100);
                                ProcessCoordinate(_averagedPoint);
                            }
                            else
                            {
                                ThreadPool.QueueUserWorkItem(StartAveragingToolAsync);
                            }
                            break;
                        case GeometryCollectionStyle.Distance:
                            if (ShouldCollectPoint(_averagedPoint))
                            {
                                // The coordinates are copied because _averagedPoint is the single
                                // shared instance; storing that reference would make every later
                                // distance check compare the point with itself and measure 0.
                                _previousPoint = new Point(_averagedPoint.Coordinate.X, _averagedPoint.Coordinate.Y);
                                View.UpdateProgressValue(100);
                                ProcessCoordinate(_averagedPoint);
                            }
                            else
                            {
                                ThreadPool.QueueUserWorkItem(StartAveragingToolAsync);
                            }
                            break;
                        case GeometryCollectionStyle.Manual:
                            View.UpdateProgressValue(100);
                            ProcessCoordinate(_averagedPoint);
                            break;
                    }
                }
            }
            else
            {
                // The doubles prevent integer division from truncating to 0; for example, 3 of 5
                // readings gives 3.0 / 5.0 * 100 = 60.
                var progressValue =
                    (int)((_gpsAveragingTool.GoodPositionsAcquired * 1.0) /
                    (preferences.GeometryCollectionSettings.NumberOfPointsToAverage*1.0)*100);
                View.UpdateProgressValue(progressValue);
            }
        }

        /// <summary>
        /// Adds a vertex, then either stops capture for a point or manual capture, or restarts
        /// averaging for time or distance capture. Nothing is restarted in no-GPS mode.
        /// </summary>
        public void ProcessCoordinate(Point point)
        {
            // The vertex is added before the menu refreshes so their counts include it.
            View.AddPointToSketchLayer(point);
            UpdateDeletePointMenuState();
            UpdateFinishButtonState();

            if (!_inAddNewPointWithoutGps)
            {
                Preferences preferences = Runner.NinjectKernel.Get<Preferences>();
                if (_geoType == GeometryType.Point || preferences.GeometryCollectionSettings.Style == GeometryCollectionStyle.Manual)
                {
                    // Reached while capture is on, so this turns it off; StopAveragingTool accepts
                    // the vertex, stops the tool and refreshes the menus.
                    ToggleCapture();
                }
                else
                {
                    View.UpdateProgressValue(0);
                    // The restart is queued on the thread pool so this method returns before the
                    // tool starts again; a start failure there is only logged.
                    ThreadPool.QueueUserWorkItem(StartAveragingToolAsync);
                }
            }

            // UpdateEditMenuState finishes by recomputing the delete-point and Finish states,
            // after it has reset the menus.
            UpdateEditMenuState();
        }

        public void ResetMapAction()
        {
            View.ResetMapAction();
        }

        public void SetGeometry(ESRI.ArcGIS.Mobile.Geometries.Geometry geometry)
        {
            // Loads an existing geometry into the sketch and prepares the view's current map
            // action, with progress hidden since nothing is being averaged.
            View.AddGeometryToSketchLayer(geometry);
            View.SetProgressVisibility(false);
            View.InitCurrentMapAction();
        }

        public void SetGeometryType(ESRI.ArcGIS.Mobile.Geometries.GeometryType geometryType)
        {
            // Every validation and menu rule here branches on this type; a type not listed below
            // leaves the header as "Map It - ".
            _geoType = geometryType;
            View.AddSketchLayer(_geoType);

            var text = "Map It - ";
            switch (_geoType)
            {
                case GeometryType.Point:
                    text += "Point";
                    break;

                case GeometryType.Polygon:
                    text += "Polygon";
                    break;

                case GeometryType.Polyline:
                    text += "Line";
                    break;
            }

            View.SetHeaderText(text);
        }

        public void SetPointCaptureWithoutGps(bool enabled)
        {
            _inAddNewPointWithoutGps = enabled;

            // Only enabling no-GPS mode hides the progress bar; disabling it leaves the visibility
            // to Activate and ToggleCapture.
            if (_inAddNewPointWithoutGps)
            {
                View.SetProgressVisibility(false);
            }
        }

        public void ShowCollectionSettings()
        {
            try
            {
                Cursor.Current = Cursors.WaitCursor;

                // The view is the dialog's owner. The wait cursor covers construction only and is
                // cleared before the modal dialog opens; the finally block restores it again if
                // anything throws.
                using (var collectionSettings = new CollectionSettingsForm {Owner = (Form) View})
                {
                    collectionSettings.ViewModel = ViewModels.ViewModelLocator.CollectionSettings;

                    Cursor.Current = Cursors.Default;

                    collectionSettings.ShowDialog();
                }

                // re-initialize the gps averaging tool to catch any chnages to the max pdop
                if (_gpsAveragingTool != null)
                {
                    _gpsAveragingTool.GoodPositionAcquired -= OnGpsAveragingGoodPositionAcquired;
                    _gpsAveragingTool.Dispose();
                    _gpsAveragingTool = null;
                }
            }
            finally
            {
                Cursor.Current = Cursors.Default;
            }
        }

        public void ToggleCapture()
        {
            // The flag flips first, so a failed start can flip it back. For example, going from
            // off to on when the start throws IOException ends with capture still off and the
            // capture buttons unchanged.
            CapturingEnabled = !CapturingEnabled;

            if (CapturingEnabled)
            {
                if (StartAveragingTool())
                {
                    View.SetProgressVisibility(ShouldShowProgressBar());
                    View.UpdateProgressValue(0);
                    View.SetCaptureButtonEnabledState(true);
                    View.SetCaptureButtonText("Stop");
                    View.SetGpsMenuEnabledState(true);
                    View.SetSettingsMenuEnabledState(false);
                }
                else
                {
                    // Failure leaves the view as it was, but the Finish and delete states below
                    // are still recomputed.
                    CapturingEnabled = !CapturingEnabled;
                }
            }
            else
            {
                StopAveragingTool();

                View.SetProgressVisibility(false);
                View.SetCaptureButtonEnabledState(true);
                View.SetGpsMenuEnabledState(true);
                View.SetCaptureButtonText("Capture");
                View.SetSettingsMenuEnabledState(true);
            }

            UpdateFinishButtonState();
            UpdateDeletePointMenuState();
        }

        public void ToggleGpsConnection()
        {
            try
            {
                SerialPortGpsConnection connection = Runner.NinjectKernel.Get<SerialPortGpsConnection>();

                // Closing the connection switches to manual point entry, and opening it switches
                // back. Because the mode is set only after Open or Close succeeds, an exception is
                // shown in a prompt and leaves the mode unchanged.
                if (connection.IsOpen)
                {
                    connection.Close();
                    SetPointCaptureWithoutGps(true);
                }
                else
                {
                    connection.Open();
                    SetPointCaptureWithoutGps(false);
                }
            }
            catch (Exception ex)
            {
                View.ShowOkPrompt(ex.Message, SELVEREN.Aspect.Properties.Resources.ProductName);
            }
        }

        public void UpdateDeletePointMenuState()
        {
            if (CapturingEnabled)
            {
                View.SetRemovePointMenuEnabledState(false);
                return;
            }

            // Lines and polygons allow deletion once the current coordinate collection holds at
            // least one coordinate.
            if (_geoType == GeometryType.Polygon && View.CurrentCoordinateCollection.Count >= 1)
            {
                View.SetRemovePointMenuEnabledState(true);
                return;
            }

            if (_geoType == GeometryType.Polyline && View.CurrentCoordinateCollection.Count >= 1)
            {
                View.SetRemovePointMenuEnabledState(true);
                return;
            }

            // A valid point returns without touching the item, keeping the disabled state
            // UpdateEditMenuState has just set.
            if (_geoType == GeometryType.Point && PointIsValid()) return;

            View.SetRemovePointMenuEnabledState(false);
        }

        public void UpdateEditMenuState()
        {
            // Every edit item starts disabled, and only the branch for the current type enables
            // some of them again.
            View.SetMovePointMenuEnabledState(false);
            View.SetInsertPointMenuEnabledState(false);
            View.SetAddPointMenuEnabledState(false);
            View.SetRemovePointMenuEnabledState(false);
            View.SetAddAreaMenuEnabledState(false);
            if (!CapturingEnabled)
            {
                View.SetSettingsMenuEnabledState(true);
            }

            if (_geoType == GeometryType.Point)
            {
                View.SetRemovePointMenuEnabledState(false);

                if (PointIsValid())
                {
                    View.SetMovePointMenuEnabledState(true);
                }
                else
                {
                    View.SetAddPointMenuEnabledState(true);
                }
            }
            else if (_geoType == GeometryType.Polygon)
            {
                // Adding is always allowed. Inserting needs at least 2 coordinates in the current
                // ring, adding an area also needs CanFinishPolygon, and moving needs at least 1.
                View.SetAddPointMenuEnabledState(true);

                if (PointsInPolygonAreGreaterThan1())
                {
                    View.SetInsertPointMenuEnabledState(true);

                    if (CanFinishPolygon())
                    {
                        View.SetAddAreaMenuEnabledState(true);
                    }
                }

                View.SetMovePointMenuEnabledState(PointsInPolygon());
            }
            else if (_geoType == GeometryType.Polyline)
            {
                View.SetAddPointMenuEnabledState(true);

                if (PointsInLine())
                {
                    View.SetInsertPointMenuEnabledState(true);
                    View.SetMovePointMenuEnabledState(true);
                }
            }

            // The GPS menu is only ever enabled here, never disabled.
            if (_gpsAveragingTool != null)
            {
                View.SetGpsMenuEnabledState(true);
            }

            UpdateDeletePointMenuState();
            UpdateFinishButtonState();
        }

        public void UpdateFinishButtonState()
        {
            if (CapturingEnabled)
            {
                View.SetFinishButtonEnabledState(false);
                return;
            }

            if (_geoType == GeometryType.Point && PointIsValid())
            {
                View.SetFinishButtonEnabledState(true);
            }
            else if (_geoType == GeometryType.Polygon && CanFinishPolygon())
            {
                View.SetFinishButtonEnabledState(true);
            }
            else if (_geoType == GeometryType.Polyline && CanFinishPolyline())
            {
                View.SetFinishButtonEnabledState(true);
            }
            else
            {
                View.SetFinishButtonEnabledState(false);
            }
        }

        public void ZoomToProjectExtent()
        {
            _mapLayerManager.ZoomToProjectExtent();
        }

        private static void CleanupPolygon(Polygon polygon)
        {
            // ToList takes a snapshot so that removing rings does not change Parts while the Where
            // query is still enumerating it.
            var emptyRings = polygon.Parts.Where(ring => ring.Count == 0).ToList();

            foreach (CoordinateCollection emptyRing in emptyRings)
            {
                polygon.Parts.Remove(emptyRing);
            }
        }

        /// <summary>
        /// Runs on a timer thread every 10 seconds to reset the idle timer and turn the backlight
        /// on while capture is active.
        /// </summary>
        private static void OnIdleTimerResetTimerTick(object state)
        {
            PowerManagement.ResetIdleTimer();
            PowerManagement.SetBacklightOn();
        }

        private void Activate(bool toggleCapture)
        {
            View.SetProgressVisibility(ShouldShowProgressBar());
            View.UpdateProgressValue(0);

            // set up the averaging tool and add it's event?
            Preferences preferences = Runner.NinjectKernel.Get<Preferences>();
            // MaxPdop is read when the tool is built, so a later change reaches capture only after
            // the tool is rebuilt.
            var filter = new GpsQualityFilter
                             {MaximumPdop = preferences.GeometryCollectionSettings.MaxPdop};
            _gpsAveragingTool = new GpsAveragingTool(filter, _gpsConnection, _averagedPoint, SpatialReference.Create(102100));
            _gpsAveragingTool.GoodPositionAcquired += OnGpsAveragingGoodPositionAcquired;
            _gpsConnection.GpsChanged += OnGpsChanged;

            // Activation always leaves no-GPS mode, whatever the connection's state.
            SetPointCaptureWithoutGps(false);

            // Any earlier timer is disposed first so only one runs; a due time of 0 fires at once
            // and then every 10000 ms.
            if (_idleTimerResetTimer != null)
            {
                _idleTimerResetTimer.Dispose();
                _idleTimerResetTimer = null;
            }
            _idleTimerResetTimer = new Timer(OnIdleTimerResetTimerTick, null, 0, 10000);

            if (toggleCapture) ToggleCapture();
        }

        private bool CanFinishPolyline()
        {
            if (View.CurrentGeometry == null) return false;
            // Only the current coordinate collection is checked, so 2 coordinates in it are enough
            // even if other parts are empty.
            if (View.CurrentCoordinateCollection.Count < 2) return false;

            return true;
        }

        private void OnGpsChanged(object sender, EventArgs e)
        {
            // The handler can fire after the view is gone; a null view is skipped and a disposed
            // one is ignored.
            if (View == null) return;

            try
            {
                View.UpdateConnectionStatistics(_gpsConnection.PositionDilutionOfPrecision,
                                                _gpsConnection.Satellites.Count,
                                                _gpsConnection.FixSatelliteCount);

                View.SetGpsStatus();
            }
            catch (ObjectDisposedException)
            {
            }
        }

        private bool PointIsValid()
        {
            // The casts assume a point geometry, and every caller checks that _geoType is Point
            // first. A point with NaN coordinates counts as not yet captured.
            return View.CurrentGeometry != null &&
                   ((Point) View.CurrentGeometry).Coordinate != null &&
                   !double.IsNaN(((Point) View.CurrentGeometry).Coordinate.X) &&
                   !double.IsNaN(((Point) View.CurrentGeometry).Coordinate.Y);
        }

        private bool PointsInLine()
        {
            return View.CurrentGeometry != null && View.CurrentCoordinateCollection.Count > 0;
        }

        private bool PointsInPolygon()
        {
            return View.CurrentGeometry != null && View.CurrentCoordinateCollection.Count > 0;
        }

        /// <summary>
        /// Like PointsInLine and PointsInPolygon, this counts only the current coordinate
        /// collection, not all parts.
        /// </summary>
        private bool PointsInPolygonAreGreaterThan1()
        {
            return View.CurrentGeometry != null && View.CurrentCoordinateCollection.Count > 1;
        }

        private bool ShouldCollectPoint(DateTime dateTime)
        {
            TimeSpan timeSpan = dateTime.Subtract(_previousTime);
            Preferences preferences = Runner.NinjectKernel.Get<Preferences>();

            // Interval is read as seconds here and as a distance in ShouldCollectPoint(Point), so
            // one setting serves both styles.
            return timeSpan.TotalSeconds >= preferences.GeometryCollectionSettings.Interval;
        }

        private bool ShouldCollectPoint(Point point)
        {
            if (_previousPoint == null) return true;

            Preferences preferences = Runner.NinjectKernel.Get<Preferences>();

            // Distance is treated as meters and converted when the unit is feet. With Interval 30,
            // points 10 m apart give about 32.8 ft, which is collected.
            if (preferences.MeasureUnit == MeasureUnit.Feet)
            {
                return UnitsConverter.MetersToFeet(_previousPoint.Distance(point)) >=
                       preferences.GeometryCollectionSettings.Interval;
            }

            return _previousPoint.Distance(point) >= preferences.GeometryCollectionSettings.Interval;
        }

        private bool ShouldShowProgressBar()
        {
            Preferences preferences = Runner.NinjectKernel.Get<Preferences>();

            // Time and Distance capture of lines and polygons accepts after a single reading, so a
            // progress bar would have nothing to show.
            return preferences.GeometryCollectionSettings.NumberOfPointsToAverage >= 1 &&
                    (preferences.GeometryCollectionSettings.Style == GeometryCollectionStyle.Manual ||
                     _geoType == GeometryType.Point);
        }

        private bool StartAveragingTool()
        {
            try
            {
                // Only IOException and NotSupportedException are logged and turned into false; any
                // other exception goes to the caller.
                if (_gpsAveragingTool != null)
                {
                    _gpsAveragingTool.Start();
                }
                else
                {
                    Activate(false);

                    if (_gpsAveragingTool != null) _gpsAveragingTool.Start();
                }
            }
            catch (IOException ex)
            {
                ErrorLogger.Error(ex.Message, ex);
                return false;
            }
            catch (NotSupportedException ex)
            {
                ErrorLogger.Error(ex.Message, ex);
                return false;
            }

            return true;
        }

        private void StartAveragingToolAsync(object context)
        {
            // The result is dropped, so a failed asynchronous restart leaves CapturingEnabled
            // true.
            StartAveragingTool();
        }

        private void StopAveragingTool()
        {
            // The vertex in progress is accepted before stopping, and the menus are refreshed once
            // CapturingEnabled is already false.
            _gpsAveragingTool.AcceptCurrentVertex();
            _gpsAveragingTool.Stop();
            UpdateEditMenuState();
        }
    }
}
