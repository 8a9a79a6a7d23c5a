/*
 * Runs the map form where a user sketches a point, polyline or polygon, either from points a
 * controller pushes in (GPS or taps) or by using vertex sketch tools on the map. A controller
 * first attaches a map, which resets the part lists, and then adds a sketch layer for one geometry
 * type. After that it feeds points or a whole geometry into the form. The form keeps the vertices
 * as a list of coordinate collections, one per part, and the last collection is the part being
 * extended. After each change it rebuilds the sketch geometry from that list, and before a tool
 * change or finish it reads the list back from the sketch so that edits made on the map are kept.
 * Most setters route their UI change through Invoke, so callers on other threads can use them. GPS
 * open and close events refresh a status icon and the toggle menu text.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Media;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Gps;
using ESRI.ArcGIS.Mobile.WinForms;
using Resco.Controls.CommonControls;
using Resco.Controls.ProgressBar;
using SELVEREN.Aspect.Mobile.ArcGIS;
using SELVEREN.Aspect.Mobile.UI.Controllers;
using SELVEREN.Common.Logging;
using Point = ESRI.ArcGIS.Mobile.Geometries.Point;
using Map = ESRI.ArcGIS.Mobile.WinForms.Map;

namespace SELVEREN.Aspect.Mobile.UI.Views
{

    /// <summary>
    /// Several handlers cast the inherited Controller straight to GeometryCaptureController, so
    /// those menu actions need that controller type to be set.
    /// </summary>
    public class GeometryCaptureForm : MasterForm, IGeometryCaptureView
    {
        /// <summary>
        /// Cap checked before each vertex is added to the current part, and the count shown with an
        /// asterisk once it is exceeded.
        /// </summary>
        private const int VerticesLimit = 200;
        public bool InAddNewPointWithoutGps;
        /// <summary>
        /// Parts in order, one collection per part; the last entry is normally the same instance as
        /// _geometryCoordinateCollection. InitLists and UpdateCurrentPolyGeometryFromSketchLayer
        /// replace the whole list, so do not keep a reference to it across those calls.
        /// </summary>
        public List<CoordinateCollection> ListOfCoordinateCollections;
        /// <summary>
        /// Part that receives new vertices. It stays null until InitLists runs from AttachMap, so a
        /// map must be attached before AddSketchLayer or any point is added.
        /// </summary>
        private CoordinateCollection _geometryCoordinateCollection;
        /// <summary>
        /// Kept so its Opened and Closed handlers can be detached when another connection is set up
        /// or the form is disposed.
        /// </summary>
        private GpsConnection _gpsConnection;
        private Resco.Controls.ProgressBar.ProgressBar progressBar;
        private Map _map;
        private SketchGraphicLayer _sketchLayer;
        /// <summary>
        /// Source of every map action set in this form. The selected toolbar item and the checked
        /// menu entry are worked out from the runtime type of the action it returns.
        /// </summary>
        private readonly MapActionProvider _mapActionProvider;
        /// <summary>
        /// Written by SetGpsStatus and read by LoadGpsIcon to choose the indicator bitmap.
        /// </summary>
        private GpsConnectionStatus _gpsConnectionStatus;
        private MainMenu mainMenu1;
        private Resco.Controls.CommonControls.ToolbarControl toolbarControlPartPointCapture;
        private MenuItem mnuFinish;
        private MenuItem menuItemPointCapture;
        private MenuItem mnuDeletePoint;
        /// <summary>
        /// These four hold the last indicator bitmap loaded for each state and are reassigned each
        /// time LoadGpsIcon picks that state.
        /// </summary>
        private Bitmap _gpsNoConnectionBitMap;
        private Bitmap _gpsConnectionNoFixBitMap;
        private Bitmap _gps2DFixBitMap;
        private Bitmap _gps3DFixBitMap;
        private IContainer components;
        private Resco.Controls.CommonControls.ToolbarItem panButton;
        private Resco.Controls.CommonControls.ToolbarControl mapToolbarControl;
        private Resco.Controls.CommonControls.ToolbarItem zoomInButton;
        private Resco.Controls.CommonControls.ToolbarItem zoomOutButton;
        private Resco.Controls.CommonControls.ToolbarItem zoomExtentButton;
        private Resco.Controls.CommonControls.ToolbarItem Spacer;
        private Resco.Controls.CommonControls.ToolbarItem HeaderText;
        private MenuItem mnuCancel;
        private Panel connectionStatsPanel;
        private Label lblSv;
        private Label lblPdop;
        private Panel mapPanel;
        private Timer shutdownTimer;
        private Resco.Controls.CommonControls.ToolbarItem captureButton;
        private MenuItem mnuMovePoint;
        private MenuItem mnuInsertPoint;
        private MenuItem toggleGps;
        private MenuItem mnuAddArea;
        private MenuItem mnuAddPoint;
        private MenuItem mnuCollectionSettings;
        private MenuItem menuItem1;
        private MenuItem menuItem2;
        private MenuItem menuItem3;
        private PictureBox pbGpsStatus;
        private Label lblPts;
        /// <summary>
        /// Only builds the controls and registers them for disposal. The map, the part lists and
        /// the sketch layer come later through AttachMap and AddSketchLayer.
        /// </summary>
        public GeometryCaptureForm()
        {
            InitializeComponent();
            // Registers the instances that InitializeComponent just created, so it has to run
            // after it.
            Componentize();
            _mapActionProvider = new MapActionProvider();      
            lblPts.Text = "0";
        }
        #region IGeometryCaptureView implementations

        public CoordinateCollection CurrentCoordinateCollection
        {
            get{ return _geometryCoordinateCollection;}
        }

        public Geometry CurrentGeometry
        {
            // Needs AddSketchLayer to have run first, because _sketchLayer is null until then.
            get{ return _sketchLayer.Geometry ;}
        }

       
        public void SetHeaderText(string text)
        {
            // Invoke blocks the caller until the UI thread has set the text.
            Invoke(new Action(() => HeaderText.Text = text));
        }
        /// <summary>
        /// Hosts the map in mapPanel and listens for MouseUp so taps with sketch tools are handled.
        /// It also syncs the toolbar with the current action. Because InitLists runs at the end,
        /// attaching a map discards any vertices still held in the part lists.
        /// </summary>
        public void AttachMap(Map map)
        {
            if (map == null)
            {   
                throw new ArgumentNullException("map");
            }
      
            _map = map;
            _map.MouseUp += OnMapMouseUp;
            mapPanel.Controls.Add(map);
            if (_map.MapAction == null)
            {
                // A map that arrives without an action starts in pan mode, which
                // ResetSelectedMapControlItem then shows as toolbar index 1.
                _map.MapAction = _mapActionProvider.GetMapAction<PanMapAction>();
            }
            ResetSelectedMapControlItem();
            InitLists();
        }

        public void DetachMap()
        {
            if (_map != null)
            {
                _map.MouseUp -= OnMapMouseUp;
                // The MouseUp handler is removed either way, but the map field is cleared only if
                // the panel really holds this map.
                if (mapPanel.Controls.Contains(_map))
                {
                    mapPanel.Controls.Remove(_map);
                    _map.Parent = null;
                    _map = null;
                }
            }
            ResetSelectedMapControlItem();
        }

        /// <summary>
        /// One sketch layer is reused for the life of the form and added to the map only once. Each
        /// call replaces its geometry with an empty one of the requested type. It uses _map and the
        /// lists from InitLists, so AttachMap must come first. An unsupported type throws after the
        /// layer is already on the map.
        /// </summary>
        public void AddSketchLayer(GeometryType type)
        {
            if (_sketchLayer == null)
            {
                _sketchLayer = new SketchGraphicLayer { LayerName = "New Geometry Sketch Layer"};
            }

            if (!_map.MapGraphicLayers.Contains(_sketchLayer))
            {
                _map.MapGraphicLayers.Add(_sketchLayer);
            }

            switch (type)
            {
                case GeometryType.Polyline:
                    _sketchLayer.Geometry = new Polyline();
                    break;
                case GeometryType.Polygon:
                    _sketchLayer.Geometry = new Polygon();
                    break;
                case GeometryType.Point:
                    _sketchLayer.Geometry = new Point();
                    break;
                default:
                    throw new InvalidOperationException("The specified geometry type is not supported.");
            }
                // Empties the current part and the part list so vertices from a previous sketch
                // are not reloaded into the new geometry.
                _geometryCoordinateCollection.Clear();
                ListOfCoordinateCollections.Clear();
                // The emptied current part goes back in as the only part, so the next vertex lands
                // in it.
                ListOfCoordinateCollections.Add(_geometryCoordinateCollection);
        }

        /// <summary>
        /// Takes the layer off the map but keeps the object, so a later AddSketchLayer adds the
        /// same instance back.
        /// </summary>
        public void RemoveSketchLayer()
        {
            if (_sketchLayer != null)
            {
                _map.MapGraphicLayers.Remove(_sketchLayer);
            }
        }

        public void SetProgressVisibility(bool visible)
        {
            // BringToFront keeps the bar on top of the other controls in mapPanel, including the
            // hosted map.
            Invoke(new Action(() => progressBar.Visible = visible));
            if (visible)
            {
                Invoke(new Action(progressBar.BringToFront));
            }
        }

        /// <summary>
        /// Moves the Opened and Closed handlers from any previous connection to the new one, so an
        /// old connection no longer updates this form. The menu text and status icon then reflect
        /// the new connection's current state.
        /// </summary>
        public void SetupGpsConnection(GpsConnection gpsConnection)
        {
            if (gpsConnection == null)
            {
                throw new ArgumentNullException("gpsConnection");
            }

            if (_gpsConnection != null)
            {
                _gpsConnection.GpsClosed -= OnGpsConnectionClosed;
                _gpsConnection.GpsOpened -= OnGpsConnectionOpened;
            }

            _gpsConnection = gpsConnection;
            _gpsConnection.GpsOpened += OnGpsConnectionOpened;
            _gpsConnection.GpsClosed += OnGpsConnectionClosed;
            // Only the initial label is chosen here; the Opened and Closed handlers keep it in
            // step afterwards.
            Invoke(!gpsConnection.IsOpen ? new Action(()=>toggleGps.Text = "Enable GPS") : new Action(()=>toggleGps.Text = "Disable GPS"));
            SetGpsStatus();
        }

        public void SetSettingsMenuEnabledState(bool enabled)
        {
            // The settings entry and the GPS toggle are always enabled or disabled together.
            Invoke(new Action(() => mnuCollectionSettings.Enabled = enabled));
            Invoke(new Action(() => toggleGps.Enabled = enabled));
        }

        public void ResetMapAction()
        {
            // Goes back to pan mode. The toolbar is re-synced afterwards so pan shows as the
            // selected item.
            Invoke(new Action(() => _map.MapAction = _mapActionProvider.GetMapAction<PanMapAction>()));
            Invoke(new Action(ResetSelectedMapControlItem));
        }

        public void SetCaptureButtonEnabledState(bool enabled)
        {
            Invoke(new Action(() => captureButton.Enabled = enabled));
        }

        public void UpdateProgressValue(int percentComplete)
        {
            // The percentage is passed to the progress bar unchanged, with no range check here.
            Invoke(new Action(() => progressBar.Value = percentComplete));
        }

        public void UpdateConnectionStatistics(double pdop, double satellitesInView, double satellitesConnected)
        {

            // Doubles are concatenated using the current culture, so the decimal separator follows
            // the device settings.
            var pdopString = "PDOP: " + pdop;

            // Connected satellites come first. For example, 5 connected out of 7 in view gives
            // "SV: 5/7".
            var satellitesString = "SV: " + satellitesConnected + "/" + satellitesInView;

            Invoke(new Action(() => lblPdop.Text = pdopString));

            Invoke(new Action(() => lblSv.Text = satellitesString));
        }


        public void UpdatePointsCollected(int pointsCollected)
        {
            var ptsCollected = string.Empty;
            // For example, 150 shows "150" and 201 shows "201 *", marking that the vertex cap has
            // been passed.
            if (pointsCollected > VerticesLimit)
            {
                ptsCollected = pointsCollected + " *"; 
            }
            else
            {
                ptsCollected = pointsCollected.ToString(CultureInfo.InvariantCulture);
            }
            Invoke(new Action(() => lblPts.Text = ptsCollected));
        }

        /// <summary>
        /// Converts the connection's fix into one of four icon states. A missing or closed
        /// connection gives no connection. Invalid gives no fix. GpsFix, DGpsFix and PpsFix give
        /// 2D, and any other fix value gives no connection.
        /// </summary>
        public void SetGpsStatus()
        {
            if (_gpsConnection != null && _gpsConnection.IsOpen)
            {
                GpsFixStatus fixStatus = _gpsConnection.FixStatus;

                switch (fixStatus)
                {
                    case GpsFixStatus.Invalid:
                        _gpsConnectionStatus = GpsConnectionStatus.GpsConnectionNoFix;
                        break;
                    case GpsFixStatus.GpsFix:
                    case GpsFixStatus.DGpsFix:
                    case GpsFixStatus.PpsFix:
                        _gpsConnectionStatus = GpsConnectionStatus.Gps2DFix;
                        break;
                    default:
                        _gpsConnectionStatus = GpsConnectionStatus.GpsNoConnection;
                        break;
                }
                // Applied after the switch, so any open connection reporting four or more fix
                // satellites shows 3D whatever its fix status. For example, Invalid with 4
                // satellites shows the 3D icon.
                if (_gpsConnection.FixSatelliteCount >= 4)
                    _gpsConnectionStatus = GpsConnectionStatus.Gps3DFix;
               
            }
            else
            {
                _gpsConnectionStatus = GpsConnectionStatus.GpsNoConnection;
            }

            LoadGpsIcon();
        }

        /// <summary>
        /// Each branch first sets the indicator source's Resolution to this form's Resolution, so
        /// the bitmap it reads matches the display. Unknown states fall back to the no-connection
        /// image. The picture box is then set through Invoke.
        /// </summary>
        private void LoadGpsIcon()
        {
            Bitmap bitMap;
            
            switch(_gpsConnectionStatus)
            {
                case GpsConnectionStatus.GpsNoConnection:
                    GpsBitmapIndicators.Resolution = Resolution;
                    _gpsNoConnectionBitMap = GpsBitmapIndicators.NoConnection;
                    bitMap = _gpsNoConnectionBitMap;
                    break;
                case GpsConnectionStatus.GpsConnectionNoFix:
                    GpsBitmapIndicators.Resolution = Resolution;
                    _gpsConnectionNoFixBitMap = GpsBitmapIndicators.NoFix;
                    bitMap = _gpsConnectionNoFixBitMap;
                    break;
                case GpsConnectionStatus.Gps2DFix:
                    GpsBitmapIndicators.Resolution = Resolution;
                    _gps2DFixBitMap = GpsBitmapIndicators.TwoDimensionalFix;
                    bitMap = _gps2DFixBitMap;
                    break;
                case GpsConnectionStatus.Gps3DFix:
                    GpsBitmapIndicators.Resolution = Resolution;
                    _gps3DFixBitMap = GpsBitmapIndicators.ThreeDimensionalFix;
                    bitMap = _gps3DFixBitMap;
                    break;
                default:
                    GpsBitmapIndicators.Resolution = Resolution;
                    _gpsNoConnectionBitMap = GpsBitmapIndicators.NoConnection;
                    bitMap = _gpsNoConnectionBitMap;
                    break;
            }
            Invoke(new Action(() => pbGpsStatus.Image = bitMap));
        }

        public void SetCaptureButtonText(string text)
        {
            Invoke(new Action(() => captureButton.Text = text));
        }

        public void SetMovePointMenuEnabledState(bool enabled)
        {
            Invoke(new Action(() => mnuMovePoint.Enabled = enabled));
        }

        public void SetAddAreaMenuEnabledState(bool enabled)
        {
            Invoke(new Action(() => mnuAddArea.Enabled = enabled));
        }

        public void SetInsertPointMenuEnabledState(bool enabled)
        {
            Invoke(new Action(() => mnuInsertPoint.Enabled = enabled));
        }

        public void SetAddPointMenuEnabledState(bool enabled)
        {
            Invoke(new Action(() => mnuAddPoint.Enabled = enabled));
        }

        public void SetGpsMenuEnabledState(bool enabled)
        {
            Invoke(new Action(() => toggleGps.Enabled = enabled));
        }

        public void SetFinishButtonEnabledState(bool enabled)
        {
            Invoke(new Action(() => mnuFinish.Enabled = enabled));
        }

        public void SetRemovePointMenuEnabledState(bool enabled)
        {
            Invoke(new Action(() => mnuDeletePoint.Enabled = enabled));
        }

        /// <summary>
        /// Unlike most setters here, this one sets the property directly rather than through
        /// Invoke.
        /// </summary>
        public void SetDialogResult(DialogResult result)
        {
            DialogResult = result;
        }
        /// <summary>
        /// The explicit interface members below forward to the Form's own Close, Activated, Invoke
        /// and ShowDialog, so the controller can reach them through IGeometryCaptureView.
        /// </summary>
        void IGeometryCaptureView.Close()
        {
            base.Close();
        }
        event EventHandler IGeometryCaptureView.Activated
        {
            add
            {
                Activated += value;
                
            }
            remove
            {
                Activated -= value;
            }
        }

        object IGeometryCaptureView.Invoke(Delegate method)
        {
            return base.Invoke(method);
        }

        DialogResult IGeometryCaptureView.ShowDialog()
        {
            return base.ShowDialog();
        }

        /// <summary>
        /// Loads an existing geometry for editing. A point replaces the sketch with a new Point at
        /// the same coordinate. For polylines and polygons, it rebuilds the part list by copying
        /// every vertex, one collection per part, and then rebuilds the sketch from that list. For
        /// example, a polygon with parts of 4 and 3 vertices yields two listed collections, and the
        /// current one holds the 3. The sketch must already exist via AddSketchLayer.
        /// </summary>
        public void AddGeometryToSketchLayer(Geometry editableGeometry)
        {
            var geometry = _sketchLayer.Geometry;

            if (geometry != null && geometry.GeometryType != GeometryType.Point)
            {
                // Empties the sketch's existing parts before the list that feeds it is rebuilt.
                geometry.Parts.Clear();
                geometry.Parts.Remove(_geometryCoordinateCollection);
            }

            if (editableGeometry.GeometryType == GeometryType.Point)
            {
                _sketchLayer.Geometry = new Point(((Point) editableGeometry).Coordinate);
            }
            else
            {
                // The first part is written into the existing current collection after it is
                // cleared, instead of into a new one.
                _geometryCoordinateCollection.Clear();
                ListOfCoordinateCollections.Clear();

                var partCount = editableGeometry.Parts.Count;
                for (var i = 0; i < partCount; i++)
                {
                    foreach (var x in editableGeometry.Parts[i])
                    {
                        // Only X and Y go into the fresh Coordinate; any other value on the source
                        // vertex is not carried over.
                        var cordsToCopy = new Coordinate(x.X, x.Y);
                        _geometryCoordinateCollection.Add(cordsToCopy);
                    }
                    ListOfCoordinateCollections.Add(_geometryCoordinateCollection);
                    // A new collection starts only between parts, so after the loop the current
                    // collection is the last part. With zero parts, the list stays empty and the
                    // cleared current collection is not listed.
                    if (i + 1 != partCount)
                    {
                        _geometryCoordinateCollection = new CoordinateCollection();
                    }
                }

                // Rebuilds directly when already on the UI thread, and otherwise marshals the
                // rebuild through Invoke.
                if (InvokeRequired)
                {
                    Invoke(new Action(ReloadSketchLayerFromListCoordinateCollection));
                }
                else
                {
                    ReloadSketchLayerFromListCoordinateCollection();
                }
            }
        }

        /// <summary>
        /// Drops the map action so taps no longer drive any tool. Cancel calls it before closing,
        /// and a missing map is ignored.
        /// </summary>
        public void InitCurrentMapAction()
        {
            if (_map != null)
            {
                if (_map.MapAction != null)
                {
                    _map.MapAction = null;
                }
            }
        }
 
        /// <summary>
        /// Adds one point. If no geometry exists yet, the call returns at once. A point geometry is
        /// simply replaced. For a line or polygon, the X and Y go into the current part and the
        /// sketch is rebuilt. Exceptions are logged and not rethrown, and the map is redrawn
        /// afterwards.
        /// </summary>
        public void AddPointToSketchLayer(Point newPoint)
        {
            var geometry = _sketchLayer.Geometry;

            if (geometry == null)
            {
                return;
            }

            try
            {
                if (geometry.GeometryType == GeometryType.Point)
                {
                    _sketchLayer.Geometry = new Point(newPoint.Coordinate);
                }
                else
                {
                    // The label shows the count before this point is added.
                    UpdatePointsCollected(_geometryCoordinateCollection.Count);
                    // With 200 vertices the label shows "200" and a 201st is added. On the next
                    // call the count is 201, so the label shows "201 *", the device beeps and
                    // nothing is added.
                    if (_geometryCoordinateCollection.Count > VerticesLimit)
                    {
                        Invoke(new Action(()=>SystemSounds.Beep.Play()));
                    }
                    else
                    {
                        var cordsToCopy = new Coordinate(newPoint.Coordinate.X, newPoint.Coordinate.Y);
                        _geometryCoordinateCollection.Add(cordsToCopy);

                        if (InvokeRequired)
                            Invoke(new Action(ReloadSketchLayerFromListCoordinateCollection));
                        else
                            ReloadSketchLayerFromListCoordinateCollection();
                    }
                }
            }
            catch (Exception exception)
            {
                ErrorLogger.Error(exception.Message, exception);
            }
            if (_map != null)
            {
                Invoke(new Action(_map.Invalidate));
            }
        }

        #endregion
        
        /// <summary>
        /// Starts over with one empty current part listed as the only part. The old collections are
        /// emptied before being replaced, so anything still holding them sees no vertices.
        /// </summary>
        public void InitLists()
        {
            if (_geometryCoordinateCollection != null)
            {
                _geometryCoordinateCollection.Clear();
            }
            if (ListOfCoordinateCollections != null)
            {
                ListOfCoordinateCollections.Clear();
            }
            
            _geometryCoordinateCollection = new CoordinateCollection();
            ListOfCoordinateCollections = new List<CoordinateCollection> { _geometryCoordinateCollection };
        }

        /// <summary>
        /// Runs after each tap. Pan and zoom actions are ignored here. Any vertex sketch tool
        /// triggers a redraw. The add tool also sends the tapped position to the controller. After
        /// any vertex tool, the list is read back from the sketch and the controller refreshes the
        /// finish and edit menus.
        /// </summary>
        void OnMapMouseUp(object sender, MapMouseEventArgs e)
        {
            if (_map.MapAction == null)
            {
                return;
            }
            var geometryCaptureController = (Controller as GeometryCaptureController);
            var type = _map.MapAction.GetType();

            if (_map != null)
            {

                if (type == typeof(AddVertexSketchTool) ||
                    type == typeof(MoveVertexSketchTool) ||
                    type == typeof(DeleteVertexSketchToolEx) ||
                    type == typeof(InsertVertexSketchTool))
                {
                    _map.Invalidate();

                    if (type == typeof(AddVertexSketchTool) && geometryCaptureController != null)
                    {
                        // ToMap turns the tap's screen position into map coordinates for the
                        // controller.
                        var mapXy = _map.ToMap(e.X, e.Y);
                        geometryCaptureController.ProcessCoordinate(new Point(mapXy.X, mapXy.Y));      
                    }

                    if (geometryCaptureController != null)
                    {
                        // The list is read back before the controller updates its menus, so its
                        // checks see the edit the tool just made.
                        UpdateCurrentPolyGeometryFromSketchLayer();
                        geometryCaptureController.UpdateFinishButtonState();
                        geometryCaptureController.UpdateEditMenuState();
                    }
                }

            }
        }

        void OnGpsConnectionClosed(object sender, EventArgs e)
        {
            // The text change goes through Invoke, so this works whichever thread raises the
            // event; the icon is refreshed as well.
            Invoke(new Action(()=>toggleGps.Text = "Enable GPS"));
            SetGpsStatus();
        }

        void OnGpsConnectionOpened(object sender, EventArgs e)
        {
            Invoke(new Action(()=>toggleGps.Text = "Disable GPS"));
            SetGpsStatus();
        }

        /// <summary>
        /// Empties the sketch's parts and appends each listed collection in order, advancing
        /// CurrentPartIndex once per appended part. It needs a sketch geometry, so AddSketchLayer
        /// must have run.
        /// </summary>
        public void ReloadSketchLayerFromListCoordinateCollection()
        {
            Geometry geometryToUse = _sketchLayer.Geometry;
            geometryToUse.Parts.Clear();
            geometryToUse.Parts.Remove(_geometryCoordinateCollection);

            foreach (var coordinateCollection in ListOfCoordinateCollections)
            {
                geometryToUse.Parts.Add((coordinateCollection));
                geometryToUse.CurrentPartIndex++;
            }
        }

        /// <summary>
        /// The sketch holds copies of the listed parts (a geometry copies the parts it is given),
        /// and the vertex tools edit the sketch: the list takes the sketch's parts back, so the
        /// vertices added next keep those edits. The last part stays the current one.
        /// </summary>
        public void UpdateCurrentPolyGeometryFromSketchLayer()
        {
            var geometry = _sketchLayer != null ? _sketchLayer.Geometry : null;
            if (geometry == null || geometry.GeometryType == GeometryType.Point)
            {
                return;
            }

            // A new collection is built from each sketch part.
            ListOfCoordinateCollections = geometry.Parts.Select(part => new CoordinateCollection(part)).ToList();
            // A sketch with no parts still leaves one empty collection, so there is always a
            // current part to receive vertices.
            if (ListOfCoordinateCollections.Count == 0)
            {
                ListOfCoordinateCollections.Add(new CoordinateCollection());
            }
            _geometryCoordinateCollection = ListOfCoordinateCollections[ListOfCoordinateCollections.Count - 1];
        }

        #region event handling

        /// <summary>
        /// Toolbar index 0 is the capture button: it clears the map action, syncs the list and asks
        /// the controller to toggle capture. Indices 1 to 3 set pan, zoom in and zoom out, and
        /// index 4 zooms to the project extent without changing the action. Any other index clears
        /// the action.
        /// </summary>
        void OnMapToolbarItemClicked(object sender, EventArgs e) 
        {
            switch (mapToolbarControl.SelectedIndex)
            {
                case 0:
                    _map.MapAction = null;
                    UpdateCurrentPolyGeometryFromSketchLayer();
                    ((GeometryCaptureController)Controller).ToggleCapture();
                    break;
                case 1:
                    _map.MapAction = _mapActionProvider.GetMapAction<PanMapAction>();
                    break;
                case 2:
                    _map.MapAction = _mapActionProvider.GetMapAction<ZoomInMapAction>();
                    break;
                case 3:
                    _map.MapAction = _mapActionProvider.GetMapAction<ZoomOutMapAction>();
                    break;
                case 4:
                    ZoomMapToExtent();
                    break;
                default:
                    _map.MapAction = null;
                    break;
            }

            // The selection is worked out again from the action, so the toolbar shows the active
            // mode rather than the tapped button. For example, after capture no item stays
            // selected unless the controller set an action.
            ResetSelectedMapControlItem();
        }

        /// <summary>
        /// Clears the edit-tool check marks and the toolbar selection, then marks the one item that
        /// matches the current action. Pan, zoom in and zoom out select toolbar indices 1 to 3, and
        /// the sketch tools check their menu entry. Indices 0 and 4 are never reselected here.
        /// </summary>
        void ResetSelectedMapControlItem()
        {
            DisableEditToolCheckMark();
            mapToolbarControl.SelectedIndex = -1;
            if (_map == null || _map.MapAction == null)
            {
                return;
            }

            Type type = _map.MapAction.GetType();
            if (type == typeof(PanMapAction))
            {
                mapToolbarControl.SelectedIndex = 1;
            }
            else if (type == typeof(ZoomInMapAction))
            {
                mapToolbarControl.SelectedIndex = 2;
            }
            else if (type == typeof(ZoomOutMapAction))
            {
                mapToolbarControl.SelectedIndex = 3;
            }
            else if (type == typeof(AddVertexSketchTool))
            {
                mnuAddPoint.Checked = true;
            }
            else if (type == typeof(MoveVertexSketchTool))
            {
                mnuMovePoint.Checked = true;
            }
            else if (type == typeof(InsertVertexSketchTool))
            {
                mnuInsertPoint.Checked = true;
            }
            else if (type == typeof(DeleteVertexSketchToolEx))
            {
                mnuDeletePoint.Checked = true;
            }
        }

        private void DisableEditToolCheckMark()
        {
            mnuAddPoint.Checked = false;
            mnuInsertPoint.Checked = false;
            mnuDeletePoint.Checked = false;
            mnuMovePoint.Checked = false;
        }

        /// <summary>
        /// Zooming is left to the controller; without a GeometryCaptureController nothing happens.
        /// </summary>
        private void ZoomMapToExtent()
        {
            var geometryCaptureController = Controller as GeometryCaptureController;
            if (geometryCaptureController != null)
            {
                geometryCaptureController.ZoomToProjectExtent();
            }
        }

        /// <summary>
        /// The sketch is read back first, so the controller finishes with any edits made on the
        /// map.
        /// </summary>
        void OnDoneMenuItemClicked( object sender, EventArgs e)
        {
            UpdateCurrentPolyGeometryFromSketchLayer();
            ((GeometryCaptureController)Controller).FinishCollection();
        }

        /// <summary>
        /// Stops capture if it is running, drops the map action, then closes with a Cancel result.
        /// </summary>
        void OnCancelMenuItemClicked(object sender, EventArgs e)
        {
            if (((GeometryCaptureController)Controller).CapturingEnabled)
            {
                ((GeometryCaptureController)Controller).ToggleCapture();
            }

            InitCurrentMapAction();
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void OnDeletePointMenuItemClicked(object sender, EventArgs e)
        {
            // Each tool choice also reads the parts back from the sketch, so edits made with the
            // previous tool stay in the list, then updates the check marks.
            _map.MapAction = _mapActionProvider.GetMapAction<DeleteVertexSketchToolEx>();
            UpdateCurrentPolyGeometryFromSketchLayer();

            ResetSelectedMapControlItem();
        }

        private void OnMovePointClick(object sender, EventArgs e)
        {
            _map.MapAction = _mapActionProvider.GetMapAction<MoveVertexSketchTool>();
            UpdateCurrentPolyGeometryFromSketchLayer();

            ResetSelectedMapControlItem();
        }

        private void OnInsertPointClick(object sender, EventArgs e)
        {
            _map.MapAction = _mapActionProvider.GetMapAction<InsertVertexSketchTool>();
            UpdateCurrentPolyGeometryFromSketchLayer();

            ResetSelectedMapControlItem();
        }

        /// <summary>
        /// Leaves tap-capture mode before toggling GPS, and shows "PDOP: 0" and "SV: 0/0" until new
        /// statistics are reported.
        /// </summary>
        private void OnGpsToggleClick(object sender, EventArgs e)
        {
            var geometryCaptureController = Controller as GeometryCaptureController;
            if (geometryCaptureController != null)
            {
                geometryCaptureController.SetPointCaptureWithoutGps(false);
                geometryCaptureController.ToggleGpsConnection();
                UpdateConnectionStatistics(0, 0, 0);
            }
        }

        /// <summary>
        /// Starts a new, empty part in a polygon. It is refused for other geometry types, and
        /// refused while the controller's CanFinishPolygon rejects the current part. The new
        /// collection goes onto both the sketch and the list and becomes the current part.
        /// </summary>
        private void OnAddAreaClick(object sender, EventArgs e)
        {
            UpdateCurrentPolyGeometryFromSketchLayer();

            var geometry = _sketchLayer.Geometry;
            if (geometry == null || geometry.GeometryType != GeometryType.Polygon)
            {
                MessageBox.Show("Use only with polygons");
                return;
            }

            if (_geometryCoordinateCollection != null && !((GeometryCaptureController)Controller).CanFinishPolygon())
            {
                MessageBox.Show("Map at least three points to complete the part's geometry.");
                return;
            }

            // Keep track of the part index
            var index = geometry.CurrentPartIndex;

            // A sketch with no part reports -1. Both -1 and 0 end up as 1 after the increment
            // below.
            if (index == -1) // no parts yet
            {
                index = 0;
            }

            // Add new coordinate collection with new part to the geometry
            _geometryCoordinateCollection = new CoordinateCollection();
            geometry.Parts.Add(_geometryCoordinateCollection); // don't forget to add CoordinatesCollection to CoordinateCollections
            // The same instance goes into the list, so the list's last entry is the new current
            // part.
            ListOfCoordinateCollections.Add(_geometryCoordinateCollection);
            index++; // inrease part index
            geometry.CurrentPartIndex = index; // update geomerty part index


            var collectionController = Controller as GeometryCaptureController;
            if (collectionController != null)
            {
                collectionController.UpdateEditMenuState();
            }
        }

        /// <summary>
        /// Switches the controller to capture without GPS and selects the add tool, so later taps
        /// flow through OnMapMouseUp to the controller.
        /// </summary>
        private void OnAddPointClick(object sender, EventArgs e)
        {
            var geometryCaptureController = Controller as GeometryCaptureController;
            if (geometryCaptureController != null)
                geometryCaptureController.SetPointCaptureWithoutGps(true);
         

            _map.MapAction = _mapActionProvider.GetMapAction<AddVertexSketchTool>();
            UpdateCurrentPolyGeometryFromSketchLayer();

            ResetSelectedMapControlItem();
        }

        private void OnCollectionSettingsMenuItemClick(object sender, EventArgs e)
        {
            var geometryCaptureController = Controller as GeometryCaptureController;
            if (geometryCaptureController != null)
            {
                geometryCaptureController.ShowCollectionSettings();
            }
        }

        private void OnFieldGuideClick(object sender, EventArgs e)
        {
            Runner.OpenFieldGuide();
        }
        #endregion

        #region Dispose

        /// <summary>
        /// Detaches the GPS handlers so the connection no longer calls into this form. The sketch
        /// geometry is cleared and the layer disposed, then the components registered in
        /// Componentize are released. The attached map itself is not disposed here.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (_gpsConnection != null)
                {
                    _gpsConnection.GpsClosed -= OnGpsConnectionClosed;
                    _gpsConnection.GpsOpened -= OnGpsConnectionOpened;
                }


                if (_sketchLayer != null)
                {

                    _sketchLayer.Geometry = null;
                    _sketchLayer.Dispose();
                    _sketchLayer = null;
                }

                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #endregion

        #region Component setup

        /// <summary>
        /// Registers the created menus, toolbars, panels, labels and the timer with components, so
        /// Dispose releases them together.
        /// </summary>
        private void Componentize()
        {
            components = new Container();
            components.Add(mainMenu1);
            components.Add(mnuFinish);
            components.Add(mnuAddPoint);
            components.Add(mnuMovePoint);
            components.Add(mnuInsertPoint);
            components.Add(mnuDeletePoint);
            components.Add(menuItem1);
            components.Add(mnuAddArea);
            components.Add(mnuCancel);
            components.Add(menuItem2);
            components.Add(mnuCollectionSettings);
            components.Add(toggleGps);
            components.Add(menuItem3);
            components.Add(toolbarControlPartPointCapture);
            components.Add(progressBar);
            components.Add(mapToolbarControl);
            components.Add(connectionStatsPanel);
            components.Add(pbGpsStatus);
            components.Add(lblSv);
            components.Add(lblPdop);
            components.Add(mapPanel);
            components.Add(shutdownTimer);
            components.Add(lblPts);
            components.Add(Spacer);
            components.Add(HeaderText);
            components.Add(captureButton);
            components.Add(panButton);
            components.Add(zoomInButton);
            components.Add(zoomOutButton);
            components.Add(zoomExtentButton);
        }

        /// <summary>
        /// Lays out a 240 by 268 client area with the header toolbar, map panel, status strip and
        /// bottom map toolbar, and wires the menu items to their handlers. The order of the map
        /// toolbar items sets indices 0 to 4 (capture, pan, zoom in, zoom out, extent), which
        /// OnMapToolbarItemClicked and ResetSelectedMapControlItem depend on.
        /// </summary>
        private void InitializeComponent()
        {
            var resources = new ComponentResourceManager(typeof(GeometryCaptureForm));
            var barMargins = new Resco.Controls.ProgressBar.MarginPadding(0, 4, 0, 4);
            mainMenu1 = new MainMenu();
            mnuFinish = new MenuItem();
            menuItemPointCapture = new MenuItem();
            mnuAddPoint = new MenuItem();
            mnuMovePoint = new MenuItem();
            mnuInsertPoint = new MenuItem();
            mnuDeletePoint = new MenuItem();
            menuItem1 = new MenuItem();
            mnuAddArea = new MenuItem();
            mnuCancel = new MenuItem();
            menuItem2 = new MenuItem();
            mnuCollectionSettings = new MenuItem();
            toggleGps = new MenuItem();
            menuItem3 = new MenuItem();
            toolbarControlPartPointCapture = new Resco.Controls.CommonControls.ToolbarControl();
            Spacer = new Resco.Controls.CommonControls.ToolbarItem();
            HeaderText = new Resco.Controls.CommonControls.ToolbarItem();
            progressBar = new Resco.Controls.ProgressBar.ProgressBar();
            mapToolbarControl = new Resco.Controls.CommonControls.ToolbarControl();
            captureButton = new Resco.Controls.CommonControls.ToolbarItem();
            panButton = new Resco.Controls.CommonControls.ToolbarItem();
            zoomInButton = new Resco.Controls.CommonControls.ToolbarItem();
            zoomOutButton = new Resco.Controls.CommonControls.ToolbarItem();
            zoomExtentButton = new Resco.Controls.CommonControls.ToolbarItem();
            connectionStatsPanel = new Panel();
            pbGpsStatus = new PictureBox();
            lblSv = new Label();
            lblPdop = new Label();
            mapPanel = new Panel();
            shutdownTimer = new Timer();
            lblPts = new Label();
            connectionStatsPanel.SuspendLayout();
            mapPanel.SuspendLayout();
            SuspendLayout();
            // 
            // mainMenu1
            // 
            mainMenu1.MenuItems.Add(mnuFinish);
            mainMenu1.MenuItems.Add(menuItemPointCapture);
            // 
            // mnuFinish
            // 
            mnuFinish.Text = "Finish";
            mnuFinish.Click += OnDoneMenuItemClicked;
            // 
            // menuItemPointCapture
            // 
            menuItemPointCapture.MenuItems.Add(mnuAddPoint);
            menuItemPointCapture.MenuItems.Add(mnuMovePoint);
            menuItemPointCapture.MenuItems.Add(mnuInsertPoint);
            menuItemPointCapture.MenuItems.Add(mnuDeletePoint);
            menuItemPointCapture.MenuItems.Add(menuItem1);
            menuItemPointCapture.MenuItems.Add(mnuAddArea);
            menuItemPointCapture.MenuItems.Add(mnuCancel);
            menuItemPointCapture.MenuItems.Add(menuItem2);
            menuItemPointCapture.MenuItems.Add(mnuCollectionSettings);
            menuItemPointCapture.MenuItems.Add(toggleGps);
            menuItemPointCapture.MenuItems.Add(menuItem3);
            menuItemPointCapture.Text = "Menu";
            // 
            // mnuAddPoint
            // 
            mnuAddPoint.Text = "Add Point";
            mnuAddPoint.Click += OnAddPointClick;
            // 
            // mnuMovePoint
            // 
            mnuMovePoint.Text = "Move Point";
            mnuMovePoint.Click += OnMovePointClick;
            // 
            // mnuInsertPoint
            // 
            mnuInsertPoint.Text = "Insert Point";
            mnuInsertPoint.Click += OnInsertPointClick;
            // 
            // mnuDeletePoint
            // 
            mnuDeletePoint.Text = "Delete Point";
            mnuDeletePoint.Click += OnDeletePointMenuItemClicked;
            // 
            // menuItem1
            // 
            menuItem1.Text = "-";
            // 
            // mnuAddArea
            // 
            mnuAddArea.Text = "Add Area";
            mnuAddArea.Click += OnAddAreaClick;
            // 
            // mnuCancel
            // 
            mnuCancel.Text = "Cancel";
            mnuCancel.Click += OnCancelMenuItemClicked;
            // 
            // menuItem2
            // 
            menuItem2.Text = "-";
            // 
            // mnuCollectionSettings
            // 
            mnuCollectionSettings.Text = "Collection Settings";
            mnuCollectionSettings.Click += OnCollectionSettingsMenuItemClick;
            // 
            // toggleGps
            // 
            toggleGps.Text = "Enable GPS";
            toggleGps.Click += OnGpsToggleClick;
            // 
            // menuItem3
            // 
            menuItem3.Text = "Field Guide";
            menuItem3.Click += OnFieldGuideClick;
            // 
            // toolbarControlPartPointCapture
            // 
            toolbarControlPartPointCapture.BackColor = Color.FromArgb(147, 149, 152);
            toolbarControlPartPointCapture.BackgroundImage = (Bitmap)resources.GetObject("toolbarControlPartPointCapture.BackgroundImage");
            toolbarControlPartPointCapture.BackgroundImageVGA = (Bitmap)resources.GetObject("toolbarControlPartPointCapture.BackgroundImageVGA");
            toolbarControlPartPointCapture.Items.Add(Spacer);
            toolbarControlPartPointCapture.Items.Add(HeaderText);
            toolbarControlPartPointCapture.Location = new System.Drawing.Point(0, 0);
            toolbarControlPartPointCapture.Name = "toolbarControlPartPointCapture";
            toolbarControlPartPointCapture.Size = new Size(240, 35);
            toolbarControlPartPointCapture.TabIndex = 7;
            // 
            // Spacer
            // 
            Spacer.BackColor = Color.Transparent;
            Spacer.CustomSize = new Size(30, 35);
            Spacer.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.ByCustomSize;
            Spacer.Name = "Spacer";
            Spacer.ToolbarItemBehavior = Resco.Controls.CommonControls.ToolbarItemBehaviorType.Label;
            // 
            // HeaderText
            // 
            HeaderText.BackColor = Color.Transparent;
            HeaderText.CustomSize = new Size(210, 35);
            HeaderText.Font = new Font("Tahoma", 9F, FontStyle.Bold);
            HeaderText.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.ByCustomSize;
            HeaderText.Name = "HeaderText";
            HeaderText.Text = "Map It";
            HeaderText.TextAlignment = Resco.Controls.CommonControls.Alignment.MiddleLeft;
            HeaderText.ToolbarItemBehavior = Resco.Controls.CommonControls.ToolbarItemBehaviorType.Label;
            // 
            // progressBar
            // 
            progressBar.BackgroundColor = Color.Empty;
            progressBar.BackgroundImage = (Image)resources.GetObject("progressBar.BackgroundImage");
            progressBar.BarBorderColor = Color.Transparent;
            progressBar.BarColor = Color.Transparent;
            progressBar.BarFillStyle = Resco.Controls.ProgressBar.ProgressBarBarFillStyle.Gradient;
            progressBar.BarGradientColor = new Resco.Controls.ProgressBar.GradientColor(Color.PaleTurquoise, Color.CornflowerBlue, Color.RoyalBlue, Color.MidnightBlue, 50, 50, Resco.Controls.ProgressBar.FillDirection.Vertical);
            progressBar.BarImage = (Image)resources.GetObject("progressBar.BarImage");
            progressBar.BarMargins = barMargins;
            progressBar.Location = new System.Drawing.Point(20, 26);
            progressBar.Name = "progressBar";
            progressBar.ShowText = true;
            progressBar.Size = new Size(198, 20);
            progressBar.TabIndex = 9;
            progressBar.Text = "0 %";
            // 
            // mapToolbarControl
            // 
            mapToolbarControl.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            mapToolbarControl.BackColor = Color.Transparent;
            mapToolbarControl.BackgroundImage = (Bitmap)resources.GetObject("mapToolbarControl.BackgroundImage");
            mapToolbarControl.BackgroundImageVGA = (Bitmap)resources.GetObject("mapToolbarControl.BackgroundImageVGA");
            mapToolbarControl.Items.Add(captureButton);
            mapToolbarControl.Items.Add(panButton);
            mapToolbarControl.Items.Add(zoomInButton);
            mapToolbarControl.Items.Add(zoomOutButton);
            mapToolbarControl.Items.Add(zoomExtentButton);
            mapToolbarControl.Location = new System.Drawing.Point(0, 238);
            mapToolbarControl.Name = "mapToolbarControl";
            mapToolbarControl.Size = new Size(240, 30);
            mapToolbarControl.TabIndex = 10;
            mapToolbarControl.ItemEntered += OnMapToolbarItemClicked;
            // 
            // captureButton
            // 
            captureButton.AutoTransparent = true;
            captureButton.BackColor = Color.Transparent;
            captureButton.CustomSize = new Size(75, 30);
            captureButton.ForeColor = Color.White;
            captureButton.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.ByCustomSize;
            captureButton.Name = "captureButton";
            captureButton.Text = "Capture";
            captureButton.ToolbarItemBehavior = Resco.Controls.CommonControls.ToolbarItemBehaviorType.ToggleButton;
            // 
            // panButton
            // 
            panButton.CustomSize = new Size(0, 0);
            panButton.ImageDefault = (Bitmap)resources.GetObject("panButton.ImageDefault");
            panButton.ImageDefaultVGA = (Bitmap)resources.GetObject("panButton.ImageDefaultVGA");
            panButton.ImagePressed = (Bitmap)resources.GetObject("panButton.ImagePressed");
            panButton.ImagePressedVGA = (Bitmap)resources.GetObject("panButton.ImagePressedVGA");
            panButton.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.ByImageWithoutLabel;
            panButton.Name = "panButton";
            // 
            // zoomInButton
            // 
            zoomInButton.CustomSize = new Size(0, 0);
            zoomInButton.ImageDefault = (Bitmap)resources.GetObject("zoomInButton.ImageDefault");
            zoomInButton.ImageDefaultVGA = (Bitmap)resources.GetObject("zoomInButton.ImageDefaultVGA");
            zoomInButton.ImagePressed = (Bitmap)resources.GetObject("zoomInButton.ImagePressed");
            zoomInButton.ImagePressedVGA = (Bitmap)resources.GetObject("zoomInButton.ImagePressedVGA");
            zoomInButton.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.ByImageWithoutLabel;
            zoomInButton.Name = "zoomInButton";
            // 
            // zoomOutButton
            // 
            zoomOutButton.CustomSize = new Size(0, 0);
            zoomOutButton.ImageDefault = (Bitmap)resources.GetObject("zoomOutButton.ImageDefault");
            zoomOutButton.ImageDefaultVGA = (Bitmap)resources.GetObject("zoomOutButton.ImageDefaultVGA");
            zoomOutButton.ImagePressed = (Bitmap)resources.GetObject("zoomOutButton.ImagePressed");
            zoomOutButton.ImagePressedVGA = (Bitmap)resources.GetObject("zoomOutButton.ImagePressedVGA");
            zoomOutButton.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.ByImageWithoutLabel;
            zoomOutButton.Name = "zoomOutButton";
            // 
            // zoomExtentButton
            // 
            zoomExtentButton.CustomSize = new Size(0, 0);
            zoomExtentButton.ImageDefault = (Bitmap)resources.GetObject("zoomExtentButton.ImageDefault");
            zoomExtentButton.ImageDefaultVGA = (Bitmap)resources.GetObject("zoomExtentButton.ImageDefaultVGA");
            zoomExtentButton.ImagePressed = (Bitmap)resources.GetObject("zoomExtentButton.ImagePressed");
            zoomExtentButton.ImagePressedVGA = (Bitmap)resources.GetObject("zoomExtentButton.ImagePressedVGA");
            zoomExtentButton.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.ByImageWithoutLabel;
            zoomExtentButton.Name = "zoomExtentButton";
            // 
            // connectionStatsPanel
            // 
            connectionStatsPanel.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            connectionStatsPanel.Controls.Add(lblPts);
            connectionStatsPanel.Controls.Add(pbGpsStatus);
            connectionStatsPanel.Controls.Add(lblSv);
            connectionStatsPanel.Controls.Add(lblPdop);
            connectionStatsPanel.Location = new System.Drawing.Point(0, 218);
            connectionStatsPanel.Name = "connectionStatsPanel";
            connectionStatsPanel.Size = new Size(240, 20);
            // 
            // pbGpsStatus
            // 
            pbGpsStatus.Location = new System.Drawing.Point(208, 1);
            pbGpsStatus.Name = "pbGpsStatus";
            pbGpsStatus.Size = new Size(31, 17);
            // 
            // lblSv
            // 
            lblSv.Location = new System.Drawing.Point(89, 0);
            lblSv.Name = "lblSv";
            lblSv.Size = new Size(59, 20);
            lblSv.Text = "\"SV: -/-\"";
            // 
            // lblPdop
            // 
            lblPdop.Location = new System.Drawing.Point(0, 0);
            lblPdop.Name = "lblPdop";
            lblPdop.Size = new Size(83, 20);
            lblPdop.Text = "\"PDOP: n/a\"";
            // 
            // mapPanel
            // 
            mapPanel.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left;
            mapPanel.Controls.Add(progressBar);
            mapPanel.Location = new System.Drawing.Point(0, 35);
            mapPanel.Name = "mapPanel";
            mapPanel.Size = new Size(240, 183);
            // 
            // shutdownTimer
            // 
            shutdownTimer.Interval = 500;
            // 
            // lblPts
            // 
            lblPts.Location = new System.Drawing.Point(154, 0);
            lblPts.Name = "lblPts";
            lblPts.Size = new Size(50, 20);
            // 
            // GeometryCaptureForm
            // 
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            AutoScroll = true;
            BackColor = Color.White;
            ClientSize = new Size(240, 268);
            ControlBox = false;
            Controls.Add(connectionStatsPanel);
            Controls.Add(mapToolbarControl);
            Controls.Add(toolbarControlPartPointCapture);
            Controls.Add(mapPanel);
            Menu = mainMenu1;
            Name = "GeometryCaptureForm";
            Text = "Velviza Aspect";
            connectionStatsPanel.ResumeLayout(false);
            mapPanel.ResumeLayout(false);
            ResumeLayout(false);
        }

        #endregion
      
    }
}
