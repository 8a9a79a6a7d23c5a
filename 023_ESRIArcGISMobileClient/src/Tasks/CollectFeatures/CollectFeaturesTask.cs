using System;

using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Client;
using ESRI.ArcGIS.Mobile.Client.Pages;

namespace ESRI.ArcGIS.Mobile.Client.Tasks.CollectFeatures
{
    /// <summary>
    /// Represents a task that guides a user through the process of collecting a feature as represented by a Geometry.
    /// 
    /// The user can execute this task by calling Execute() or indirectly by assigning the task 
    /// to a user interface item such as a button or menu.    
    /// </summary>
    /// <remarks>        
    /// Your project should initialize the GpsConnectionManager extension before this extension will be available.
    /// If your project is pocket PC you may want to show a warning to the user if no GPS is available.
    /// 
    /// Other tasks may require the collected feature and currently do not support a Geometry. For those tasks
    /// you can use the CollectFeatures task. Using this task, you can, for example, collect a point geometry
    /// to use with the ViewFieldAssetsTask or you can collect a polygon for the ViewFieldCrewTask.
    /// 
    /// You may specify if you want the collection page to be shown or if you just want to collect a geometry.
    /// When no collection page is specified, the attributes page is shown when the task is executed.
    /// </remarks>
    public class CollectFeaturesTask : Task 
    {
        /// <summary>
        /// Creates an instance of CollectFeaturesTask
        /// </summary>
        public CollectFeaturesTask() { }

        /// <summary>
        /// Gets the feature currently being collected
        /// </summary>
        public Feature Feature { get; } 

        /// <summary>
        /// Occurs just before a user is given the option of how to finish the geometry collection.
        /// Use this event to add and remove menu items corresponding to which ways of finishing 
        /// the collection you want to expose to the user.
        /// </summary>
        public event ActionItemEventHandler<ListViewActionItem> CreatingFinishCollectionOptions;

        /// <summary>
        /// Occurs when the geometry collection has started, and is about to become the active geometry collection method
        /// </summary>
        public event EventHandler CollectionStarted;

        /// <summary>
        /// Occurs when the geometry collection has completed, and a geometry has been created
        /// </summary>
        public event EventHandler<FeatureCollectionCompletedEventArgs> CollectionCompleted;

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
        /// Disposes the CollectFeaturesTask, releasing all resources it uses.
        /// </summary>
        public void Dispose() { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="disposing"></param>
        protected void Dispose(bool disposing) { }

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
    }    

    /// <summary>
    /// Represents event arguments that occur when the feature collection task has finished.
    /// </summary>    
    public class FeatureCollectionCompletedEventArgs : EventArgs
    {
        /// <summary>
        /// Gets whether or not the feature collection task was cancelled.
        /// </summary>
        public bool Cancelled { get; }

        /// <summary>
        /// Gets the feature collected when CollectionCompleted was called.  Will be
        /// null if Cancelled is true.
        /// </summary>        
        public Feature Feature { get; }
    }
}
