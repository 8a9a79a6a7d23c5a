// Stand-in for the project-management library's settings and texts (host library of the
// project-editor window, 030). The library's texts are not to be had: each text is its name.
using System.Collections.Specialized;
using System.Configuration;
using ESRI.ArcGIS.Mobile.ClientManager.Models;

namespace ESRI.ArcGIS.Mobile.ClientManager.Properties
{
    /// <summary>
    /// The user's settings of the project editor.
    /// </summary>
    public sealed class Custom : ApplicationSettingsBase
    {
        private static readonly Custom s_default = (Custom)Synchronized(new Custom());

        public static Custom Default
        {
            get { return s_default; }
        }

        [UserScopedSetting]
        public string UserDirectory
        {
            get { return (string)this["UserDirectory"]; }
            set { this["UserDirectory"] = value; }
        }

        [UserScopedSetting]
        public string ArcGISOnlinePortalUrl
        {
            get { return (string)this["ArcGISOnlinePortalUrl"]; }
            set { this["ArcGISOnlinePortalUrl"] = value; }
        }

        [UserScopedSetting]
        public string ArcGISOnlineContentServer
        {
            get { return (string)this["ArcGISOnlineContentServer"]; }
            set { this["ArcGISOnlineContentServer"] = value; }
        }

        [UserScopedSetting]
        public int ProjectHistoryCount
        {
            get { return (int)this["ProjectHistoryCount"]; }
            set { this["ProjectHistoryCount"] = value; }
        }

        [UserScopedSetting]
        public bool ClearHistory
        {
            get { return (bool)this["ClearHistory"]; }
            set { this["ClearHistory"] = value; }
        }

        [UserScopedSetting]
        public ProjectDataSourceCollection DocumentHistory
        {
            get { return (ProjectDataSourceCollection)this["DocumentHistory"]; }
            set { this["DocumentHistory"] = value; }
        }

        [UserScopedSetting]
        public ProjectDataSourceCollection ServerHistory
        {
            get { return (ProjectDataSourceCollection)this["ServerHistory"]; }
            set { this["ServerHistory"] = value; }
        }

        [UserScopedSetting]
        public ProjectDataSourceCollection ContentServerHistory
        {
            get { return (ProjectDataSourceCollection)this["ContentServerHistory"]; }
            set { this["ContentServerHistory"] = value; }
        }

        [UserScopedSetting]
        public ProjectHistoryCollection ProjectHistory
        {
            get { return (ProjectHistoryCollection)this["ProjectHistory"]; }
            set { this["ProjectHistory"] = value; }
        }

        [UserScopedSetting]
        public UserCredentials ProjectServerCredential
        {
            get { return (UserCredentials)this["ProjectServerCredential"]; }
            set { this["ProjectServerCredential"] = value; }
        }

        [UserScopedSetting]
        public UserCredentials ArcGISOnlineProjectCredential
        {
            get { return (UserCredentials)this["ArcGISOnlineProjectCredential"]; }
            set { this["ArcGISOnlineProjectCredential"] = value; }
        }

        [UserScopedSetting]
        public UserCredentials ArcGISOnlinePortalCredential
        {
            get { return (UserCredentials)this["ArcGISOnlinePortalCredential"]; }
            set { this["ArcGISOnlinePortalCredential"] = value; }
        }

        [UserScopedSetting]
        public UserCredentials ArcGISOnlineServicesCredential
        {
            get { return (UserCredentials)this["ArcGISOnlineServicesCredential"]; }
            set { this["ArcGISOnlineServicesCredential"] = value; }
        }

        [UserScopedSetting]
        public UserCredentials ArcGISServicesCredential
        {
            get { return (UserCredentials)this["ArcGISServicesCredential"]; }
            set { this["ArcGISServicesCredential"] = value; }
        }

        [UserScopedSetting]
        public StringCollection BasemapLocations
        {
            get { return (StringCollection)this["BasemapLocations"]; }
            set { this["BasemapLocations"] = value; }
        }
    }

    public static class Resources
    {
        public static string App_AddTileLayer { get { return "App_AddTileLayer"; } }

        public static string App_DownloadProjectTitle { get { return "App_DownloadProjectTitle"; } }

        public static string App_OpenProjectTitle { get { return "App_OpenProjectTitle"; } }

        public static string App_SaveProjectTitle { get { return "App_SaveProjectTitle"; } }

        public static string App_UploadProjectTitle { get { return "App_UploadProjectTitle"; } }

        public static string ApplicationTitle { get { return "ApplicationTitle"; } }

        public static string Basemap_Open_Title { get { return "Basemap_Open_Title"; } }

        public static string DocumentNotFoundError { get { return "DocumentNotFoundError"; } }

        public static string DocumentNotFoundErrorCaption { get { return "DocumentNotFoundErrorCaption"; } }

        public static string Exception { get { return "Exception"; } }

        public static string FeatureService_Packaging_Caption { get { return "FeatureService_Packaging_Caption"; } }

        public static string FeatureService_Packaging_Error { get { return "FeatureService_Packaging_Error"; } }

        public static string Folder_Overwrite_Message { get { return "Folder_Overwrite_Message"; } }

        public static string InvalidProjectname { get { return "InvalidProjectname"; } }

        public static string MainWindow_SaveChanges { get { return "MainWindow_SaveChanges"; } }

        public static string MainWindow_SaveDialog { get { return "MainWindow_SaveDialog"; } }

        public static string MapLayerExists { get { return "MapLayerExists"; } }

        public static string MenuItem_ExtractTilePackage { get { return "MenuItem_ExtractTilePackage"; } }

        public static string Message_SomeErrors { get { return "Message_SomeErrors"; } }

        public static string MobileCache_Hasedits { get { return "MobileCache_Hasedits"; } }

        public static string OpenError { get { return "OpenError"; } }

        public static string OpenErrorCaption { get { return "OpenErrorCaption"; } }

        public static string PreCache_Error { get { return "PreCache_Error"; } }

        public static string Project_Overwrite_Message { get { return "Project_Overwrite_Message"; } }

        public static string Project_Used_Message { get { return "Project_Used_Message"; } }

        public static string SaveCaption { get { return "SaveCaption"; } }

        public static string SaveError { get { return "SaveError"; } }

        public static string SaveErrorCaption { get { return "SaveErrorCaption"; } }

        public static string Select_Destination_Folder { get { return "Select_Destination_Folder"; } }

        public static string TaskOrExtensionFailedToLoad { get { return "TaskOrExtensionFailedToLoad"; } }

        public static string Tile_Package { get { return "Tile_Package"; } }

        public static string WarningCaption { get { return "WarningCaption"; } }
    }
}
