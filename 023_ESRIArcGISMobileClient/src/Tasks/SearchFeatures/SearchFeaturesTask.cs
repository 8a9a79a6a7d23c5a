using System.Windows.Forms;

using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Client;
using ESRI.ArcGIS.Mobile.Client.Pages;

using System.Xml;

namespace ESRI.ArcGIS.Mobile.Client.Tasks.SearchFeatures
{    
    /// <summary>
    /// Represents an extension for use by the ClientSDK.Controls.SearchFeatursPage.  This extension represents a task that allows
    /// a user to search for features within a FeatureDataset.  The final result is a collection of ILocation instances that
    /// have been matched against the user's search criteria.  This tasks requires that the GpsPositionManager be initialized
    /// before the task can be initialized.
    /// </summary>
    public class SearchFeaturesTask : Task 
    {
        /// <summary>
        /// 
        /// </summary>
        protected internal override void Initialize() { }

        /// <summary>
        /// 
        /// </summary>
        public override void Execute() { }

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
        /// Disposes the SearchFeaturesTask, releasing all resources it uses.
        /// </summary>
        public void Dispose() { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="disposing"></param>
        protected void Dispose(bool disposing) { }
    }
}
