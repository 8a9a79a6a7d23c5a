using ESRI.ArcGIS.Mobile;
using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile.CatalogServices
{
    /// <summary>
    /// Abstract, so a derived type supplies the token logic.
    /// </summary>
    public abstract class TokenGenerator
    {
        public TokenGenerator() { }
    }
}
