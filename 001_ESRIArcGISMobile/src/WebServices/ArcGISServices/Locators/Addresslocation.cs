/*
 * Holds the parts of a postal address as plain settable strings, with no checks on their values.
 */
using System.Web;
using System.Web.Services;
using System.Xml.Serialization;
using System.ComponentModel.Design.Serialization;

namespace ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.Locators
{
    public class AddressLocation
    {
		/// <summary>
		/// Every field is null until its property is set, and the properties store and return
		/// values unchanged.
		/// </summary>
		private string address;
		private string city;
		private string state;
		private string zip;
		private string zip4;
		private string country;

        public string Address
        {
            get { return address; }
            set { address = value; }
        }
        public string City
        {
            get { return city; }
            set { city = value; }
        }
        public string State
        {
            get { return state; }
            set { state = value; }
        }
        public string Zip
        {
            get { return zip; }
            set { zip = value; }
        }
        public string Zip4
        {
            get { return zip4; }
            set { zip4 = value; }
        }
        public string Country
        {
            get { return country; }
            set { country = value; }
        }
    }
}
