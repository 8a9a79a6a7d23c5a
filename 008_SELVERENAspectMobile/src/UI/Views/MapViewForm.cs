/*
 * Shows an ArcGIS Mobile map with a bottom toolbar of map tools, a top bar of three part-type
 * buttons plus an Objects button, a pick list of part descriptions, and edit and navigate banners
 * that collapse to zero height. User input arrives in event handlers, which forward it to a
 * MapViewController obtained by casting Controller; that controller drives the form back through
 * the IMapView methods. What a map tap does depends on the edit and navigate flags, SelectEnabled
 * and the active MapAction. ResetSelectedMapControlItem keeps the toolbar highlight in step with
 * the MapAction. RestorePreviousMapAction reuses the state that DisableMapAction last saved, so
 * the two are called in that order.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Gps;
using ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.MapServices;
using ESRI.ArcGIS.Mobile.WinForms;

using SELVEREN.Aspect.Mobile.UI.Controllers;
using SELVEREN.Aspect.Symbology;

using Resco.Controls.CommonControls;
using Resco.Controls.OutlookControls;
using Ninject;

using SELVEREN.Aspect.Mobile.ArcGIS;
using Map = ESRI.ArcGIS.Mobile.WinForms.Map;
using Point = System.Drawing.Point;
using Alignment = Resco.Controls.CommonControls.Alignment;
using ScaleBarDisplayPosition = ESRI.ArcGIS.Mobile.WinForms.ScaleBarDisplayPosition;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    public class MapViewForm : MasterForm, IMapView
    {
        private System.ComponentModel.IContainer components;
        private MainMenu mainMenu;
        private MenuItem menuItemClose;
        private MenuItem menuItem2;
        private MenuItem toggleGps;
        private Panel partBarPanel;
        private Panel toolbarPanel;
        private Panel mapPanel;
        private ToolbarControl mapToolbar;
        private Panel mapControlPanel;
        private Map esriMap;
        private Panel editModePanel;
        private ToolbarItem SelectButton;
        private ToolbarItem PanButton;
        private ToolbarItem ZoomInButton;
        private ToolbarItem ZoomOut;
        private ToolbarItem ZoomToExtent;
        private ToolbarItem LayersButton;
        private ImageButton disableEditModeButton;
        private Label editModeLabel;
        private ToolbarControl partToolbar;
        private ToolbarItem PartsListButton;
        private ToolbarItem Part1;
        private ToolbarItem Part2;
        private ToolbarItem Part3;
        private ToolbarItem Spacer;
        private ImageList partIconsVga;
        private ImageList partIconsVgaPressed;
        private ImageList partIconsQvga;
        private ImageList partIconsQvgaPressed;
        private ListBox partPickList;
        private Panel navigateModePanel;
        private TextBox textBoxDistance;
        private ImageButton disableNavigateModeButton;
        private Label label1;
        private MenuItem FieldGuide;

        /// <summary>
        /// Closed and cleared in Dispose when non-null; nothing here assigns it.
        /// </summary>
        private ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.MapServices.TileServiceMapLayer _aerialPhotoBasemap = null;
        /// <summary>
        /// Connection whose GpsOpened and GpsClosed events update the GPS menu text;
        /// SetGpsConnection replaces it.
        /// </summary>
        private GpsConnection _gpsConnection;
        /// <summary>
        /// Created in InitializeMapControl, so AutoPanMap and SetGpsConnection depend on the
        /// constructor having run.
        /// </summary>
        private GpsDisplay _gpsDisplay;
        private bool _inEditMode;
        private bool _inNavigateMode;
        /// <summary>
        /// Tracks whether the pick list has been brought to the front; the list is hidden by
        /// z-order, not by Visible.
        /// </summary>
        private bool _partPickListVisible;
        /// <summary>
        /// Null until LoadPartTypeSelectorItems runs, and OnPartToolbarItemEntered reads its Count,
        /// so it must be loaded before a part button is handled.
        /// </summary>
        private IList<PartTypeSelectorItem> _partTypeSelectorItems;
        /// <summary>
        /// The three _previous fields are written by DisableMapAction and read back by
        /// RestorePreviousMapAction.
        /// </summary>
        private bool _previousEditEnabled;
        private Type _previousMapActionType;
        private bool _previousSelectEnabled;
        /// <summary>
        /// Index of the part button whose pick list is open; tapping the same button again only
        /// closes the list.
        /// </summary>
        private int _visiblePartTypeIndex;
        private readonly MapActionProvider _mapActionProvider;

        public MapViewForm()
        {
            // Created before InitializeMapControl, which asks it for the initial PanMapAction.
            // InitializeComponent must also run before it because esriMap is built there, and
            // Componentize runs last because it needs the finished controls.
            _mapActionProvider = new MapActionProvider();
            InitializeComponent();
            InitializeMapControl();
            Componentize();
        }

        /// <summary>
        /// Detaches the GPS display, closes the basemap and unhooks the GPS events before disposing
        /// the controls. A connection that outlives the form therefore cannot call Invoke on a
        /// disposed form. ObjectDisposedException is swallowed because these objects may already
        /// have been torn down.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (_gpsDisplay != null)
                {
                    try
                    {
                        _gpsDisplay.GpsConnection = null;
                    }
                    catch (ObjectDisposedException)
                    {
                    }
                }
                if (_aerialPhotoBasemap != null)
                {
                    try
                    {
                        _aerialPhotoBasemap.Close();
                        _aerialPhotoBasemap = null;
                    }
                    catch (ObjectDisposedException)
                    {
                    }
                }
                if (_gpsConnection != null)
                {
                    _gpsConnection.GpsClosed -= OnGpsConnectionClosed;
                    _gpsConnection.GpsOpened -= OnGpsConnectionOpened;
                }
                if (components != null)
                    components.Dispose();
                // esriMap is not in the components container, so it is disposed on its own here.
                if (esriMap != null)
                    esriMap.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds a fresh container holding the menus, panels, toolbars, toolbar items, image lists
        /// and pick list, so components.Dispose in Dispose releases them all. The map and the GPS
        /// display are not in it.
        /// </summary>
        private void Componentize()
        {
            components = new System.ComponentModel.Container();
            components.Add(mainMenu);
            components.Add(menuItemClose);
            components.Add(menuItem2);
            components.Add(toggleGps);
            components.Add(FieldGuide);
            components.Add(partBarPanel);
            components.Add(partToolbar);
            components.Add(toolbarPanel);
            components.Add(mapToolbar);
            components.Add(mapPanel);
            components.Add(mapControlPanel);
            components.Add(navigateModePanel);
            components.Add(textBoxDistance);
            components.Add(disableNavigateModeButton);
            components.Add(label1);
            components.Add(editModePanel);
            components.Add(disableEditModeButton);
            components.Add(editModeLabel);
            components.Add(partIconsVga);
            components.Add(partIconsVgaPressed);
            components.Add(partIconsQvga);
            components.Add(partIconsQvgaPressed);
            components.Add(partPickList);
            components.Add(Part1);
            components.Add(Part2);
            components.Add(Part3);
            components.Add(Spacer);
            components.Add(PartsListButton);
            components.Add(SelectButton);
            components.Add(PanButton);
            components.Add(ZoomInButton);
            components.Add(ZoomOut);
            components.Add(ZoomToExtent);
            components.Add(LayersButton);
        }

        /// <summary>
        /// Lays out the form at 240 by 268. The order of items added to partToolbar fixes its
        /// indexes: Part1 to Part3 are 0 to 2, Spacer is 3 and PartsListButton is 4. The mapToolbar
        /// order fixes 0 to 5 for Select, Pan, ZoomIn, ZoomOut, ZoomToExtent and Layers. The
        /// handlers and ResetSelectedMapControlItem switch on these numbers. Both mode banners
        /// start at height 0, so they stay hidden until the Update…EnabledState methods give them a
        /// height.
        /// </summary>
        private void InitializeComponent()
        {
            var resources = new System.ComponentModel.ComponentResourceManager(typeof(MapViewForm));
            mainMenu = new MainMenu();
            menuItemClose = new MenuItem();
            menuItem2 = new MenuItem();
            toggleGps = new MenuItem();
            FieldGuide = new MenuItem();
            partBarPanel = new Panel();
            partToolbar = new ToolbarControl();
            Part1 = new ToolbarItem();
            Part2 = new ToolbarItem();
            Part3 = new ToolbarItem();
            Spacer = new ToolbarItem();
            PartsListButton = new ToolbarItem();
            toolbarPanel = new Panel();
            mapToolbar = new ToolbarControl();
            SelectButton = new ToolbarItem();
            PanButton = new ToolbarItem();
            ZoomInButton = new ToolbarItem();
            ZoomOut = new ToolbarItem();
            ZoomToExtent = new ToolbarItem();
            LayersButton = new ToolbarItem();
            mapPanel = new Panel();
            mapControlPanel = new Panel();
            navigateModePanel = new Panel();
            textBoxDistance = new TextBox();
            disableNavigateModeButton = new ImageButton();
            label1 = new Label();
            esriMap = new Map();
            editModePanel = new Panel();
            disableEditModeButton = new ImageButton();
            editModeLabel = new Label();
            partIconsVga = new ImageList();
            partIconsVgaPressed = new ImageList();
            partIconsQvga = new ImageList();
            partIconsQvgaPressed = new ImageList();
            partPickList = new ListBox();
            partBarPanel.SuspendLayout();
            toolbarPanel.SuspendLayout();
            mapPanel.SuspendLayout();
            mapControlPanel.SuspendLayout();
            navigateModePanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)disableNavigateModeButton).BeginInit();
            editModePanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)disableEditModeButton).BeginInit();
            SuspendLayout();

            // mainMenu
            mainMenu.MenuItems.Add(menuItemClose);
            mainMenu.MenuItems.Add(menuItem2);

            // menuItemClose
            menuItemClose.Text = "Close";
            menuItemClose.Click += OnCloseMenuItemClick;

            // menuItem2
            menuItem2.MenuItems.Add(toggleGps);
            menuItem2.MenuItems.Add(FieldGuide);
            menuItem2.Text = "Menu";

            // toggleGps
            toggleGps.Text = "Enable GPS";
            toggleGps.Click += OnGpsToggleClick;

            // FieldGuide
            FieldGuide.Text = "Field Guide";
            FieldGuide.Click += OnFieldGuideClick;

            // partBarPanel
            partBarPanel.Controls.Add(partToolbar);
            partBarPanel.Dock = DockStyle.Top;
            partBarPanel.Location = new Point(0, 0);
            partBarPanel.Name = "partBarPanel";
            partBarPanel.Size = new Size(240, 34);

            // partToolbar
            partToolbar.BackColor = Color.Transparent;
            partToolbar.BackgroundImage = (Bitmap)resources.GetObject("partToolbar.BackgroundImage");
            partToolbar.BackgroundImageVGA = (Bitmap)resources.GetObject("partToolbar.BackgroundImageVGA");
            partToolbar.Dock = DockStyle.Fill;
            partToolbar.EnableTouchScrolling = false;
            partToolbar.Items.Add(Part1);
            partToolbar.Items.Add(Part2);
            partToolbar.Items.Add(Part3);
            partToolbar.Items.Add(Spacer);
            partToolbar.Items.Add(PartsListButton);
            partToolbar.ItemsAlignment = Alignment.MiddleRight;
            partToolbar.Location = new Point(0, 0);
            partToolbar.Name = "partToolbar";
            partToolbar.SelectBeforeScrolling = false;
            partToolbar.Size = new Size(240, 34);
            partToolbar.TabIndex = 0;
            partToolbar.ItemEntered += OnPartToolbarItemEntered;

            // Part1
            Part1.BackColor = Color.Transparent;
            Part1.CustomSize = new Size(50, 34);
            Part1.ItemSizeType = ToolbarItemSizeType.ByCustomSize;
            Part1.Name = "Part1";
            Part1.TextAlignment = Alignment.BottomRight;

            // Part2
            Part2.BackColor = Color.Transparent;
            Part2.CustomSize = new Size(50, 34);
            Part2.ItemSizeType = ToolbarItemSizeType.ByCustomSize;
            Part2.Name = "Part2";
            Part2.TextAlignment = Alignment.BottomRight;

            // Part3
            Part3.BackColor = Color.Transparent;
            Part3.CustomSize = new Size(50, 34);
            Part3.ItemSizeType = ToolbarItemSizeType.ByCustomSize;
            Part3.Name = "Part3";
            Part3.TextAlignment = Alignment.BottomRight;

            // Spacer
            Spacer.BackColor = Color.Transparent;
            Spacer.CustomSize = new Size(20, 34);
            Spacer.ItemSizeType = ToolbarItemSizeType.ByCustomSize;
            Spacer.Name = "Spacer";
            Spacer.ToolbarItemBehavior = ToolbarItemBehaviorType.None;

            // PartsListButton
            PartsListButton.BackColor = Color.Transparent;
            PartsListButton.CustomSize = new Size(0, 0);
            PartsListButton.FocusedColor = Color.Transparent;
            PartsListButton.Font = new Font("Tahoma", 9F, FontStyle.Bold);
            PartsListButton.ImageDefault = (Bitmap)resources.GetObject("PartsListButton.ImageDefault");
            PartsListButton.ImageDefaultVGA = (Bitmap)resources.GetObject("PartsListButton.ImageDefaultVGA");
            PartsListButton.ImagePressed = (Bitmap)resources.GetObject("PartsListButton.ImagePressed");
            PartsListButton.ImagePressedVGA = (Bitmap)resources.GetObject("PartsListButton.ImagePressedVGA");
            PartsListButton.ItemSizeType = ToolbarItemSizeType.ByImageWithoutSeparator;
            PartsListButton.Name = "PartsListButton";
            PartsListButton.Text = "Objects";
            PartsListButton.ToolbarItemBehavior = ToolbarItemBehaviorType.HighlightOnClick;

            // toolbarPanel
            toolbarPanel.Controls.Add(mapToolbar);
            toolbarPanel.Dock = DockStyle.Bottom;
            toolbarPanel.Location = new Point(0, 238);
            toolbarPanel.Name = "toolbarPanel";
            toolbarPanel.Size = new Size(240, 30);

            // mapToolbar
            mapToolbar.BackColor = Color.Transparent;
            mapToolbar.BackgroundImage = (Bitmap)resources.GetObject("mapToolbar.BackgroundImage");
            mapToolbar.BackgroundImageVGA = (Bitmap)resources.GetObject("mapToolbar.BackgroundImageVGA");
            mapToolbar.Dock = DockStyle.Fill;
            mapToolbar.EnableTouchScrolling = false;
            mapToolbar.Items.Add(SelectButton);
            mapToolbar.Items.Add(PanButton);
            mapToolbar.Items.Add(ZoomInButton);
            mapToolbar.Items.Add(ZoomOut);
            mapToolbar.Items.Add(ZoomToExtent);
            mapToolbar.Items.Add(LayersButton);
            mapToolbar.ItemsAlignment = Alignment.MiddleCenter;
            mapToolbar.Location = new Point(0, 0);
            mapToolbar.Name = "mapToolbar";
            mapToolbar.Size = new Size(240, 30);
            mapToolbar.TabIndex = 0;
            mapToolbar.ItemEntered += OnMapToolbarItemClicked;

            // SelectButton
            SelectButton.BackColor = Color.Transparent;
            SelectButton.CustomSize = new Size(0, 0);
            SelectButton.FocusedColor = Color.Transparent;
            SelectButton.ForeColor = Color.Transparent;
            SelectButton.ImageDefault = (Bitmap)resources.GetObject("SelectButton.ImageDefault");
            SelectButton.ImageDefaultVGA = (Bitmap)resources.GetObject("SelectButton.ImageDefaultVGA");
            SelectButton.ImagePressed = (Bitmap)resources.GetObject("SelectButton.ImagePressed");
            SelectButton.ImagePressedVGA = (Bitmap)resources.GetObject("SelectButton.ImagePressedVGA");
            SelectButton.ItemSizeType = ToolbarItemSizeType.ByImageWithoutSeparator;
            SelectButton.Name = "SelectButton";

            // PanButton
            PanButton.BackColor = Color.Transparent;
            PanButton.CustomSize = new Size(0, 0);
            PanButton.FocusedColor = Color.Transparent;
            PanButton.ForeColor = Color.Transparent;
            PanButton.ImageDefault = (Bitmap)resources.GetObject("PanButton.ImageDefault");
            PanButton.ImageDefaultVGA = (Bitmap)resources.GetObject("PanButton.ImageDefaultVGA");
            PanButton.ImagePressed = (Bitmap)resources.GetObject("PanButton.ImagePressed");
            PanButton.ImagePressedVGA = (Bitmap)resources.GetObject("PanButton.ImagePressedVGA");
            PanButton.ItemSizeType = ToolbarItemSizeType.ByImageWithoutSeparator;
            PanButton.Name = "PanButton";

            // ZoomInButton
            ZoomInButton.BackColor = Color.Transparent;
            ZoomInButton.CustomSize = new Size(0, 0);
            ZoomInButton.FocusedColor = Color.Transparent;
            ZoomInButton.ForeColor = Color.Transparent;
            ZoomInButton.ImageDefault = (Bitmap)resources.GetObject("ZoomInButton.ImageDefault");
            ZoomInButton.ImageDefaultVGA = (Bitmap)resources.GetObject("ZoomInButton.ImageDefaultVGA");
            ZoomInButton.ImagePressed = (Bitmap)resources.GetObject("ZoomInButton.ImagePressed");
            ZoomInButton.ImagePressedVGA = (Bitmap)resources.GetObject("ZoomInButton.ImagePressedVGA");
            ZoomInButton.ItemSizeType = ToolbarItemSizeType.ByImageWithoutSeparator;
            ZoomInButton.Name = "ZoomInButton";

            // ZoomOut
            ZoomOut.BackColor = Color.Transparent;
            ZoomOut.CustomSize = new Size(0, 0);
            ZoomOut.FocusedColor = Color.Transparent;
            ZoomOut.ForeColor = Color.Transparent;
            ZoomOut.ImageDefault = (Bitmap)resources.GetObject("ZoomOut.ImageDefault");
            ZoomOut.ImageDefaultVGA = (Bitmap)resources.GetObject("ZoomOut.ImageDefaultVGA");
            ZoomOut.ImagePressed = (Bitmap)resources.GetObject("ZoomOut.ImagePressed");
            ZoomOut.ImagePressedVGA = (Bitmap)resources.GetObject("ZoomOut.ImagePressedVGA");
            ZoomOut.ItemSizeType = ToolbarItemSizeType.ByImageWithoutSeparator;
            ZoomOut.Name = "ZoomOut";

            // ZoomToExtent
            ZoomToExtent.BackColor = Color.Transparent;
            ZoomToExtent.CustomSize = new Size(0, 0);
            ZoomToExtent.FocusedColor = Color.Transparent;
            ZoomToExtent.ForeColor = Color.Transparent;
            ZoomToExtent.ImageDefault = (Bitmap)resources.GetObject("ZoomToExtent.ImageDefault");
            ZoomToExtent.ImageDefaultVGA = (Bitmap)resources.GetObject("ZoomToExtent.ImageDefaultVGA");
            ZoomToExtent.ImagePressed = (Bitmap)resources.GetObject("ZoomToExtent.ImagePressed");
            ZoomToExtent.ImagePressedVGA = (Bitmap)resources.GetObject("ZoomToExtent.ImagePressedVGA");
            ZoomToExtent.ItemSizeType = ToolbarItemSizeType.ByImageWithoutSeparator;
            ZoomToExtent.Name = "ZoomToExtent";
            ZoomToExtent.ToolbarItemBehavior = ToolbarItemBehaviorType.HighlightOnClick;

            // LayersButton
            LayersButton.BackColor = Color.Transparent;
            LayersButton.CustomSize = new Size(0, 0);
            LayersButton.FocusedColor = Color.Transparent;
            LayersButton.ForeColor = Color.Transparent;
            LayersButton.ImageDefault = (Bitmap)resources.GetObject("LayersButton.ImageDefault");
            LayersButton.ImageDefaultVGA = (Bitmap)resources.GetObject("LayersButton.ImageDefaultVGA");
            LayersButton.ImagePressed = (Bitmap)resources.GetObject("LayersButton.ImagePressed");
            LayersButton.ImagePressedVGA = (Bitmap)resources.GetObject("LayersButton.ImagePressedVGA");
            LayersButton.ItemSizeType = ToolbarItemSizeType.ByImageWithoutSeparator;
            LayersButton.Name = "LayersButton";
            LayersButton.ToolbarItemBehavior = ToolbarItemBehaviorType.HighlightOnClick;

            // mapPanel
            mapPanel.Controls.Add(mapControlPanel);
            mapPanel.Controls.Add(editModePanel);
            mapPanel.Dock = DockStyle.Fill;
            mapPanel.Location = new Point(0, 34);
            mapPanel.Name = "mapPanel";
            mapPanel.Size = new Size(240, 204);

            // mapControlPanel
            mapControlPanel.Controls.Add(navigateModePanel);
            mapControlPanel.Controls.Add(esriMap);
            mapControlPanel.Dock = DockStyle.Fill;
            mapControlPanel.Location = new Point(0, 0);
            mapControlPanel.Name = "mapControlPanel";
            mapControlPanel.Size = new Size(240, 204);

            // navigateModePanel
            navigateModePanel.BackColor = Color.LightGray;
            navigateModePanel.Controls.Add(textBoxDistance);
            navigateModePanel.Controls.Add(disableNavigateModeButton);
            navigateModePanel.Controls.Add(label1);
            navigateModePanel.Dock = DockStyle.Top;
            navigateModePanel.Location = new Point(0, 0);
            navigateModePanel.Name = "navigateModePanel";
            navigateModePanel.Size = new Size(240, 0);

            // textBoxDistance
            textBoxDistance.BackColor = Color.LightGray;
            textBoxDistance.Location = new Point(57, 2);
            textBoxDistance.Name = "textBoxDistance";
            textBoxDistance.ReadOnly = true;
            textBoxDistance.Size = new Size(153, 25);
            textBoxDistance.TabIndex = 3;

            // disableNavigateModeButton
            disableNavigateModeButton.BorderColor = Color.Black;
            disableNavigateModeButton.BorderStyle = Resco.Controls.RescoBorderStyle.FixedSingle;
            disableNavigateModeButton.Font = new Font("Tahoma", 9F, FontStyle.Bold);
            disableNavigateModeButton.ForeColor = Color.Black;
            disableNavigateModeButton.Location = new Point(216, 2);
            disableNavigateModeButton.Name = "disableNavigateModeButton";
            disableNavigateModeButton.PressedBackColor = Color.Transparent;
            disableNavigateModeButton.PressedBorderColor = Color.Black;
            disableNavigateModeButton.Size = new Size(21, 21);
            disableNavigateModeButton.TabIndex = 1;
            disableNavigateModeButton.TabStop = false;
            disableNavigateModeButton.Text = "X";
            disableNavigateModeButton.Click += DisableNavigateModeButtonClick;

            // label1
            label1.Location = new Point(4, 3);
            label1.Name = "label1";
            label1.Size = new Size(55, 20);
            label1.Text = "Distance:";

            // esriMap
            esriMap.BackColor = Color.White;
            esriMap.Dock = DockStyle.Fill;
            esriMap.Location = new Point(0, 0);
            esriMap.Name = "esriMap";
            esriMap.ScaleBar.BarColor = Color.Yellow;
            esriMap.ScaleBar.DisplayPosition = ScaleBarDisplayPosition.BottomRight;
            esriMap.ScaleBar.ProgressColor = SystemColors.Info;
            esriMap.ScaleBar.TextColor = SystemColors.ControlText;
            esriMap.Size = new Size(240, 204);
            esriMap.SnappingEnvironment.SignificantDigits = 2;
            esriMap.TabIndex = 1;
            esriMap.MouseUp += OnMapMouseUp;

            // editModePanel
            editModePanel.BackColor = Color.LightGray;
            editModePanel.Controls.Add(disableEditModeButton);
            editModePanel.Controls.Add(editModeLabel);
            editModePanel.Dock = DockStyle.Top;
            editModePanel.Location = new Point(0, 0);
            editModePanel.Name = "editModePanel";
            editModePanel.Size = new Size(240, 0);

            // disableEditModeButton
            disableEditModeButton.BorderColor = Color.Black;
            disableEditModeButton.BorderStyle = Resco.Controls.RescoBorderStyle.FixedSingle;
            disableEditModeButton.Font = new Font("Tahoma", 9F, FontStyle.Bold);
            disableEditModeButton.ForeColor = Color.Black;
            disableEditModeButton.Location = new Point(216, 2);
            disableEditModeButton.Name = "disableEditModeButton";
            disableEditModeButton.PressedBackColor = Color.Transparent;
            disableEditModeButton.PressedBorderColor = Color.Black;
            disableEditModeButton.Size = new Size(21, 21);
            disableEditModeButton.TabIndex = 1;
            disableEditModeButton.TabStop = false;
            disableEditModeButton.Text = "X";
            disableEditModeButton.Click += OnDisableEditModeButtonClick;

            // editModeLabel
            editModeLabel.Location = new Point(4, 6);
            editModeLabel.Name = "editModeLabel";
            editModeLabel.Size = new Size(206, 20);
            editModeLabel.Text = "Tap anywhere on the map to add.";

            // partIconsVga
            partIconsVga.ImageSize = new Size(74, 67);
            partIconsVga.Images.Clear();
            partIconsVga.Images.Add((Image)resources.GetObject("resource"));
            partIconsVga.Images.Add((Image)resources.GetObject("resource1"));
            partIconsVga.Images.Add((Image)resources.GetObject("resource2"));
            partIconsVga.Images.Add((Image)resources.GetObject("resource3"));
            partIconsVga.Images.Add((Image)resources.GetObject("resource4"));
            partIconsVga.Images.Add((Image)resources.GetObject("resource5"));
            partIconsVga.Images.Add((Image)resources.GetObject("resource6"));
            partIconsVga.Images.Add((Image)resources.GetObject("resource7"));
            partIconsVga.Images.Add((Image)resources.GetObject("resource8"));
            partIconsVga.Images.Add((Image)resources.GetObject("resource9"));
            partIconsVga.Images.Add((Image)resources.GetObject("resource10"));

            // partIconsVgaPressed
            partIconsVgaPressed.ImageSize = new Size(74, 67);
            partIconsVgaPressed.Images.Clear();
            partIconsVgaPressed.Images.Add((Image)resources.GetObject("resource11"));
            partIconsVgaPressed.Images.Add((Image)resources.GetObject("resource12"));
            partIconsVgaPressed.Images.Add((Image)resources.GetObject("resource13"));
            partIconsVgaPressed.Images.Add((Image)resources.GetObject("resource14"));
            partIconsVgaPressed.Images.Add((Image)resources.GetObject("resource15"));
            partIconsVgaPressed.Images.Add((Image)resources.GetObject("resource16"));
            partIconsVgaPressed.Images.Add((Image)resources.GetObject("resource17"));
            partIconsVgaPressed.Images.Add((Image)resources.GetObject("resource18"));
            partIconsVgaPressed.Images.Add((Image)resources.GetObject("resource19"));
            partIconsVgaPressed.Images.Add((Image)resources.GetObject("resource20"));
            partIconsVgaPressed.Images.Add((Image)resources.GetObject("resource21"));

            // partIconsQvga
            partIconsQvga.ImageSize = new Size(41, 34);
            partIconsQvga.Images.Clear();
            partIconsQvga.Images.Add((Image)resources.GetObject("resource22"));
            partIconsQvga.Images.Add((Image)resources.GetObject("resource23"));
            partIconsQvga.Images.Add((Image)resources.GetObject("resource24"));
            partIconsQvga.Images.Add((Image)resources.GetObject("resource25"));
            partIconsQvga.Images.Add((Image)resources.GetObject("resource26"));
            partIconsQvga.Images.Add((Image)resources.GetObject("resource27"));
            partIconsQvga.Images.Add((Image)resources.GetObject("resource28"));
            partIconsQvga.Images.Add((Image)resources.GetObject("resource29"));
            partIconsQvga.Images.Add((Image)resources.GetObject("resource30"));
            partIconsQvga.Images.Add((Image)resources.GetObject("resource31"));
            partIconsQvga.Images.Add((Image)resources.GetObject("resource32"));

            // partIconsQvgaPressed
            partIconsQvgaPressed.ImageSize = new Size(41, 34);
            partIconsQvgaPressed.Images.Clear();
            partIconsQvgaPressed.Images.Add((Image)resources.GetObject("resource33"));
            partIconsQvgaPressed.Images.Add((Image)resources.GetObject("resource34"));
            partIconsQvgaPressed.Images.Add((Image)resources.GetObject("resource35"));
            partIconsQvgaPressed.Images.Add((Image)resources.GetObject("resource36"));
            partIconsQvgaPressed.Images.Add((Image)resources.GetObject("resource37"));
            partIconsQvgaPressed.Images.Add((Image)resources.GetObject("resource38"));
            partIconsQvgaPressed.Images.Add((Image)resources.GetObject("resource39"));
            partIconsQvgaPressed.Images.Add((Image)resources.GetObject("resource40"));
            partIconsQvgaPressed.Images.Add((Image)resources.GetObject("resource41"));
            partIconsQvgaPressed.Images.Add((Image)resources.GetObject("resource42"));
            partIconsQvgaPressed.Images.Add((Image)resources.GetObject("resource43"));

            // partPickList
            partPickList.Location = new Point(0, 35);
            partPickList.Name = "partPickList";
            partPickList.Size = new Size(240, 56);
            partPickList.TabIndex = 2;
            partPickList.TabStop = false;
            partPickList.SelectedIndexChanged += OnPartsDetailedSelectionSelectedIndexChanged;

            // MapViewForm
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            AutoScroll = true;
            ClientSize = new Size(240, 268);
            ControlBox = false;
            Controls.Add(mapPanel);
            Controls.Add(toolbarPanel);
            Controls.Add(partBarPanel);
            Controls.Add(partPickList);
            Menu = mainMenu;
            Name = "MapViewForm";
            Text = "Velviza Aspect";
            Load += MapViewFormLoad;
            partBarPanel.ResumeLayout(false);
            toolbarPanel.ResumeLayout(false);
            mapPanel.ResumeLayout(false);
            mapControlPanel.ResumeLayout(false);
            navigateModePanel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)disableNavigateModeButton).EndInit();
            editModePanel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)disableEditModeButton).EndInit();
            ResumeLayout(false);
        }

        /// <summary>
        /// Forwards to the GPS display's AutoPan; navigate mode sets it to true and leaving
        /// navigate mode sets it to false.
        /// </summary>
        public bool AutoPanMap
        {
            get { return _gpsDisplay.AutoPan; }
            set { _gpsDisplay.AutoPan = value; }
        }

        public Map Map
        {
            get { return esriMap; }
        }

        /// <summary>
        /// When true and neither edit nor navigate mode is on, a map tap selects a part; toolbar
        /// index 0 sets it.
        /// </summary>
        public bool SelectEnabled { get; set; }

        public void AttachMap()
        {
            // Adding the map to mapControlPanel.Controls makes the panel its final parent;
            // DetachMap undoes both steps.
            esriMap.Parent = this;
            mapControlPanel.Controls.Add(esriMap);
        }

        public void DetachMap()
        {
            mapControlPanel.Controls.Remove(esriMap);
            esriMap.Parent = null;
        }

        public void DisableMapAction()
        {
            // Stores only the action's type, or null if there is none, so the restore asks the
            // provider for an instance of that type.
            _previousMapActionType = esriMap.MapAction != null ? esriMap.MapAction.GetType() : null;
            _previousSelectEnabled = SelectEnabled;
            _previousEditEnabled = _inEditMode;

            SelectEnabled = false;

            // With SelectEnabled now false, ResetSelectedMapControlItem maps DummyMapAction to
            // index -1, so no tool stays highlighted.
            esriMap.MapAction = _mapActionProvider.GetMapAction<DummyMapAction>();
            UpdateEditEnabledState(false);
            ResetSelectedMapControlItem();
        }

        public void LoadPartTypeSelectorItems(IList<PartTypeSelectorItem> partTypeSelectorItems, IconPackReader iconPack)
        {
            partToolbar.SuspendLayout();
            try
            {
                // Only toolbar items 0 to 2 are filled. Any selector items past the third are
                // ignored, and a button with no matching item stays disabled and without images.
                for (var idx = 0; idx < 3; idx++)
                {
                    var item = partToolbar.Items[idx];
                    // Disposes the images from the previous load before new ones are assigned.
                    CleanToolbarItem(item);
                    item.Enabled = false;

                    if (partTypeSelectorItems.Count >= idx + 1)
                    {
                        var icon = partTypeSelectorItems[idx].IconIndex;
                        // A negative IconIndex falls back to icon 0.
                        if (icon < 0) icon = 0;

                        // Only the image pair for the current resolution is set. With IconIndex 5,
                        // the names asked for are "5-up" and "5-down".
                        var iconsize = Resolution == Resolution.VGA ? IconSize.VGA : IconSize.QVGA;
                        if (iconsize == IconSize.QVGA)
                        {
                            item.ImageDefault = iconPack.GetIcon(IconType.PartUsageIcon, iconsize, icon + "-up");
                           item.ImagePressed = iconPack.GetIcon(IconType.PartUsageIcon, iconsize, icon + "-down");
                        }
                        else
                        {
                            item.ImageDefaultVGA = iconPack.GetIcon(IconType.PartUsageIcon, iconsize, icon + "-up");
                            item.ImagePressedVGA =iconPack.GetIcon(IconType.PartUsageIcon, iconsize, icon + "-down");
                        }

                        var partCount = partTypeSelectorItems[idx].PartCount;
                        // The count appears only when above one: a count of 3 shows "3" and a
                        // count of 1 shows nothing.
                        item.Text = partCount > 1 ? partCount.ToString() : string.Empty;
                        item.Enabled = true;
                    }
                }
            }
            catch (Exception exc)
            {
                // The error is shown, but ResumeLayout still runs and the list is still stored,
                // even if the loop stopped part way.
                MessageBox.Show(exc.Message);
            }
            partToolbar.ResumeLayout();

            _partTypeSelectorItems = partTypeSelectorItems;
        }

        /// <summary>
        /// Takes a distance in meters and shows it with two decimals in the unit from the
        /// preferences. With Meters selected, 3.5 becomes "3.50 meters"; with Feet it is first
        /// converted by MetersToFeet.
        /// </summary>
        public void PointCollected(double distanceBetweenObjects)
        {
            var preferences = Runner.NinjectKernel.Get<Preferences>();

            string distanceBetweenSelectedPartAndCurrentPosition;

            if (preferences.MeasureUnit == MeasureUnit.Feet)
            {
                var distanceInFeet = UnitsConverter.MetersToFeet(distanceBetweenObjects);
                distanceBetweenSelectedPartAndCurrentPosition = string.Format("{0:0.00} feet", distanceInFeet);
            }
            else
                distanceBetweenSelectedPartAndCurrentPosition = string.Format("{0:0.00} meters", distanceBetweenObjects);

            // Invoke runs the text update on the form's thread, so callers on other threads can
            // report distances.
            Invoke((Action)(() => { textBoxDistance.Text = distanceBetweenSelectedPartAndCurrentPosition; }));
        }

        public void RestorePreviousMapAction()
        {
            // The flags are restored before the action so that ResetSelectedMapControlItem sees
            // the right SelectEnabled. With no saved type, selection or edit mode gets
            // DummyMapAction and anything else gets PanMapAction.
            SelectEnabled = _previousSelectEnabled;
            UpdateEditEnabledState(_previousEditEnabled);

            if (_previousMapActionType != null)
            {
                var actionToRestore = _mapActionProvider.GetMapAction(_previousMapActionType);
                esriMap.MapAction = actionToRestore;
            }
            else if (SelectEnabled || _inEditMode)
                esriMap.MapAction = _mapActionProvider.GetMapAction<DummyMapAction>();
            else
                esriMap.MapAction = _mapActionProvider.GetMapAction<PanMapAction>();

            ResetSelectedMapControlItem();
        }

        public void SetActivePartTypeIndex(int partTypeIndex)
        {
            // A value of -1 clears the part selection.
            partToolbar.SelectedIndex = partTypeIndex;
        }

        public void SetGpsConnection(GpsConnection gpsConnection)
        {
            if (gpsConnection == null)
                throw new ArgumentNullException("gpsConnection");

            // Unhooks the old connection so that only the current one drives the menu text.
            if (_gpsConnection != null)
            {
                _gpsConnection.GpsClosed -= OnGpsConnectionClosed;
                _gpsConnection.GpsOpened -= OnGpsConnectionOpened;
            }

            _gpsConnection = gpsConnection;
            _gpsDisplay.GpsConnection = gpsConnection;
            _gpsConnection.GpsOpened += OnGpsConnectionOpened;
            _gpsConnection.GpsClosed += OnGpsConnectionClosed;

            // Sets the menu text from IsOpen right away, since the open and close events only
            // report later changes.
            Invoke(_gpsConnection.IsOpen ? (Action)(() => {toggleGps.Text = "Disable GPS";}) : (Action)(() => toggleGps.Text = "Enable GPS"));
        }

        public void SetMapExtent(Envelope extent)
        {
            esriMap.Extent = extent;
        }

        public void ShowContextMenu(ContextMenu contextMenu, Point screenPoint)
        {
            // The point is relative to the map control.
            contextMenu.Show(esriMap, screenPoint);
        }

        public void UpdateEditEnabledState(bool enabled)
        {
            // The flag is set before the try, so the mode is recorded even if resizing fails.
            _inEditMode = enabled;
            try
            {
                if (enabled)
                {
                    // The banner is 25 pixels high on QVGA and 50 otherwise; a height of 0 hides
                    // it.
                    var panelHeight = Resolution == Resolution.QVGA ? 25 : 50;
                    editModePanel.Height = panelHeight;
                }
                else
                    editModePanel.Height = 0;
            }
            catch (OutOfMemoryException)
            {
                // After an OutOfMemoryException it waits for pending finalizers and retries once;
                // a second failure propagates.
                System.GC.WaitForPendingFinalizers();
                if (enabled)
                {
                    var panelHeight = Resolution == Resolution.QVGA ? 25 : 50;
                    editModePanel.Height = panelHeight;
                }
                else
                    editModePanel.Height = 0;
            }
        }

        public void UpdateNavigateEnabledState(bool enabled)
        {
            // Enabling turns on auto-pan, shows the banner and switches to PanMapAction, which
            // puts the highlight on index 1, then asks the controller to start collecting points.
            // Disabling turns off auto-pan, hides the banner and stops collecting, but leaves the
            // map action as it is.
            _inNavigateMode = enabled;
            try
            {
                if (enabled)
                {
                    AutoPanMap = true;
                    var panelHeight = Resolution == Resolution.QVGA ? 25 : 50;
                    navigateModePanel.Height = panelHeight;
                    esriMap.MapAction = _mapActionProvider.GetMapAction<PanMapAction>();
                    ResetSelectedMapControlItem();
                    StartCollectingCurrentLocation();
                }
                else
                {
                    AutoPanMap = false;
                    navigateModePanel.Height = 0;
                    StopCollectingCurrentLocation();
                }
            }
            catch (OutOfMemoryException)
            {
                // Same single retry as the edit banner. Steps that completed before the exception
                // run again.
                System.GC.WaitForPendingFinalizers();
                if (enabled)
                {
                    AutoPanMap = true;
                    var panelHeight = Resolution == Resolution.QVGA ? 25 : 50;
                    navigateModePanel.Height = panelHeight;
                    esriMap.MapAction = _mapActionProvider.GetMapAction<PanMapAction>();
                    ResetSelectedMapControlItem();
                    StartCollectingCurrentLocation();
                }
                else
                {
                    AutoPanMap = false;
                    navigateModePanel.Height = 0;
                    StopCollectingCurrentLocation();
                }
            }
        }

        /// <summary>
        /// Disposes and clears each of the four image slots that is set; empty slots are skipped.
        /// </summary>
        private static void CleanToolbarItem(ToolbarItem item)
        {
            if (item.ImageDefault != null)
            {
                item.ImageDefault.Dispose();
                item.ImageDefault = null;
            }
            if (item.ImagePressed != null)
            {
                item.ImagePressed.Dispose();
                item.ImagePressed = null;
            }
            if (item.ImageDefaultVGA != null)
            {
                item.ImageDefaultVGA.Dispose();
                item.ImageDefaultVGA = null;
            }
            if (item.ImagePressedVGA != null)
            {
                item.ImagePressedVGA.Dispose();
                item.ImagePressedVGA = null;
            }
        }

        private void DisableNavigateModeButtonClick(object sender, EventArgs e)
        {
            UpdateNavigateEnabledState(false);
        }

        private void HidePartPickList()
        {
            // The list is hidden by sending it behind the other controls.
            partPickList.SendToBack();
            _partPickListVisible = false;
        }

        private void InitializeMapControl()
        {
            esriMap.UseThreadedDrawing = true;
            esriMap.UseAntialiasedDrawing = true;
            // Starts in pan mode; the call to ResetSelectedMapControlItem at the end therefore
            // highlights index 1.
            esriMap.MapAction = _mapActionProvider.GetMapAction<PanMapAction>();
            esriMap.MapLayers.Add(new USExtentLayer());

            // The display has no connection until SetGpsConnection supplies one.
            _gpsDisplay = new GpsDisplay { Map = esriMap, ShowTrail = false, AutoPan = true }; 

            var preferences = Runner.NinjectKernel.Get<Preferences>();
            // Feet gives US customary units; any other unit gives metric.
            esriMap.ScaleBar.UnitSystem = (preferences.MeasureUnit == MeasureUnit.Feet ? ScaleBarUnitSystem.USCustomary : ScaleBarUnitSystem.Metric);

            ResetSelectedMapControlItem();
        }

        private void MapViewFormLoad(object sender, EventArgs e)
        {
            ForcePortrait();
        }

        private void OnCloseMenuItemClick(object sender, EventArgs e)
        {
            Close();
        }

        private void OnDisableEditModeButtonClick(object sender, EventArgs e)
        {
            UpdateEditEnabledState(false);
            // Clearing the saved flag stops RestorePreviousMapAction from switching edit mode back
            // on. Passing -1 then clears the part button selection.
            _previousEditEnabled = false;
            RestorePreviousMapAction();
            SetActivePartTypeIndex(-1);
        }

        private void OnFieldGuideClick(object sender, EventArgs e)
        {
            try
            {
                // Any failure to launch the field guide is shown in a message box instead of being
                // thrown.
                System.Diagnostics.Process.Start(Locations.MobileFieldGuide, null);
            }
            catch (Exception exception)
            {
                MessageBox.Show(exception.Message);
            }
        }

        private void OnGpsConnectionClosed(object sender, EventArgs e)
        {
            // Invoke is used because the connection may raise this event off the form's thread;
            // the same holds for the opened handler.
            Invoke((Action) (()=>{toggleGps.Text = "Enable GPS";}));
        }

        private void OnGpsConnectionOpened(object sender, EventArgs e)
        {
            Invoke((Action)(() => { toggleGps.Text = "Disable GPS";}));
        }

        private void OnGpsToggleClick(object sender, EventArgs e)
        {
            // The toggle does nothing when no MapViewController is attached.
            var controller = Controller as MapViewController;
            if (controller != null)
                controller.ToggleGpsConnection();
        }

        private void OnMapMouseUp(object sender, MapMouseEventArgs e)
        {
            var controller = Controller as MapViewController;

            // Selection takes priority but applies only outside edit and navigate mode. Otherwise
            // a tap does something only in edit mode: it adds a part when the controller allows
            // it, or else shows the GPS prompt. In navigate mode alone a tap has no effect.
            if (SelectEnabled && !(_inEditMode || _inNavigateMode))
            {
                if (controller != null)
                    controller.SelectPartOnMap(new Point(e.X, e.Y), esriMap);
                return;
            }
            if (!_inEditMode)
                return;

            if (controller != null)
            {
                if (controller.CanAddPart())
                    controller.AddNewPart();
                else
                {
                    ShowOkPrompt("Please connect to the gps receiver before adding parts.", "GPS Connection Required");
                }
            }

            
        }

        private void OnMapToolbarItemClicked(object sender, EventArgs e)
        {
            // Edit mode is always left first. Only the Select tool (case 0) also leaves navigate
            // mode.
            UpdateEditEnabledState(false);
            switch (mapToolbar.SelectedIndex)
            {
                case 0:
                    esriMap.MapAction = _mapActionProvider.GetMapAction<DummyMapAction>();
                    SelectEnabled = true;
                    UpdateNavigateEnabledState(false);
                    break;
                case 1:
                    esriMap.MapAction = _mapActionProvider.GetMapAction<PanMapAction>();
                    SelectEnabled = false;
                    break;
                case 2:
                    esriMap.MapAction = _mapActionProvider.GetMapAction<ZoomInMapAction>();
                    SelectEnabled = false;
                    break;
                case 3:
                    esriMap.MapAction = _mapActionProvider.GetMapAction<ZoomOutMapAction>();
                    SelectEnabled = false;
                    break;
                case 4:
                    // Cases 4 and 5 keep the current map action, so the call to
                    // ResetSelectedMapControlItem below moves the highlight back to the active
                    // tool.
                    ZoomMapToExtent();
                    break;
                case 5:
                    var controller = Controller as MapViewController;
                    if (controller != null)
                        controller.ShowLayerVisibilityForm();
                    break;
                case 6:
                    break;
            }
            ResetSelectedMapControlItem();
        }

        private void OnPartToolbarItemEntered(object sender, EventArgs e)
        {
            var controller = Controller as MapViewController;
            if (controller == null)
                return;
            // A GPS connection is required even to open the part browser.
            var gpsConnectionAvailable = controller.CanAddPart();
            if (!gpsConnectionAvailable)
            {
                ShowOkPrompt("Please connect to the gps receiver before adding parts.", "GPS Connection Required");
                return;
            }

            var partTypeSelectedIndex = partToolbar.SelectedIndex;

            // Index 4 is PartsListButton; it closes any open pick list, leaves navigate mode and
            // opens the browser.
            if (partTypeSelectedIndex == 4)
            {
                if (_partPickListVisible)
                    HidePartPickList();
                UpdateNavigateEnabledState(false);

                controller.ShowPartBrowser();
                return;
            }
            UpdateEditEnabledState(false);
            // Tapping the button whose list is open just closes it; tapping another button closes
            // that list and opens the new one.
            if (_partPickListVisible)
            {
                HidePartPickList();
                if (partToolbar.SelectedIndex == _visiblePartTypeIndex)
                    return;
            }
            partTypeSelectedIndex = partToolbar.SelectedIndex;
            if (partTypeSelectedIndex == -1)
                return;
            // Buttons beyond the number of loaded selector items are ignored.
            if (_partTypeSelectorItems.Count <= partTypeSelectedIndex)
                return;

            var partType = _partTypeSelectorItems[partTypeSelectedIndex];
            ShowPartPickList(partType.PartDescriptions);
            _visiblePartTypeIndex = partToolbar.SelectedIndex;
        }

        /// <summary>
        /// Warning!
        /// This event name is misleading. It is actually the partPickList's
        /// SelectedIndexChanged event and has nothing to do with details
        /// views.
        /// </summary>
        private void OnPartsDetailedSelectionSelectedIndexChanged(object sender, EventArgs e)
        {
            // Passes the button index and the description index; picking the second description
            // under the first button calls SelectPart(0, 1). The list is hidden after any change,
            // including a cleared selection.
            var partTypeIndex = partToolbar.SelectedIndex;
            if (partTypeIndex != -1)
            {
                var partDescriptionIndex = partPickList.SelectedIndex;
                if (partDescriptionIndex != -1)
                    ((MapViewController) Controller).SelectPart(partTypeIndex, partDescriptionIndex);
            }

            partPickList.SendToBack();
            _partPickListVisible = false;
        }

        private void ResetSelectedMapControlItem()
        {
            // MapAction must be non-null here. DummyMapAction maps to 0 when selection is on and
            // to -1 otherwise, and any action type not listed also gives -1.
            var activeMapActionType = esriMap.MapAction.GetType();
            if (activeMapActionType == typeof(DummyMapAction))
            {
                if (SelectEnabled)
                    mapToolbar.SelectedIndex = 0;
                else
                    mapToolbar.SelectedIndex = -1;
            }
            else if (activeMapActionType == typeof(PanMapAction))
                mapToolbar.SelectedIndex = 1;
            else if (activeMapActionType == typeof(ZoomInMapAction))
                mapToolbar.SelectedIndex = 2;
            else if (activeMapActionType == typeof(ZoomOutMapAction))
                mapToolbar.SelectedIndex = 3;
            else
                mapToolbar.SelectedIndex = -1;
        }

        private void ShowPartPickList(IEnumerable<string> items)
        {
            // Replaces the earlier descriptions, then brings the list in front of the other
            // controls.
            partPickList.Items.Clear();
            foreach (var item in items)
                partPickList.Items.Add(item);
            partPickList.BringToFront();
            _partPickListVisible = true;
        }

        private void StartCollectingCurrentLocation()
        {
            // The start and stop helpers do nothing when no MapViewController is attached.
            var controller = Controller as MapViewController;
            if (controller != null)
                controller.StartCollectingPoints();
        }

        private void StopCollectingCurrentLocation()
        {
            var controller = Controller as MapViewController;
            if (controller != null)
                controller.StopCollectingPoints();
        }

        private void ZoomMapToExtent()
        {
            var controller = Controller as MapViewController;
            if (controller != null)
                controller.ZoomToProjectExtent();
        }

        /// <summary>
        /// The IMapView close goes through the form's own Close.
        /// </summary>
        void IMapView.Close()
        {
            Close();
        }
    }
}
