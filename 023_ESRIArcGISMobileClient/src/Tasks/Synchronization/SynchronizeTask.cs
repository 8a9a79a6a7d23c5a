using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Client;
using ESRI.ArcGIS.Mobile.Client.Pages;

using ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.ServerService;

namespace ESRI.ArcGIS.Mobile.Client.Tasks.Synchronization
{
    /// <summary>
    /// 
    /// </summary>
	public class SynchronizeTask : Task
	{
        /// <summary>
        /// 
        /// </summary>
        public bool IsSynchronizing { get; }

        /// <summary>
        /// 
        /// </summary>
        public override void Execute() { }

        /// <summary>
        /// 
        /// </summary>
        protected internal override void Initialize() { }

        /// <summary>
        /// 
        /// </summary>
        protected internal override void Uninitialize() { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="reader"></param>
        public override void ReadXml(System.Xml.XmlReader reader) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="writer"></param>
        public override void WriteXml(System.Xml.XmlWriter writer) { }

        /// <summary>
        /// Disposes the SynchronizeTask, releasing all resources it uses.
        /// </summary>
        public void Dispose() { }
	}
}
