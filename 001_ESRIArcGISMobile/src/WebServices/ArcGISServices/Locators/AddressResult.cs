using System.Web.Services;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.Locators
{
    /// <summary>
    /// Contains the results of an address location.
    /// </summary>
    public class AddressResult
    {
        /// <summary>
        /// Gets the address of the address location result.
        /// </summary>
        public AddressLocation Address { get; internal set; }

        /// <summary>
        /// Gets the location of the address location result.
        /// </summary>
        public Coordinate Location { get; internal set; }
    }
}
