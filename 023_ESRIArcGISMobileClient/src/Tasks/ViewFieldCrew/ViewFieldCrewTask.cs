using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Client;

namespace ESRI.ArcGIS.Mobile.Client.Tasks.ViewFieldCrew
{
    /// <summary>
    /// Represents a task that allows users to view 'hard copy' maps which have been loaded
    /// into the ViewFieldCrewLayer of a map.
    /// </summary>
    /// <remarks>
    /// The GridHelpString of all layers added to the ViewFieldCrewLayer must be set or this task 
    /// will not initialize properly. See the sample code, Documentation/Sample(s)/Sample13, for details.
    /// </remarks>
    public class ViewFieldCrewTask : Task 
    {
        /// <summary>
        /// 
        /// </summary>
        public ViewFieldCrewTask() { }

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
        /// Disposes the ViewFieldCrewTask, releasing all resources it uses.
        /// </summary>
        public void Dispose() { }
    }
}
