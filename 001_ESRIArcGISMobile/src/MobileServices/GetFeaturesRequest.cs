using System;
using System.Collections.Generic;
using System.ComponentModel;

using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
	/// <summary>
	/// Represents a read only request for a feature layer data based on an area of interest
	/// geographically or with a supporting WHERE clause in the request.
	/// Use <see cref="FeatureLayer.BeginGetFeatures(Envelope, bool,object)"/> or
	/// <see cref="FeatureLayer.BeginGetFeatures(Envelope, string, bool, object)"/> to
	/// create an instance.
	/// </summary>
	[EditorBrowsable(EditorBrowsableState.Never)]
	[Obsolete]
	public sealed class GetFeaturesRequest : SingleLayerRequest
	{
		FeatureLayerSyncAgent _syncAgent;

		internal GetFeaturesRequest(FeatureLayer layer, Envelope extent, string whereClause,
			System.Collections.Generic.ICollection<int> fidList, bool forceRefreshData,
			object userState)
			: base(layer, userState)
		{
			// The connection is cast to MapDocumentConnection; any other connection type throws
			// here.
			_syncAgent = new FeatureLayerSyncAgent(layer, ((MapDocumentConnection)this.MobileService.ServiceConnection));
			// Download only, so the request never sends local edits.
			_syncAgent.SynchronizationDirection = SyncDirection.DownloadOnly;
			// Features must intersect the extent and match the WHERE clause.
			_syncAgent.DownloadFilter = new QueryFilter(extent, GeometricRelationshipType.Intersect, whereClause, true);
			// With a Fid list the filter is further limited to those Fids.
			if (fidList != null)
				_syncAgent.DownloadFilter.AddFidRange(fidList);
			((ILayerSyncAgent)_syncAgent).ForceRefresh = forceRefreshData;
		}

		internal GetFeaturesRequest(FeatureLayer layer, Envelope extent, bool forceRefreshData, object userState)
			: base(layer, userState)
		{
			_syncAgent = new FeatureLayerSyncAgent(layer, ((MapDocumentConnection)this.MobileService.ServiceConnection));
			_syncAgent.SynchronizationDirection = SyncDirection.DownloadOnly;
			// This overload filters by extent alone, with no WHERE clause or Fid list.
			_syncAgent.DownloadFilter = new QueryFilter(extent, GeometricRelationshipType.Intersect);
			((ILayerSyncAgent)_syncAgent).ForceRefresh = forceRefreshData;
		}

		private FeatureLayer FeatureLayer
		{
			get { return Layer as FeatureLayer; }
		}

		/// <inheritdoc/>
		internal override void ExecuteAsync()
		{
            Statistics.StartTimer();

			OnRequestProgressChanged(RequestProgressStep.StartProcessing, null);
			// Runs synchronously on the calling worker thread; completion reports the sync
			// exception, which is null on success.
			SyncResults syncResults = _syncAgent.Synchronize();
			OnRequestCompleted(syncResults.Exception);
		}

		/// <inheritdoc/>
		internal override void OnCancel()
		{
			_syncAgent.Cancel();
		}

		/// <inheritdoc/>
		public override string ToString()
		{
			return String.Format("GetFeaturesRequest {0}", Layer.Name);
		}
	}
}
