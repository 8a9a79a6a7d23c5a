/*
 * Commits uploaded edits to a feature layer on the writing thread: features to delete are
 * cancelled and removed, then committed features move from old to new FIDs, each step raising a
 * change event.
 */
using System;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices.Transactions
{
	class CommitEditsTransaction : FeatureTransaction
	{
		public int[] FeaturesToDelete;
		public int[] OldFids;
		public int[] NewFids;

		internal CommitEditsTransaction(FeatureLayer layer, int[] featuresToDelete, int[] oldFids, int[] newFids)
			: base(layer)
		{
			FeaturesToDelete = featuresToDelete;
			OldFids = oldFids;
			NewFids = newFids;
		}

		protected override object ExecuteOnWritingThread()
		{
			if (FeatureLayer.NativeHandle == IntPtr.Zero)
				return null;

			// Nothing is done and null is returned when there is nothing to delete and no old FIDs
			// to commit.
			if ((FeaturesToDelete == null || FeaturesToDelete.Length == 0) && (OldFids == null || OldFids.Length == 0))
				return null;

			Envelope env = new Envelope();

			if (FeaturesToDelete != null && FeaturesToDelete.Length > 0)
			{
				NativeMethods.FeatureLayer_CancelEditsAndRemoveFeatures(FeatureLayer.NativeHandle, env, FeaturesToDelete, FeaturesToDelete.Length);
				OnFeaturesChanged(FeaturesChangedType.FeaturesRemoved, FeaturesToDelete);
			}
			if (OldFids != null && OldFids.Length > 0)
			{
				// OldFids and NewFids are read as pairs by index, with OldFids.Length as the
				// count.
				NativeMethods.FeatureLayer_CommitFeatures(FeatureLayer.NativeHandle, OldFids, NewFids, OldFids.Length);
				OnFeaturesChanged(FeaturesChangedType.FeaturesCommitted, OldFids, NewFids);
			}

			return env;
		}
	}
}
