using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.CatalogServices
{
    /// <summary>
    /// Represents a generic service within a catalog.
    /// </summary>
    public class ServiceInfo
    {
        /// <summary>
        /// Initializes a new instance of the ServiceInfo class.
        /// </summary>
        /// <param name="name">The name of the service.</param>
        /// <param name="url">The url where the service is located.</param>
        public ServiceInfo(string name, string url)
        {
            // A service created this way always reports ServiceInfoType.Service. ServerType stays
            // null until set.
            Name = name;
            Url = url;
            ServiceType = ServiceInfoType.Service;
        }

        /// <summary>
        /// Leaves every property at its default, including ServiceType at the enum's default value.
        /// </summary>
        internal ServiceInfo()
        {
        }

        /// <summary>
        /// Represents the name of the service.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Represents the type of service the member is describing.
        /// </summary>
        public ServiceInfoType ServiceType { get; protected set; }

        /// <summary>
        /// Represents the type of server which returned this service information.
        /// </summary>
        public string ServerType { get; set; }

        /// <summary>
        /// Represents the url where the service is located.
        /// </summary>
        public string Url { get; set; }
    }

    /// <summary>
    /// Represents a folder as defined by a file system catalog service.
    /// </summary>
    public sealed class ServiceFolder : ServiceInfo
    {
        /// <summary>
        /// Initializes a new instance of the ServiceFolder class.
        /// </summary>
        /// <param name="name">The name of the folder.</param>
        /// <param name="url">The url where the folder is located.</param>
        public ServiceFolder(string name, string url) : base(name, url)
        {
            // Services starts as an empty list, so a new folder never has null here. Only this
            // assembly can replace it.
            Services = new List<ServiceInfo>();
            // Overrides the Service type that the base constructor has already set.
            ServiceType = ServiceInfoType.Folder;
        }

        /// <summary>
        /// A collection of ServiceInfo objects which define any services contained within this folder.
        /// </summary>
        public IList<ServiceInfo> Services { get; internal set; }
    }
}
