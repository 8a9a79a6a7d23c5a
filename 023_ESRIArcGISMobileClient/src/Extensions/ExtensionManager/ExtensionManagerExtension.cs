using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Client;
using ESRI.ArcGIS.Mobile.Extensions;

namespace ESRI.ArcGIS.Mobile.Client.Extensions.ExtensionManager
{
    /// <summary>
    /// 
    /// </summary>
    public class ExtensionManagerExtension : ProjectExtension
    {
        /// <summary>
        /// 
        /// </summary>
        protected internal override void Initialize() { }

        /// <summary>
        /// 
        /// </summary>
        protected internal override void OnOwnerInitialized() { }

        /// <summary>
        /// 
        /// </summary>
        protected internal override void Uninitialize() { }       
    }
}
