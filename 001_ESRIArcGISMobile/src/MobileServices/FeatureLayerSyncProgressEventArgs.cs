using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.MobileServices
{

    /// <summary>
    /// Provides data for feature layer synchronization progress events.
    /// </summary>
    public class FeatureLayerSyncProgressEventArgs : EventArgs
    {

        #region constructors and destructor
        /// <summary>
        /// Initializes a new instance of the <see cref="FeatureLayerSyncProgressEventArgs"/> class.
        /// </summary>
        public FeatureLayerSyncProgressEventArgs() 
        {
            // -1 means no decomposed extent is being synchronized. It is the documented idle value
            // for DecomposedExtentIndex.
            DecomposedExtentIndex = -1;
        }

        #endregion

        #region properties

        /// <summary>
        /// All setters are internal, so event handlers only read values that the library has filled
        /// in.
        /// </summary>
        private SyncPhase syncPhase;
        /// <summary>
        /// Gets or sets the synchronization phase.
        /// </summary>
        /// <value>The synchronization phase.</value>
        public SyncPhase SyncPhase
        {
            get { return syncPhase; }
            internal set { syncPhase = value; }
        }

        private FeatureLayerSyncStep syncStep;
        /// <summary>
        /// Gets or sets the synchronization step.
        /// </summary>
        /// <value>The synchronization step.</value>
        public FeatureLayerSyncStep SyncStep
        {
            get { return syncStep; }
            internal set { syncStep = value; }
        }

        /// <summary>
        /// Stays 0 until the library sets it.
        /// </summary>
        private int m_numberOfFeaturesToSynchronize;
        /// <summary>
        /// Gets the number of features the system has discovered in the replica extent that need to be synchronized.
        /// </summary>
        public int NumberOfFeaturesToSynchronize
        {
            get { return m_numberOfFeaturesToSynchronize; }
            internal set { m_numberOfFeaturesToSynchronize = value; }
        }

        /// <summary>
        /// Nothing here assigns this list, so it is null until the library sets it.
        /// </summary>
        private IList<DecomposedExtent> decomposedExtents;
        /// <summary>
        /// Gets the decompose original replica extent as a list of smaller, required extents. 
        /// The system requires successfull synchronization of all extents before updates log files can be acknowleded.
        /// </summary>
       public IList<DecomposedExtent> DecomposedExtents
       {
           get { return decomposedExtents; }
           internal set { decomposedExtents = value; }
       }

       /// <summary>
       /// When not -1, this indexes DecomposedExtents and must lie in 0 to Count - 1.
       /// </summary>
       private int decomposedExtentIndex;
       /// <summary>
       /// Gets the index in DecomposedExtents list indicating the currently syncrhonized extent.
       /// If there is no syncrhonization activity, its value is -1.
       /// </summary>
       public int DecomposedExtentIndex
       {
           get { return decomposedExtentIndex; }
           internal set { decomposedExtentIndex = value; }
       }

        #endregion

    }

}
