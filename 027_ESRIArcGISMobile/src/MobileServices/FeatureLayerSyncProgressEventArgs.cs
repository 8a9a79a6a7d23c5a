using System;
using System.Collections.Generic;

using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
	/// <summary>
	/// Provides information about the progress of a snychronization request for a feature layer.
	/// </summary>
	public class FeatureLayerSyncProgressEventArgs : EventArgs
	{
		/// <summary>
		/// The current synchronization phase.
		/// </summary>
		public SyncPhase SyncPhase
		{
            set { ;}
		}

		/// <summary>
		/// The current synchronization step for the Download or Upload phase. If SyncPhase is not Download or Upload, SyncStep equals FeatureLayerSyncStep.None.
		/// </summary>
		public FeatureLayerSyncStep SyncStep
		{
			set { ;}
		}

		/// <summary>
		/// Total number of features that will be synchronized.
		/// </summary>
		/// <remarks>
		/// The number contains all new features, shadow copies of existing local features that need to be uploaded, deletes, and shadow copies of existing local features that need to be refreshed from the server.
		/// </remarks>
		public int NumberOfFeaturesToSynchronize
		{
			set { ;}
		}

		/// <summary>
		/// DecomposedExtentIndex gives the position in this list of the extent currently being
		/// processed.
		/// </summary>
		public IList<DecomposedExtent> DecomposedExtents
		{
			set { ;}
		}

        public int DecomposedExtentIndex
		{
			set { ;}
		}
	}
}
