using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
	/// <summary>
	/// This request is used only to upload edits to a runtime SQLite geodatabase.  The calling application is responsible for ensuring
	/// that this request is only submitted when the server indicates that the MAC geodatabase has been modified since the last synchronization.
	/// The application can accomplish this using one or both of the polling or event-driven change detection techniques described in the MobileService SDK documentation.
	/// </summary>
	/// <remarks>
	/// Upon request completion, the PostFeaturesRequest provides a list of successfully modified/deleted/added features and a list of
	/// features that could not be posted do to some error.
	/// For more information on dealing with versioning please see the MobileService SDK documentation.
	/// </remarks>
	[EditorBrowsable(EditorBrowsableState.Never), Obsolete]
	public sealed class PostFeaturesRequest : Request
	{
		/// <summary>
		/// One sync agent per layer passed in, in the same order; ExecuteAsync runs them one after
		/// another.
		/// </summary>
		List<FeatureLayerSyncAgent> _syncAgents;
		List<FeatureLayer> _featureLayers;
		/// <summary>
		/// Keyed by layer name. Each value is the UploadedFeaturesErrors result of that layer's
		/// agent, indexed by feature ID.
		/// </summary>
		Dictionary<string, IDictionary<int, string>> _errors;
		Dictionary<string, IList<int>> _deletedFeatures;
		Dictionary<string, IList<int>> _modifiedFeatures;
		/// <summary>
		/// Keyed by layer name. Each inner dictionary pairs an old FID with its new FID, as the
		/// AddedFeatures remarks state.
		/// </summary>
		Dictionary<string, IDictionary<int, int>> _addedFeatures;

		internal PostFeaturesRequest(MobileService mobileService, IList<FeatureLayer> featureLayers, object userState)
			: base(mobileService, mobileService.RequestManager, userState)
		{
			_syncAgents = new List<FeatureLayerSyncAgent>(featureLayers.Count);

			foreach (FeatureLayer layer in featureLayers)
			{
				FeatureLayerSyncAgent agent = new FeatureLayerSyncAgent(layer, (MapDocumentConnection)MobileService.ServiceConnection);
				agent.SynchronizationDirection = SyncDirection.UploadOnly;
				_syncAgents.Add(agent);
			}

			// Layers is a separate list filled once here, so it lists the same layers the agents
			// were built from.
			_featureLayers = new List<FeatureLayer>();
			_featureLayers.AddRange(featureLayers);

			_errors = new Dictionary<string, IDictionary<int, string>>();
			_deletedFeatures = new Dictionary<string, IList<int>>();
			_modifiedFeatures = new Dictionary<string, IList<int>>();
			_addedFeatures = new Dictionary<string, IDictionary<int, int>>();
		}

		/// <summary>
		/// The FeatureLayer instances associated with this instance of PostFeaturesRequest
		/// </summary>
		public IList<FeatureLayer> Layers
		{
			get { return _featureLayers; }
		}

		/// <summary>
		/// Reset the request so it can be submitted other times.
		/// </summary>
		public override void Resubmit()
		{
			// Results are filled with Dictionary.Add keyed by layer name. Without this clearing, a
			// second run would throw ArgumentException on the first layer.
			_errors.Clear();
			_deletedFeatures.Clear();
			_modifiedFeatures.Clear();
			_addedFeatures.Clear();
			base.Resubmit();
		}

		/// <summary>
		/// Returns a dictionary of features with errors for each layer of the request
		/// </summary>
		public Dictionary<string, IDictionary<int, string>> Errors
		{
			get
			{
				return _errors;
			}
		}

		/// <summary>
		/// Returns a dictionary of feature IDs that were successfully deleted per layer.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never), Obsolete("Use DeletedFeatures instead.")]
		public IDictionary<string, IList<int>> Deletedfeatures
		{
			get
			{
				return _deletedFeatures;
			}
		}

		/// <summary>
		/// Returns a dictionary of feature IDs that were successfully deleted per layer.
		/// </summary>
		public IDictionary<string, IList<int>> DeletedFeatures
		{
			get
			{
				return _deletedFeatures;
			}
		}		

		/// <summary>
		/// Returns a dictionary of feature IDs that were successfully modified per layer.
		/// </summary>
		public IDictionary<string, IList<int>> ModifiedFeatures
		{
			get
			{
				return _modifiedFeatures;
			}
		}

		/// <summary>
		/// Returns a dictionary of feature IDs that were successfully added per layer.
		/// </summary>
		/// <remarks>
		/// Note, the IDictionary holds a oldFID, newFID pair.
		/// </remarks>
		public IDictionary<string, IDictionary<int,int>> AddedFeatures
		{
			get
			{
				return _addedFeatures;
			}
		}		

		internal override void ExecuteAsync()
		{
			Statistics.StartTimer();
			OnRequestProgressChanged(RequestProgressStep.StartProcessing, null);

			foreach (FeatureLayerSyncAgent syncAgent in _syncAgents)
			{
				FeatureLayerSyncResults syncResults = syncAgent.Synchronize() as FeatureLayerSyncResults;
				if (syncResults.Exception != null)
				{
					OnRequestCompleted(syncResults.Exception);
					return;
				}
				// Cancellation is checked only after a layer's Synchronize returns. A layer that
				// finishes while the request is being canceled gets no entries in the result
				// dictionaries.
				if (Canceled)
					break;

				string layerName = syncAgent.FeatureLayer.Name;
				// Add throws ArgumentException if two layers share a Name, because every
				// dictionary is keyed by layer name.
				Errors.Add(layerName, syncResults.UploadedFeaturesErrors);
				AddedFeatures.Add(layerName, syncResults.NewFeaturesUploaded);
				ModifiedFeatures.Add(layerName, syncResults.ModifiedFeaturesUploaded);
				DeletedFeatures.Add(layerName, syncResults.DeletedFeaturesUploaded);
			}

			// This is reached both after the last layer and after a cancel break.
			OnRequestCompleted();
		}

		internal override void OnCancel()
		{
			// Only agents that are currently synchronizing are canceled. Agents not yet started
			// are skipped by the Canceled check in ExecuteAsync.
			foreach (FeatureLayerSyncAgent syncAgent in _syncAgents)
				if (syncAgent.State == SyncState.Synchronizing)
					syncAgent.Cancel();
		}

		/// <summary>
		/// Returns string description of this request
		/// </summary>
		/// <returns></returns>
		public override string ToString()
		{
			return "PostFeaturesRequest";
		}
	}
}
