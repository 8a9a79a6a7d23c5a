using System;
using System.Windows.Forms;

using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using System.Reflection;

namespace ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.Locators
{
	#region AddressResult Class

    /// <summary>
    /// Address results as a result for reverse geocoding.
    /// </summary>
    public class AddressResult
	{
        #region Constructors

        /// <summary>
        /// Creates a new instance of the AddressResult class.
        /// </summary>
		public AddressResult()
		{
		}

        #endregion

        #region Properties

        /// <summary>
        /// The AddressLocation of the AddressResult.
        /// </summary>
		public AddressLocation Address
		{
			// The setter is internal, so only this assembly fills in results; callers see them
			// read-only.
			get;
			internal set;
		}

        /// <summary>
        /// The Location of the AddressResult.
        /// </summary>
		public Coordinate Location
		{
			get;
			internal set;
		}

        #endregion
	}

	#endregion


	#region LocatorService Class

    /// <summary>
    /// Object used to call geocode and reverse geocode services.
    /// </summary>
    public class LocatorService
	{
        #region Constructors

        /// <summary>
        /// Creates a new instance of the LocatorService class.
        /// </summary>
		public LocatorService(string geoCodeServiceUrl, string reverseGeocodeServiceUrl)
		{
		}

        #endregion

        #region Properties

        /// <summary>
        /// Geocode service URL.
        /// </summary>
		public string GeoCodeServiceUrl
		{
			set {}
		}

        /// <summary>
        /// Reverse geocode service URL.
        /// </summary>
		public string ReverseGeoCodeServiceUrl
		{
			set {}
		}

        #endregion

	}

	#endregion
}
namespace System.Reflection
{
    /// <summary>
    /// Declares a string Version with a getter.
    /// </summary>
    public class AssemblyFileVersionAttribute : Attribute
    {
        public string Version { get; }
    }
}
