using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Client;

using System.Xml;

namespace ESRI.ArcGIS.Mobile.Client.Tasks.SearchFeatures
{
    /// <summary>
    /// Specifies a Search objects to be used with SearchsFeaturesTask
    /// </summary>
    public class Search
    {
        /// <summary>
        /// 
        /// </summary>
        /// <param name="reader"></param>
        public void ReadXml(System.Xml.XmlReader reader) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="writer"></param>
        public void WriteXml(System.Xml.XmlWriter writer) { }
    }
}
