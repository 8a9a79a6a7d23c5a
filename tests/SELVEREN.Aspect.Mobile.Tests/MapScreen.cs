using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;
using Point = System.Drawing.Point;
using Ninject;
using Resco.Controls.CommonControls;
using SELVEREN.Aspect.DataStorage.SqlCe.Catalog;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Mobile.ArcGIS;
using SELVEREN.Aspect.Mobile.UI.Controllers;
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.Aspect.Mobile.ViewModels;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Licensing;
using SELVEREN.Common.Serialization;
using Timer = System.Windows.Forms.Timer;

namespace SELVEREN.Aspect.Mobile.Tests
{
    /// <summary>
    /// The map screen as the main menu opens it on a new project: the program's preferences and
    /// handheld catalog loaded, the project in the program's project manager, the form shown.
    /// </summary>
    internal sealed class MapScreen : IDisposable
    {
        public readonly ProjectManager Projects = Runner.NinjectKernel.Get<ProjectManager>();
        public RecordingMapViewForm Form;
        public MapViewController Controller;

        /// <param name="gpsPort">The GPS port of the preferences (a file of NMEA sentences when ESRIGPS_port names one).</param>
        public MapScreen(string gpsPort = "COM9")
        {
            // The main menu reads the preferences (GPS port, collection settings) when it is made.
            Directory.CreateDirectory(Locations.Settings);
            var preferences = Preferences.Default;
            preferences.GpsConnectionSettings.PortName = gpsPort;
            preferences.Serialize(new XmlSerializer<Preferences>(), Locations.PreferencesPath);
            GC.KeepAlive(ViewModelLocator.MainMenu);
            LoadHandheldCatalog();

            if (Directory.Exists(Locations.ActiveProjectDirectory))
                Directory.Delete(Locations.ActiveProjectDirectory, true);
            var info = ProjectInfo.New();
            info.Name = "North Field";
            info.Location = "Farm 7";
            info.CreatedBy = "Ann";
            ProjectFactory.CreateProject(info, StorageEngine.SqlCe);
            Projects.LoadProject(ProjectFactory.GetProject(info, StorageEngine.SqlCe));
            Open();
        }

        private void Open()
        {
            Form = new RecordingMapViewForm();
            Controller = new MapViewController(Form.Map, Runner.NinjectKernel.Get<LicenseProvider<AspectLicense>>());
            Controller.View = Form;
            Form.Show();
            Application.DoEvents();
        }

        /// <summary>Closes the map screen and opens it again on the project.</summary>
        public void Reopen()
        {
            Controller.Dispose();
            Form.Dispose();
            Open();
        }

        /// <summary>Stores a point part as the part workflow saves it, with its label.</summary>
        public SpatialFeature AddPart(string partType, string label, double x, double y)
        {
            var type = Storage.GetFeatureLayer(new LayerKey(partType, ReservedGuids.HandheldPartsCatalog))
                       ?? new SpatialFeatureType(partType, GeometryType.Point, ReservedGuids.HandheldPartsCatalog) { IsNew = true };
            var feature = new SpatialFeature(type, Key.Empty, new ESRI.ArcGIS.Mobile.Geometries.Point(x, y));
            feature.Save(Storage);
            feature.SaveLabel(Storage, new FeatureLabel { Text = label });
            return feature;
        }

        /// <summary>
        /// Puts a cached basemap in the project's folder and opens the map screen again, until the
        /// basemap is on: an exploded cache of one 256 pixel red tile, 1 map unit a pixel, from
        /// (0, 744) to (256, 1000).
        /// </summary>
        public bool AddCachedBasemap()
        {
            var basemap = Path.Combine(new SynchableItemLocatorService<ProjectInfo>().GetItemDirectoryPath(
                Locations.ActiveProjectDirectory, Storage.GetProjectInfo().Id), Locations.BasemapFolderName);
            var row = Path.Combine(basemap, "_alllayers", "L00", "R00000000");
            Directory.CreateDirectory(row);
            using (var tile = new Bitmap(256, 256))
            using (var graphics = Graphics.FromImage(tile))
            {
                graphics.Clear(Color.Red);
                tile.Save(Path.Combine(row, "C00000000.png"), System.Drawing.Imaging.ImageFormat.Png);
            }
            File.WriteAllText(Path.Combine(basemap, "conf.cdi"), "<EnvelopeN><XMin>0</XMin><YMin>744</YMin><XMax>256</XMax><YMax>1000</YMax></EnvelopeN>");
            File.WriteAllText(Path.Combine(basemap, "conf.xml"), "<CacheInfo><TileCacheInfo><SpatialReference><WKID>102100</WKID></SpatialReference>" +
                "<TileOrigin><X>0</X><Y>1000</Y></TileOrigin><TileCols>256</TileCols><TileRows>256</TileRows><DPI>96</DPI><LODInfos>" +
                "<LODInfo><LevelID>0</LevelID><Scale>3779.5275590551</Scale><Resolution>1</Resolution></LODInfo></LODInfos></TileCacheInfo>" +
                "<TileImageInfo><CacheTileFormat>PNG</CacheTileFormat></TileImageInfo>" +
                "<CacheStorageInfo><StorageFormat>esriMapCacheStorageModeExploded</StorageFormat></CacheStorageInfo></CacheInfo>");
            Reopen();
            return Ui.PumpUntil(() => Layers.BasemapLayers.Count == 1);
        }

        public ProjectStorage Storage
        {
            get { return Projects.CurrentProject.Storage; }
        }

        public MapLayerManager Layers
        {
            get { return Ui.Field<MapLayerManager>(Controller, "_layerManager"); }
        }

        /// <summary>The handheld catalog as the program makes it on its first run.</summary>
        public static CatalogManager LoadHandheldCatalog()
        {
            var catalogManager = Runner.NinjectKernel.Get<CatalogManager>();
            catalogManager.UnloadCurrentCatalog();
            if (Directory.Exists(Locations.ActiveCatalogsDirectory))
                Directory.Delete(Locations.ActiveCatalogsDirectory, true);
            var catalog = new CatalogInfo(ReservedGuids.HandheldPartsCatalog) { Name = "Custom Catalog", CreatedBy = "Aspect" };
            CatalogFactory.CreateCatalog(catalog, StorageEngine.SqlCe);
            catalogManager.RefreshCatalogs();
            catalogManager.LoadPartCatalog(CatalogFactory.GetCatalog(catalog, StorageEngine.SqlCe));
            new CustomCatalogDefaultLoader(catalogManager.CurrentCatalog.Storage).LoadData();
            return catalogManager;
        }

        public void Dispose()
        {
            Controller.Dispose();
            Form.Dispose();
            Projects.UnloadCurrentProject();
        }
    }

    /// <summary>
    /// The map screen's form with its context menu and yes/no prompts answered by the test: Mono
    /// runs a context menu in a loop of its own that no test code reaches.
    /// </summary>
    internal sealed class RecordingMapViewForm : MapViewForm, IMapView
    {
        public ContextMenu ShownMenu;
        public readonly List<string> Prompts = new List<string>();

        void IMapView.ShowContextMenu(ContextMenu contextMenu, Point screenPoint)
        {
            ShownMenu = contextMenu;
        }

        DialogResult IUserNotifiable.ShowYesNoPrompt(string message, string caption)
        {
            Prompts.Add(message);
            return DialogResult.Yes;
        }
    }

    /// <summary>Input as the controls receive it, and the program's private parts the tests read.</summary>
    internal static class Ui
    {
        public static T Field<T>(object owner, string name)
        {
            var type = owner.GetType();
            while (type.GetField(name, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.DeclaredOnly) == null)
                type = type.BaseType;
            return (T)type.GetField(name, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.DeclaredOnly).GetValue(owner);
        }

        private static void Mouse(Control control, string handler, Point point)
        {
            typeof(Control).GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance, null, new[] { typeof(MouseEventArgs) }, null)
                .Invoke(control, new object[] { new MouseEventArgs(MouseButtons.Left, 1, point.X, point.Y, 0) });
        }

        public static void Drag(Control control, params Point[] points)
        {
            Mouse(control, "OnMouseDown", points[0]);
            foreach (var point in points.Skip(1))
                Mouse(control, "OnMouseMove", point);
            Mouse(control, "OnMouseUp", points[points.Length - 1]);
        }

        public static void Tap(Control control, int x, int y)
        {
            Drag(control, new Point(x, y));
        }

        /// <summary>Taps the item of a toolbar (a private field of the form) by its position.</summary>
        public static void Tap(object form, string toolbar, int item)
        {
            var bar = Field<ToolbarControl>(form, toolbar);
            var bounds = (Rectangle[])typeof(ToolbarControl).GetMethod("LayoutItems", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(bar, null);
            var center = new Point(bounds[item].X + bounds[item].Width / 2, bounds[item].Y + bounds[item].Height / 2);
            Mouse(bar, "OnMouseUp", center);
        }

        /// <summary>Chooses a menu item (a private field of the form).</summary>
        public static void Choose(object form, string menuItem)
        {
            Field<MenuItem>(form, menuItem).PerformClick();
        }

        /// <summary>Runs the UI thread's messages until the condition holds (GPS events are invoked onto it).</summary>
        public static bool PumpUntil(Func<bool> condition, int milliseconds = 10000)
        {
            var end = DateTime.Now.AddMilliseconds(milliseconds);
            while (!condition())
            {
                if (DateTime.Now > end)
                    return false;
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
            }
            return true;
        }
    }

    /// <summary>
    /// Answers the modal forms the program shows, in the order they show: each step runs on the
    /// first visible form of its type, found by a timer that ticks in the form's own loop. Message
    /// boxes are closed and their texts kept.
    /// </summary>
    internal sealed class Dialogs : IDisposable
    {
        private readonly Timer _timer = new Timer { Interval = 50 };
        private readonly Queue<KeyValuePair<Type, Action<Form>>> _steps = new Queue<KeyValuePair<Type, Action<Form>>>();
        public readonly List<string> Messages = new List<string>();
        private Exception _error;

        public Dialogs()
        {
            _timer.Tick += OnTick;
            _timer.Start();
        }

        public Dialogs When<TForm>(Action<TForm> step) where TForm : Form
        {
            _steps.Enqueue(new KeyValuePair<Type, Action<Form>>(typeof(TForm), form => step((TForm)form)));
            return this;
        }

        /// <summary>Fails with the first step that failed, or when a form the test waited for did not show.</summary>
        public void Check()
        {
            if (_error != null)
                throw new InvalidOperationException("A step on a form failed.", _error);
            if (_steps.Count > 0)
                throw new InvalidOperationException("No form " + _steps.Peek().Key.Name + " was shown.");
        }

        private void OnTick(object sender, EventArgs e)
        {
            foreach (var form in Application.OpenForms.Cast<Form>().Where(f => f.Visible).ToList())
            {
                if (form.GetType().FullName == "System.Windows.Forms.MessageBox+MessageBoxForm")
                {
                    Messages.Add(Ui.Field<string>(form, "msgbox_text"));
                    form.Close();
                    return;
                }
                if (_steps.Count > 0 && _steps.Peek().Key == form.GetType())
                {
                    // Run after the tick: a step that shows a form of its own needs the timer to
                    // tick in that form's loop.
                    var step = _steps.Dequeue().Value;
                    form.BeginInvoke((Action)(() =>
                    {
                        try
                        {
                            step(form);
                        }
                        catch (Exception exception)
                        {
                            _error = _error ?? exception;
                            form.Close();
                        }
                    }));
                    return;
                }
            }
        }

        public void Dispose()
        {
            _timer.Dispose();
        }
    }
}
