using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
    /// <summary>
    /// Class used to expose information about the synchronization progress in an event.
    /// </summary>
    public class FeatureSyncProgressEventArgs : EventArgs
    {
        /// <summary>
        /// Every other property keeps its type default (zero or null) until the library sets it,
        /// because the setters are internal and callers cannot change them.
        /// </summary>
        public FeatureSyncProgressEventArgs()
        {
            // Starts at -1 so that "no extent is being processed" is distinguishable from index 0;
            // the index is only meaningful while receiving changes, and any other phase leaves it
            // at -1.
            DecomposedExtentIndex = -1;
        }

        /// <summary>
        /// Gets a value indicating the phase of sync operation.
        /// </summary>
        public SyncPhase SyncPhase { get; internal set; }

        /// <summary>
        /// Gets a value indicating the step of sync operation that started.
        /// </summary>
        public FeatureSyncStep SyncStep { get; internal set; }

        /// <summary>
        /// Gets the number of features that will synchronized.
        /// </summary>
        /// <remarks>
        /// This information is provided when uploading changes from a local FeatureSource to the server.
        /// The value will be helpful in computing the progress status of the number of features uploaded to the server.
        /// </remarks>
        public int NumberOfFeaturesToSynchronize { get; internal set; }

        /// <summary>
        /// Gets the list of feature extents to be synchronized from the server to a local FeatureSource.
        /// </summary>
        /// <remarks>
        /// This is the set of featureExtents decomposed by the tiling scheme of the local feature source. These extents
        /// get processed one after the other.
        /// This information is provided when receiving changes from the server to a local FeatureSource.
        /// </remarks>
        public IList<DecomposedExtent> DecomposedExtents { get; internal set; }

        /// <summary>
        /// Gets the index of the current decomposedExtent being processed.
        /// </summary>
        /// <remarks>
        /// This information is provided when receiving changes from the server to a local FeatureSource.
        /// </remarks>
        public int DecomposedExtentIndex { get; internal set; }

    }
}
