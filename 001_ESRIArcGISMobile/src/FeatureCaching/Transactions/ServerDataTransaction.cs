/*
 * Applies synchronization data from the server to a feature source on the writing thread, and
 * reports which feature ids were removed, updated or retrieved. ServerDataTransaction holds the
 * server response and the force-refresh flag, and drops the response on completion.
 * FeatureServerDataTransaction gathers the ids already inside the extent when a refresh is forced.
 * It then hands the response bytes to the native synchronize call, works out the change lists and
 * raises one event per non-empty list. CancelEditsTransaction rolls back pending edits natively
 * and reports the rolled-back ids.
 */
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Transactions
{
    ///<summary>
    /// The base class for transactions that apply data received from the server.
    ///</summary>
    internal abstract class ServerDataTransaction : Transaction
    {
        #region Natives
        /// <summary>
        /// Server payload; subclasses parse its Data bytes starting at CurrentPosition.
        /// </summary>
        protected RequestResponse RequestResponse;
        /// <summary>
        /// When true, the ids inside the extent are gathered before the sync and compared with, or
        /// removed after, the sync result, instead of using the server's removed list.
        /// </summary>
        protected bool ForceRefreshData;
        #endregion
        #region Constructors

        internal ServerDataTransaction(FeatureSource featureSource, RequestResponse response, bool forceRefreshData)
            : base(featureSource)
        {
            RequestResponse = response;
            ForceRefreshData = forceRefreshData;
        }

        #endregion

        #region overrides
        protected override void Complete(object dataChangedObject)
        {
            // Cleared before the base completion so the finished transaction no longer references
            // the payload.
            RequestResponse = null;
            base.Complete(dataChangedObject);
        }

        #endregion
    }

    ///<summary>
    /// A transaction that applies feature updates received from the synchronization service.
    ///</summary>
    internal class FeatureServerDataTransaction : ServerDataTransaction
    {
        #region Constructor

        /// <summary>
        /// The extent bounds both the pre-sync id gathering and the area returned as changed;
        /// markAsCached flags that extent as cached after the sync.
        /// </summary>
        internal FeatureServerDataTransaction(FeatureSource layer, Envelope extent, RequestResponse response, bool forceRefreshData, bool markAsCached)
            : base(layer, response, forceRefreshData)
        {
            MarkAsCached = markAsCached;
            _extent = extent;
        }
        #endregion

        #region Public Properties
        public bool MarkAsCached { get; private set; }
        public Envelope Extent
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
        #endregion

        #region Overrides
        protected override object ExecuteOnWritingThread()
        {
            // Without a native feature source or a response nothing is applied, and null signals
            // no change.
            if (FeatureSource.NativeHandle == System.IntPtr.Zero || RequestResponse == null)
            {
                return null;
            }

            List<int> fidInExtentList = null;
            if (ForceRefreshData)
            {
                var featureSource = FeatureSource as FeatureSource;
                // Older schemas, or sources that are not a FeatureSource, use the native call that
                // removes the original features in the extent and returns their ids. Otherwise the
                // ids are read with an intersect query that fetches only the fid column.
                if (FeatureSource.MobileCache.Schema.Version <= MobileCacheSchemaVersion.AddColumnFid ||
                    featureSource == null)
                {
                    using (var fidListHandle = NativeMethods.FeatureSource_RemoveOriginalFeatures(FeatureSource.NativeHandle, _extent,
                                                                                                  null, null, 0, true))
                    {
                        fidInExtentList = new List<int>(NativeMethods.FIDList_GetFids(fidListHandle));
                    }
                }
                else
                {
                    fidInExtentList = new List<int>();

                    using (var reader =
                        new FeatureDataReader(featureSource,
                                              new QueryFilter(_extent, GeometricRelationshipType.Intersect), true,
                                              new[] { featureSource.Schema.FidColumnName }))
                    {
                        while (reader.Read())
                        {
                            fidInExtentList.Add(reader.GetFid());
                        }
                    }
                }
            }

            var byteArr = RequestResponse.Data;
            // The native sync parses the response buffer from the current read position. It fills
            // the added, updated and removed id arrays, plus the ids deleted while applying on
            // edits.
            var start = RequestResponse.CurrentPosition;

            int[] deletedApplyOnEditsFids = null;
            NativeMethods.FeatureSource_SynchronizeServerFeatures(FeatureSource.NativeHandle,
                                                                  ref _addedFids,
                                                                  ref _updatedFids,
                                                                  ref _removedFids,
                                                                  ref deletedApplyOnEditsFids,
                                                                  byteArr,
                                                                  start);


            Envelope newExtent = null;
            if (ForceRefreshData)
            {
                var featureSource = FeatureSource as FeatureSource;
                if (FeatureSource.MobileCache.Schema.Version <= MobileCacheSchemaVersion.AddColumnFid ||
                    featureSource == null)
                {
                    // The pre-sync ids were already removed natively, so they are merged with the
                    // server's added ids to separate additions, updates and removals.
                    newExtent = OnFeaturesChanged(fidInExtentList, _addedFids);
                }
                else
                {
                    if (fidInExtentList != null && fidInExtentList.Count > 0)
                    {
                        // Ids the sync already deleted while applying edits are dropped from the
                        // list. Every id still left goes to the native call that cancels edits and
                        // removes those features, and is then reported as removed.
                        foreach (int fid in deletedApplyOnEditsFids)
                        {
                            fidInExtentList.Remove(fid);
                        }

                        if (fidInExtentList.Count > 0)
                        {
                            NativeMethods.FeatureSource_CancelEditsAndRemoveFeatures(FeatureSource.NativeHandle, _extent,
                                                                                     fidInExtentList.ToArray(),
                                                                                     fidInExtentList.Count);
                        }
                    }

                    newExtent = OnFeaturesChanged(_addedFids, _updatedFids, fidInExtentList);
                }
            }
            else
            {
                newExtent = OnFeaturesChanged(_addedFids, _updatedFids, _removedFids);
            }

            // Runs after the sync and its events, on the same extent.
            if (MarkAsCached)
            {
                NativeMethods.FeatureSource_MarkAsCached(FeatureSource.NativeHandle, _extent);
            }

            // Null when nothing changed, otherwise the transaction's extent.
            return newExtent;
        }

        /// <summary>
        /// Classifies the ids that were in the extent before the sync against the ids the sync
        /// added; returns null when both are empty.
        /// </summary>
        private Envelope OnFeaturesChanged(List<int> fidInExtentList, int[] initiallyAddedFids)
        {
            if ((fidInExtentList == null || fidInExtentList.Count == 0) &&
                (initiallyAddedFids == null || initiallyAddedFids.Length == 0))
            {
                return null;
            }

            // Only an exact FeatureSource gets per-id events; any subclass gets the extent back
            // with no event raised.
            if (FeatureSource.GetType() != typeof(FeatureSource))
            {
                return _extent; // no more detail to add
            }

            if (fidInExtentList != null)
            {
                fidInExtentList.Sort();
            }

            if (initiallyAddedFids != null)
            {
                // Sorts in place, so the array behind AddedFids ends up ascending; both inputs
                // must be sorted for the merge below.
                System.Array.Sort(initiallyAddedFids);
            }

            if (fidInExtentList == null || fidInExtentList.Count == 0)
            {
                base.OnFeaturesChanged(FeaturesChangedType.FeaturesRetrieved, initiallyAddedFids);
                return _extent;
            }

            if (initiallyAddedFids == null || initiallyAddedFids.Length == 0)
            {
                base.OnFeaturesChanged(FeaturesChangedType.FeaturesRemoved, fidInExtentList);
                return _extent;
            }

            var removedFids = new List<int>();
            var updatedFids = new List<int>();
            var addedFids = new List<int>();
            int initiallyAddedCounter = 0;

            int initiallyAddedLength = initiallyAddedFids.Length;
            int fidInExtentIndex = 0;

            // Two-pointer merge over sorted lists: ids only in the new set are added, ids in both
            // are updated, and ids only in the old set are removed. For old {2,5,7} and new
            // {3,5,9}, 2 is removed, 3 added, 5 updated and 7 removed, and the tail loop adds 9.
            while (fidInExtentIndex < fidInExtentList.Count)
            {
                while (initiallyAddedCounter < initiallyAddedLength && 
                    fidInExtentList[fidInExtentIndex] > initiallyAddedFids[initiallyAddedCounter])
                {
                    addedFids.Add(initiallyAddedFids[initiallyAddedCounter]);
                    initiallyAddedCounter++;
                }

                // After the inner loop the current new id is past the end or not smaller than the
                // old id, so each old id falls into exactly one of these branches.
                if (initiallyAddedCounter < initiallyAddedLength && 
                    fidInExtentList[fidInExtentIndex] == initiallyAddedFids[initiallyAddedCounter])
                {
                    updatedFids.Add(initiallyAddedFids[initiallyAddedCounter++]);
                }
                else if (initiallyAddedCounter >= initiallyAddedLength || 
                    fidInExtentList[fidInExtentIndex] < initiallyAddedFids[initiallyAddedCounter])
                {
                    removedFids.Add(fidInExtentList[fidInExtentIndex]);
                }

                fidInExtentIndex++;
            }

            // New ids larger than every old id are still pending here and count as added.
            for (; initiallyAddedCounter < initiallyAddedLength; initiallyAddedCounter++)
            {
                addedFids.Add(initiallyAddedFids[initiallyAddedCounter]);
            }

            return OnFeaturesChanged(addedFids, updatedFids, removedFids);
        }

        /// <summary>
        /// Raises one event per non-empty list in the order removed, updated, retrieved; returns
        /// null only when all three lists are empty.
        /// </summary>
        private Envelope OnFeaturesChanged(IList<int> addedFids, IList<int> updatedFids, IList<int> removedFids)
        {
            if (removedFids.Count == 0 && updatedFids.Count == 0 && addedFids.Count == 0)
            {
                return null;
            }

            if (removedFids.Count > 0)
            {
                base.OnFeaturesChanged(FeaturesChangedType.FeaturesRemoved, removedFids);
            }

            if (updatedFids.Count > 0)
            {
                base.OnFeaturesChanged(FeaturesChangedType.FeaturesUpdated, updatedFids);
            }

            if (addedFids.Count > 0)
            {
                base.OnFeaturesChanged(FeaturesChangedType.FeaturesRetrieved, addedFids);
            }

            return _extent;
        }
        #endregion
        #region Private Members

        private Envelope _extent;
        /// <summary>
        /// These three arrays are filled by the native sync through ref and stay null until
        /// ExecuteOnWritingThread runs.
        /// </summary>
        private int[] _addedFids;
        private int[] _updatedFids;
        private int[] _removedFids;

        #endregion
    }

    
    /// <summary>
    /// Rolls back pending feature edits for the given ids and reports the ids the native layer
    /// rolled back.
    /// </summary>
    internal class CancelEditsTransaction : Transaction
    {
        #region Constructors

        internal CancelEditsTransaction(FeatureSource layer)
            : base(layer)
        {
        }

        internal CancelEditsTransaction(FeatureSource layer, int[] fids)
            : base(layer)
        {
            _fids = fids;
        }

        #endregion

        #region Natives

        protected override object ExecuteOnWritingThread()
        {
            if (FeatureSource.NativeHandle == System.IntPtr.Zero)
            {
                return null;
            }

            // The count is zero when the transaction was built without ids.
            int count = (_fids == null) ? 0 : _fids.Length;
            // A fresh envelope is passed to the native cancel call and returned as the result.
            var envelope = new Envelope();
            int[] rolledbackFids = null;
            using (var fidListHandle = NativeMethods.FeatureSource_CancelFeatureUpdates(
                FeatureSource.NativeHandle, envelope, _fids, count))
            {
                rolledbackFids = NativeMethods.FIDList_GetFids(fidListHandle);
            }

            // The ids returned by the native call are reported as rolled back.
            OnFeaturesChanged(FeaturesChangedType.FeaturesRolledBack, rolledbackFids);
            return envelope;
        }

        #endregion
        #region Private members

        private int[] _fids;

        #endregion
    }
}
