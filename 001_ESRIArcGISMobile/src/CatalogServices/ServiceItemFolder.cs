using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.CatalogServices
{
	/// <summary>
	/// Represents a folder within a folder containing Mobile Service's. The folder contains a <see cref="IList{T}.ServiceItemInfo"/> property.
	/// </summary>
	public sealed class ServiceItemFolder : ServiceItemInfo
	{
		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="name">The name of the folder.</param>
		/// <param name="url">The url of the folder.</param>
		public ServiceItemFolder(string name, string url) : base(name, url)
		{
			// Services starts as an empty list rather than null. ServiceType is always Folder,
			// which lets callers tell folders apart from services.
			Services = new List<ServiceItemInfo>();
			ServiceType = ServiceInfoType.Folder;
		}

		/// <summary>
		/// Gets or sets the Collection of <see cref="ServiceItemInfo"/> services.
		/// </summary>
		/// <value>The collection of <see cref="ServiceItemInfo"/> services .</value>
		public IList<ServiceItemInfo>  Services { get; internal set; }
	}
}
