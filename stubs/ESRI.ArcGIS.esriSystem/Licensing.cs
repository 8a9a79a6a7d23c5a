// Stand-in for the desktop GIS's licence initializer and locale (host of the geoprocessing
// tools). No product licence is ever initialized here: the initializer reports none, and a
// product name is only known for an initialized product.
using System.Globalization;

namespace ESRI.ArcGIS.esriSystem
{
    public enum esriLicenseProductCode
    {
    }

    public interface IAoInitialize
    {
        esriLicenseProductCode InitializedProduct();
    }

    public interface ILicenseInformation
    {
        string GetLicenseProductName(esriLicenseProductCode product);
    }

    public class AoInitializeClass : IAoInitialize, ILicenseInformation
    {
        public esriLicenseProductCode InitializedProduct()
        {
            return default(esriLicenseProductCode);
        }

        public string GetLicenseProductName(esriLicenseProductCode product)
        {
            return string.Empty;
        }
    }

    public interface IArcGISLocale
    {
        int LangID { get; }
    }

    /// <summary>
    /// The locale the desktop runs in: the user interface culture.
    /// </summary>
    public class ArcGISLocaleClass : IArcGISLocale
    {
        public int LangID
        {
            get { return CultureInfo.CurrentUICulture.LCID; }
        }
    }
}
