/*
 * Applies a feature data reader's pending writes to its feature source on the writing thread and
 * announces what changed. The native apply call fills arrays of added, modified and removed
 * feature ids and an envelope it is handed. The ids drive change notifications, and the envelope
 * becomes the transaction's result. Without a native handle nothing is applied and null is
 * returned.
 */
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Transactions
{
    class FeatureDataReaderTransaction : Transaction
    {
        private FeatureDataReader _dataReader;

        internal FeatureDataReaderTransaction(FeatureDataReader dataReader)
            : base(dataReader.FeatureSource)
        {
            _dataReader = dataReader;
        }


        protected override object ExecuteOnWritingThread()
        {
            if (FeatureSource.NativeHandle == IntPtr.Zero)
                return null;

            Envelope env = new Envelope();
            int[] added = null;
            int[] modified = null;
            int[] removed = null;
            NativeMethods.FeatureWriter_ApplyChanges(_dataReader.WriterNativeHandle, ref added, ref modified, ref removed, env);

            OnFeaturesChanged(added, modified, removed);

            return env;
        }

        private void OnFeaturesChanged(IList<int> addedFids, IList<int> updatedFids, IList<int> removedFids)
        {
            // No notification at all when every list is empty.
            if (removedFids.Count == 0 && updatedFids.Count == 0 && addedFids.Count == 0)
                return;
            // Notifications go out in a fixed order: removals, then updates, then additions.
            if (removedFids.Count > 0)
                OnFeaturesChanged(FeaturesChangedType.FeaturesRemoved, removedFids);
            if (updatedFids.Count > 0)
                OnFeaturesChanged(FeaturesChangedType.FeaturesUpdated, updatedFids);
            // Added ids are announced as FeaturesRetrieved, not as a separate "added" kind.
            if (addedFids.Count > 0)
                OnFeaturesChanged(FeaturesChangedType.FeaturesRetrieved, addedFids);
        }
    }
}
