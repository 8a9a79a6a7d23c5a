using System;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// The class is responsible for synchronizing changes of an <see cref="AnnotationLayer"/> in mobile device to server.
    /// </summary>
    public class AnnotationLayerSyncAgent : FeatureLayerSyncAgent
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="AnnotationLayerSyncAgent"/> class.
        /// </summary>
        /// <param name="mapDocumentConnection">A <see cref="MapDocumentConnection"/> instance.</param>
        public AnnotationLayerSyncAgent(MapDocumentConnection mapDocumentConnection)
            : base(mapDocumentConnection)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="AnnotationLayerSyncAgent"/> class.
        /// </summary>
        /// <param name="annotationLayer">An <see cref="AnnotationLayer"/> which changes will be synchronized.</param>
        public AnnotationLayerSyncAgent(AnnotationLayer annotationLayer)
            : base((FeatureLayer)annotationLayer)
        { 
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="AnnotationLayerSyncAgent"/> class.
        /// </summary>
        /// <param name="annotationLayer">An <see cref="AnnotationLayer"/> which changes will be synchronized.</param>
        /// <param name="connection">Makes a connection to a local or remote mobile geodatabase.</param>
        public AnnotationLayerSyncAgent(AnnotationLayer annotationLayer, MapDocumentConnection connection)
            : base((FeatureLayer)annotationLayer, connection)
        { 
        }

        /// <summary>
        /// Gets or sets the <see cref="AnnotationLayer"/> which changes will be synchronized
        /// by this synchronization agent.
        /// </summary>
        /// <value>The <see cref="AnnotationLayer"/> which changes will be synchronized
        /// by this synchronization agent.</value>
        /// <exception cref="System.InvalidOperationException">The current state of
        /// synchronization agent is not default.</exception>
        public AnnotationLayer AnnotationLayer
        {
            // Returns null if the base FeatureLayer is not an AnnotationLayer, because this is an
            // `as` cast rather than a hard cast.
            get { return this.FeatureLayer as AnnotationLayer; }
            set
            {
                // The layer can only be swapped while the agent is in the Ready state. Changing
                // it once synchronization has started throws.
                if (this.State != SyncState.Ready)
                {
                    throw new InvalidOperationException();
                }

                // The value is stored through the base FeatureLayer property, so the base agent
                // always works on the same layer this property reports.
                this.FeatureLayer = value;
            }
        }


        /// <summary>
        /// Override this method to perform custom upload when synchronizing.
        /// </summary>
        /// <param name="uploadFilter">The filter for dataset to upload.</param>
        /// <param name="results">A <see cref="FeatureLayerSyncResults"/> object.</param>
        protected override void Upload(QueryFilter uploadFilter, FeatureLayerSyncResults results)
        {
            // Do nothing by default
        }
    }
}
