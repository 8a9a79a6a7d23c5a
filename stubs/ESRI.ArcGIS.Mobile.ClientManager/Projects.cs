// Stand-in for the project-management library (host library of the project-editor window, 030):
// the project document, its package item info and validation, the project's data sources and
// the package controllers that open, save, download and upload projects, with the members the
// window calls. Nothing here runs (the window is WPF); the host library is not rebuilt.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO.Packaging;
using ESRI.ArcGIS.Mobile.Client;
using ESRI.ArcGIS.Mobile.ClientManager;
using ESRI.ArcGIS.Mobile.ClientManager.Models;
using ESRI.ArcGIS.Mobile.ClientManager.Models.MapLayerModels;

namespace ESRI.ArcGIS.Mobile.Client
{
    /// <summary>
    /// A mobile project. It stands in this namespace because both windows see it here.
    /// </summary>
    public class ProjectDocument
    {
        public string Name { get; set; }
        public EditStatus Status { get; set; }
        public PackageItemInfo ItemInfo { get; set; }
        public bool IsOpen { get; set; }
        public bool IsDataPreCached { get; set; }
        public bool ShowAreaOfInterest { get; set; }
        public Collection<object> AreaOfInterests { get; set; }
        public ObservableCollection<MapLayerModel> BaseMapLayerModels { get; set; }
        public ObservableCollection<OperationalMapLayerModel> OperationMapLayerModels { get; set; }
        public Dictionary<string, ValidationMessage> ValidationResult { get; set; }

        /// <summary>
        /// Every call throws NotImplementedException in this stub, whatever the template, while the
        /// library's method returns a ProjectDocument.
        /// </summary>
        public static ProjectDocument CreateNewProject(string template)
        {
            throw new NotImplementedException();
        }

        public void Open()
        {
        }

        public void Close(bool discardChanges)
        {
        }

        public bool ValidateProject()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Throws NotImplementedException in this stub instead of returning the list of map layer
        /// models that the library's method gives.
        /// </summary>
        public IList<MapLayerModel> ValidateDataSources()
        {
            throw new NotImplementedException();
        }
    }
}

namespace ESRI.ArcGIS.Mobile.ClientManager
{
    public class PackageItemInfo : ICloneable
    {
        public string Title { get; set; }
        public string GUID { get; set; }

        public object Clone()
        {
            return MemberwiseClone();
        }
    }

    public class ValidationMessage
    {
        public int Code { get; set; }
    }

    public class UserCredentials
    {
        public bool UseLoggedInNetworkCredential { get; set; }

        public UserCredentials Clone()
        {
            return (UserCredentials)MemberwiseClone();
        }
    }

    public interface IProjectPackageController
    {
        ProjectDataSource DataSource { get; set; }
        UserCredentials UserCredential { get; set; }
        ProjectDocument Open();
        void Save(ProjectDocument document, CompressionOption compressionOption);
    }

    public interface IOnlineProjectController
    {
        UserCredentials UserCredential { get; set; }
        bool DownloadItem(string itemId, string folder, string fileName);
        string UploadItem(string fileName, string folder, PackageItemInfo itemInfo);
    }

    public class LocalProjectPackage : IProjectPackageController
    {
        public LocalProjectPackage(ProjectDataSource dataSource)
        {
            DataSource = dataSource;
        }

        public ProjectDataSource DataSource { get; set; }
        public UserCredentials UserCredential { get; set; }

        /// <summary>
        /// Opening a local package throws NotImplementedException in this stub, where the library's
        /// controller returns a ProjectDocument.
        /// </summary>
        public ProjectDocument Open()
        {
            throw new NotImplementedException();
        }

        public void Save(ProjectDocument document, CompressionOption compressionOption)
        {
            throw new NotImplementedException();
        }
    }

    public class WebProjectPackage : IProjectPackageController, IOnlineProjectController
    {
        public ProjectDataSource DataSource { get; set; }
        public UserCredentials UserCredential { get; set; }

        public ProjectDocument Open()
        {
            throw new NotImplementedException();
        }

        public void Save(ProjectDocument document, CompressionOption compressionOption)
        {
            throw new NotImplementedException();
        }

        public bool DownloadItem(string itemId, string folder, string fileName)
        {
            throw new NotImplementedException();
        }

        public string UploadItem(string fileName, string folder, PackageItemInfo itemInfo)
        {
            throw new NotImplementedException();
        }
    }

    public enum ArcGISProjectSubtype
    {
        ArcGISOnline,
        Portal
    }

    public class ArcGISOnlineProjectPackage : WebProjectPackage
    {
        public ArcGISProjectSubtype ArcGISProjectSubtype { get; set; }
    }

    public class ContentItem
    {
        public string ID { get; set; }
        public string Item { get; set; }
        public string ParentFolder { get; set; }
    }

    public interface IOnlineProjects
    {
        IOnlineProjectController PackageController { get; set; }
        bool IsReadOnly { get; set; }
        ContentItem SelectedItem { get; set; }
    }

    public class ProjectHistoryCollection : Collection<ProjectDataSource>
    {
    }

    /// <summary>
    /// The tile caches of local projects, by project and resource path.
    /// </summary>
    public class ProjectLocalCacheResources : Dictionary<string, Dictionary<string, string>>
    {
        private static readonly ProjectLocalCacheResources s_instance = new ProjectLocalCacheResources();

        public static ProjectLocalCacheResources Instance
        {
            get { return s_instance; }
        }

        public void Save()
        {
        }
    }
}

namespace ESRI.ArcGIS.Mobile.ClientManager.Models
{
    public enum EditStatus
    {
        Open,
        NewProject
    }

    public enum CacheStatus
    {
        NotPreCached
    }

    public class ProjectDataSource : ICloneable
    {
        public string Name { get; set; }
        public string ResourceLocation { get; set; }
        public bool IsSelected { get; set; }

        public object Clone()
        {
            return MemberwiseClone();
        }
    }

    public class ProjectDataSourceCollection : ObservableCollection<ProjectDataSource>
    {
    }

    public class FileDataSource : ProjectDataSource
    {
    }

    public class WebDataSource : ProjectDataSource
    {
    }

    public class ArcGISOnlineDataSource : ProjectDataSource
    {
    }
}
