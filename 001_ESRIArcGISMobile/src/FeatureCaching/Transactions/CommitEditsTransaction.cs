/*
 * Applies a batch of feature edits to the native feature store on the writing thread. It first
 * cancels edits on the listed features and removes them, then commits pending features by passing
 * old ids with new ids, raising a change notification after each step. It returns the extent
 * passed to the removal call, or null when the handle is zero or both lists are empty.
 */
using System;

using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Transactions
{
    internal class CommitEditsTransaction : Transaction
    {
        internal CommitEditsTransaction(FeatureSource layer, int[] featuresToDelete, int[] oldFids, int[] newFids)
            : base(layer)
        {
            FeaturesToDelete = featuresToDelete;
            OldFids = oldFids;
            NewFids = newFids;
        }

        public int[] FeaturesToDelete;
        public int[] OldFids;
        public int[] NewFids;

        protected override object ExecuteOnWritingThread()
        {
            // A zero handle means there is no native store to call, so nothing is applied.
            if (FeatureSource.NativeHandle == IntPtr.Zero)
                return null;
                    
            // NewFids alone never triggers work; only deletions or old ids do.
            if ((FeaturesToDelete == null || FeaturesToDelete.Length == 0)
                && (OldFids == null || OldFids.Length == 0))
                return null;

            // If nothing is deleted, this extent is returned as constructed.
            Envelope updatedExtent = new Envelope();

            if (FeaturesToDelete != null && FeaturesToDelete.Length > 0)
            {
                NativeMethods.FeatureSource_CancelEditsAndRemoveFeatures(FeatureSource.NativeHandle, updatedExtent, FeaturesToDelete, FeaturesToDelete.Length);
                OnFeaturesChanged(FeaturesChangedType.FeaturesRemoved, FeaturesToDelete);
            }

            if (OldFids != null && OldFids.Length > 0)
            {
                // OldFids.Length is the only count passed, so it governs both arrays.
                NativeMethods.FeatureSource_CommitFeatures(FeatureSource.NativeHandle, OldFids, NewFids, OldFids.Length);
                OnFeaturesChanged(FeaturesChangedType.FeaturesCommitted, OldFids, NewFids);
            }

            return updatedExtent;
        }
    }
}
