/*
 * Applies one server feature-synchronisation response to a layer's local cache on the writing
 * thread and returns the extent where features changed, or null. With a forced refresh it first
 * gathers the fids already in the extent: through a native removal call for caches older than 9.3
 * or for non-FeatureLayer layers, or through an intersect query otherwise. It then merges the
 * server's added, updated and removed fids and raises the matching change events. The fid arrays
 * are filled by the native synchronise call and exposed afterwards.
 */
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;
namespace ESRI.ArcGIS.Mobile.MobileServices.Transactions
{
    internal class FeatureServerDataTransaction : ServerDataTransaction
    {
        private Geometries.Envelope _extent;
        private int[] _addedFids;
        private int[] _updatedFids;
        private int[] _removedFids;
        private bool markAsCached;

        internal FeatureServerDataTransaction(FeatureLayer layer,
                                              Geometries.Envelope extent,
                                              RequestResponse response,
                                              bool forceRefreshData, bool markAsCached)
            : base(layer, response, forceRefreshData)
        {
            MarkAsCached = markAsCached;
            _extent = extent;
        }

        public bool MarkAsCached
        {
            get { return markAsCached; }
            private set { markAsCached = value; }
        }

        public Geometries.Envelope Extent
        {
            get { return _extent; }
        }

        public int[] AddedFids
        {
            get { return _addedFids; }
        }

        public int[] UpdatedFids
        {
            get { return _updatedFids; }
        }

        public int[] RemovedFids
        {
            get { return _removedFids; }
        }        

        protected override object ExecuteOnWritingThread()
        {
            // Without a native layer handle or a response there is nothing to apply, and null is
            // returned.
            if (this.Layer.NativeHandle == IntPtr.Zero || this.RequestResponse == null)
                return null;

            List<int> fidInExtentList = null;
            // remove original features that intersect the extent
            if (ForceRefreshData)
            {
                FeatureLayer featureLayer = this.Layer as FeatureLayer;
                if (this.Layer.MobileCache.CacheVersion < CacheVersion.Version_9_3 || featureLayer == null)
                    using (FidListHandle fidListHandle = NativeMethods.FeatureLayer_RemoveOriginalFeatures(this.Layer.NativeHandle, _extent, null, null, 0, true))
                        fidInExtentList = new List<int>(NativeMethods.FIDList_GetFids(fidListHandle));
                else
                {
                    fidInExtentList = new List<int>();
                    using (FeatureDataReader featureDataReader = featureLayer.GetDataReader(new QueryFilter(_extent, GeometricRelationshipType.Intersect), new string[] { featureLayer.FidColumnName }))
                        while (featureDataReader.Read())
                            fidInExtentList.Add(featureDataReader.GetFid());
                }
            }

            // index file
            byte[] bytes = this.RequestResponse.Data;
            // Parsing of the response data starts at its current position, not at the start of the
            // buffer.
            int currentByte = this.RequestResponse.CurrentPosition;

            // synchronize fids
            int[] updateInvisibleFids = null;
            // Fills the added, updated and removed fid arrays from the response. It also fills
            // updateInvisibleFids, which the 9.3 path uses.
            NativeMethods.FeatureLayer_SynchronizeServerFeatures(this.Layer.NativeHandle, ref _addedFids, ref _updatedFids, ref _removedFids, ref updateInvisibleFids, bytes, currentByte);

            // extent in which features changed at client
            Geometries.Envelope changeFeaturesExtent = null; 
            if (ForceRefreshData)
            {
                FeatureLayer featureLayer = this.Layer as FeatureLayer;
                if (this.Layer.MobileCache.CacheVersion < CacheVersion.Version_9_3 || featureLayer == null)
                    changeFeaturesExtent = OnFeaturesChanged(fidInExtentList, _addedFids);                
                else
                {
                    if (fidInExtentList != null && fidInExtentList.Count > 0)
                    {
                        // Fids that the server reported in updateInvisibleFids are kept. Only the
                        // remaining local fids in the extent have their edits cancelled and are
                        // removed, and they are then reported as removed.
                        foreach (int fid in updateInvisibleFids)
                            fidInExtentList.Remove(fid);
                        if (fidInExtentList.Count > 0)
                            NativeMethods.FeatureLayer_CancelEditsAndRemoveFeatures(Layer.NativeHandle, _extent, fidInExtentList.ToArray(), fidInExtentList.Count);
                    }
                    changeFeaturesExtent = OnFeaturesChanged(_addedFids, _updatedFids, fidInExtentList);
                }
            }
            else                
                changeFeaturesExtent = OnFeaturesChanged(_addedFids, _updatedFids, _removedFids);
            
            // Marks the extent as cached only after the features have been synchronised.
            if (MarkAsCached)
                NativeMethods.FeatureLayer_MarkAsCached(this.Layer.NativeHandle, _extent);

            return changeFeaturesExtent;
        }

        /// <summary>
        /// Compares the fids that were in the extent before the refresh with the fids the server
        /// added. When the layer's type is exactly FeatureLayer, it raises retrieved or removed
        /// events directly if one side is empty, and otherwise sorts both lists for a merge. For
        /// other layer types it returns the extent without raising events.
        /// </summary>
        private Geometries.Envelope OnFeaturesChanged(List<int> fidInExtentList, int[] initiallyAddedFids)
        {
            // no changed
            if ((fidInExtentList == null || fidInExtentList.Count == 0) && (initiallyAddedFids == null || initiallyAddedFids.Length == 0))
                return null;
            // fire events for only table
            if (this.Layer.GetType() != typeof(FeatureLayer))
                return _extent;

            if (fidInExtentList != null)
                fidInExtentList.Sort();
            // Array.Sort works in place, so the array behind AddedFids is left sorted after this
            // call.
            if (initiallyAddedFids != null)
                Array.Sort(initiallyAddedFids);

            if (fidInExtentList == null || fidInExtentList.Count == 0)
            {
                // retrieve
                OnFeaturesChanged(FeaturesChangedType.FeaturesRetrieved, initiallyAddedFids);
                return _extent;
            }
            if (initiallyAddedFids == null || initiallyAddedFids.Length == 0)
            {
                // remove
                OnFeaturesChanged(FeaturesChangedType.FeaturesRemoved, fidInExtentList);
                return _extent;
            }

            // merge them
            List<int> removedFids = new List<int>();
            List<int> addedFids = new List<int>();
            List<int> updatedFids = new List<int>();
            // A sorted merge sorts each fid into one list: fids on both sides are updated, fids
            // only in the old list are removed, and fids only in the new list are added. For
            // example, old [2,5,7] and new [1,5,9] give added [1,9], updated [5] and removed
            // [2,7].
            int i = 0, j = 0;
            int countI = fidInExtentList.Count, countJ = initiallyAddedFids.Length;
            for (; i < countI; i++)
            {
                while (j < countJ && fidInExtentList[i] > initiallyAddedFids[j])
                    addedFids.Add(initiallyAddedFids[j++]);
                if (j < countJ && fidInExtentList[i] == initiallyAddedFids[j])
                {
                    updatedFids.Add(initiallyAddedFids[j]);
                    j++;
                }
                else if (j >= countJ || fidInExtentList[i] < initiallyAddedFids[j])
                {
                    removedFids.Add(fidInExtentList[i]);
                    while (j < countJ && fidInExtentList[i] > initiallyAddedFids[j])
                        addedFids.Add(initiallyAddedFids[j++]);
                }
            }

            // Any new fids greater than the last old fid are added here.
            for (; j < countJ; j++)
                addedFids.Add(initiallyAddedFids[j]);

            return OnFeaturesChanged(addedFids, updatedFids, removedFids);
        }

        /// <summary>
        /// Raises removed, then updated, then retrieved events, skipping empty lists. It returns
        /// null only when all three are empty.
        /// </summary>
        private Geometries.Envelope OnFeaturesChanged(IList<int> addedFids, IList<int> updatedFids, IList<int> removedFids)
        {
            if (removedFids.Count == 0 && updatedFids.Count == 0 && addedFids.Count == 0)
                return null;
            if (removedFids.Count > 0)
                OnFeaturesChanged(FeaturesChangedType.FeaturesRemoved, removedFids);
            if (updatedFids.Count > 0)
                OnFeaturesChanged(FeaturesChangedType.FeaturesUpdated, updatedFids);
            if (addedFids.Count > 0)
                OnFeaturesChanged(FeaturesChangedType.FeaturesRetrieved, addedFids);

            return _extent;
        }
    }
}
