// Stand-in for the project-management library (host library of the project-editor window, 030):
// its application object, utilities, busy indicator, folder picker, extensions, windows and
// controls, with the members the window calls. Nothing here runs (the window is WPF); the host
// library is not rebuilt.
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Packaging;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using ESRI.ArcGIS.Mobile.Client;
using ESRI.ArcGIS.Mobile.ClientManager.Models.MapLayerModels;

namespace ESRI.ArcGIS.Mobile.ClientManager
{
    public class MobileProjectApplication
    {
        private static readonly MobileProjectApplication s_current = new MobileProjectApplication();

        public static MobileProjectApplication Current
        {
            get { return s_current; }
        }

        public string Title { get; set; }
        public string TitleToolTip { get; set; }
        public ImageSource TitleImage { get; set; }
    }

    public static class Utility
    {
        public static string ProjectNameDescription { get { return "Mobile project"; } }
        public static string ServerQueryTypeName { get { return "Mobile project package"; } }

        /// <summary>
        /// Every method of Utility throws NotImplementedException, so any call fails at run time
        /// instead of doing the library's work. Only the two name properties answer, and they give
        /// fixed text.
        /// </summary>
        public static void CreateEventLogSource() { throw new NotImplementedException(); }
        public static void LogEvent(Exception exception, EventLogEntryType type) { throw new NotImplementedException(); }
        public static bool CheckForWebServiceSecurity(Exception exception) { throw new NotImplementedException(); }
        public static bool CheckForTokenSecurity(Exception exception) { throw new NotImplementedException(); }
        public static bool CheckForFileNotFound(Exception exception) { throw new NotImplementedException(); }
        public static string GetCultureSubDirectoryPath(string path) { throw new NotImplementedException(); }
        public static void SetProjectExtent(ProjectDocument document, bool show) { throw new NotImplementedException(); }
        public static void CopyDirectory(DirectoryInfo source, DirectoryInfo destination) { throw new NotImplementedException(); }
        public static void Compress(string source, string packageFile, CompressionOption compressionOption) { throw new NotImplementedException(); }
        public static string Decompress(string packageFile, string destination) { throw new NotImplementedException(); }
        public static PackageItemInfo GetPackageItemInfo(string itemInfoFile) { throw new NotImplementedException(); }
        public static string ExtractTilePackage(string tilePackage, string destination) { throw new NotImplementedException(); }
        public static TileCacheMapLayerModel GetTileCacheMapLayerModel(string mapFile) { throw new NotImplementedException(); }
    }

    public class JsonException : Exception
    {
    }

    public class Throbber
    {
        private static readonly Throbber s_instance = new Throbber();

        public static Throbber Instance
        {
            get { return s_instance; }
        }

        /// <summary>
        /// SetBusy and SetNotBusy have empty bodies, so no busy state is ever shown.
        /// </summary>
        public void SetBusy()
        {
        }

        public void SetNotBusy()
        {
        }
    }

    public static class BrowseFolder
    {
        public static string SelectFolder(string title, string initialPath, IntPtr owner) { throw new NotImplementedException(); }
    }

    public class LoginControl : UserControl
    {
        public UserCredentials Credentials { get; set; }
    }

    public class LoginWindow : Window
    {
        public LoginControl loginControl = new LoginControl();

        public LoginWindow(UserCredentials credentials)
        {
            loginControl.Credentials = credentials;
        }
    }

    public class TokenCredentialWindow : Window
    {
        public LoginControl loginControl = new LoginControl();

        public TokenCredentialWindow(UserCredentials credentials)
        {
            loginControl.Credentials = credentials;
        }
    }

    public class SharingControl : UserControl
    {
        public void Save(string folder, string item) { throw new NotImplementedException(); }
    }

    public class ArcGISOnlineProjectsWindow : Window, IOnlineProjects
    {
        public IOnlineProjectController PackageController { get; set; }
        public bool IsReadOnly { get; set; }
        public ContentItem SelectedItem { get; set; }
        public SharingControl Sharing { get; set; }
    }

    public class ArcGISServerProjectsWindow : Window, IOnlineProjects
    {
        public IOnlineProjectController PackageController { get; set; }
        public bool IsReadOnly { get; set; }
        public ContentItem SelectedItem { get; set; }
    }

    public class ArcGISPortalSettingWindow : Window
    {
    }

    public class ProjectPropertiesWindow : Window
    {
        /// <summary>
        /// The constructor ignores its argument, as the GpsCollectionSettings and
        /// AddMapLayersWindow constructors below ignore theirs.
        /// </summary>
        public ProjectPropertiesWindow(PackageItemInfo itemInfo)
        {
        }

        public bool IsForcedToOpen { get; set; }
        public bool IsNew { get; set; }
    }

    public class SettingsWindow : Window
    {
    }

    public class AboutWindow : Window
    {
    }

    public class GpsCollectionSettings : Window
    {
        public GpsCollectionSettings(ProjectDocument document)
        {
        }
    }

    public class PrePackageDataWindow : Window
    {
        public ProjectDocument SelectedDocument { get; set; }
    }

    public class AddMapLayersWindow : Window
    {
        public AddMapLayersWindow(ProjectDocument document, MapLayerModelType modelType, bool serverLayers, IOnlineProjectController controller)
        {
        }
    }
}

namespace ESRI.ArcGIS.Mobile.ClientManager.Controls
{
    public class StartupPage : UserControl
    {
    }

    public class ProjectDocumentEditor : UserControl
    {
        public ProjectDocument SelectedProject { get; set; }
        public ICommand AddLayers { get; set; }
        public ICommand ProjectProperties { get; set; }

        public void ValidateProject() { throw new NotImplementedException(); }
    }

    public class RepairDatasources : UserControl
    {
    }
}

namespace ESRI.ArcGIS.Mobile.ClientManager.Extensions
{
    public static class ExtensionsController
    {
        public static bool CreateExtensions() { throw new NotImplementedException(); }
    }

    public interface IGPSSettingMenu
    {
        bool DisableGpsSettings { get; }
    }

    public class ApplicationExtensions
    {
        private static readonly ApplicationExtensions s_instance = new ApplicationExtensions();

        public static ApplicationExtensions Instance
        {
            get { return s_instance; }
        }
    }
}
