/*
 * Applies one add, modify or delete of a FeatureDataRecord to its feature source when run on the
 * writing thread. It uses the base class's save and delete helpers, stores any save error as text,
 * and raises a features-changed notification on success. The result is the affected envelope. It
 * is null when the native source handle is zero, the transaction type is unhandled, or the save
 * fails.
 */
#region using

using System;
using ESRI.ArcGIS.Mobile.CoreApi;

#endregion

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Transactions
{
    class FeatureDataRecordTransaction : FeatureEditsTransaction
    {
        #region Member Variables

        /// <summary>
        /// The record being edited. Its fid selects the native feature, and after a successful
        /// modify it is reinitialized from the saved copy.
        /// </summary>
        public FeatureDataRecord Record;
        public EditTransactionType TransactionType;

        /// <summary>
        /// The transaction error string.
        /// </summary>
        public string TransactionError = string.Empty;

        #endregion

        #region constructor

        public FeatureDataRecordTransaction(FeatureDataRecord record, EditTransactionType type)
            : base(record.FeatureSource)
        {
            Record = record;
            this.TransactionType = type;
        }

        #endregion

        #region Protected APIs

        /// <summary>
        /// The execute operation
        /// </summary>
        protected override object ExecuteOnWritingThread()
        {
            // With a zero native handle there is nothing to write to, so the edit is skipped and
            // null is returned.
            if (FeatureSource.NativeHandle == IntPtr.Zero)
                return null;
            switch (TransactionType)
            {
                case EditTransactionType.DeleteFeature:
                    return DeleteFeature();
                case EditTransactionType.ModifyFeature:
                    return ModifyFeature();
                case EditTransactionType.AddNewFeature:
                    return AddNewFeature();
                default:
                    return null;
            }
        }

        #endregion

        #region private methods

        private Geometries.Envelope DeleteFeature()
        {
            Geometries.Envelope modifiedExtent = new Geometries.Envelope();
            // The fid is captured in an array before Release, so the notification below can still
            // report it.
            int[] fids = { Record.GetFid() };
            // DeleteFeatures unions the deleted features' extent into modifiedExtent, which starts
            // as an empty envelope.
            DeleteFeatures(fids, modifiedExtent);
            Record.Release();
            OnFeaturesChanged(FeaturesChangedType.FeaturesDeleted, fids);
            return modifiedExtent;
        }

        private Geometries.Envelope ModifyFeature()
        {
            // The edit is saved from a native copy, so Record stays untouched if the save fails.
            FeatureHandle modifiedFeature = NativeMethods.MutableFeature_Copy(Record.NativeHandle);

            // Overwrite values of modified feature with main-thread Record (master thread may
            // have modified the record before the transaction executes - don't want overwrite)
            FeatureSource.CopyValues(modifiedFeature, Record);
            TransactionErrors error = SaveModifiedFeature(modifiedFeature);
            // Set on every outcome of the save, replacing the value from any earlier run.
            TransactionError = GetTransactionErrorString(error);
            if (error == TransactionErrors.NoError)
            {
                // On success the record takes over the saved copy, so the copy is not closed on
                // this path; on failure it is closed below.
                Record.Initialize(modifiedFeature);
                OnFeaturesChanged(FeaturesChangedType.FeaturesModified, new[] {Record.GetFid()});
                return FeatureSource.ExtractGeometry(modifiedFeature).Extent;
            }
            modifiedFeature.Close();
            return null;
        }

        private Geometries.Envelope AddNewFeature()
        {
            int fid = this.Record.GetFid();
            // The using block disposes the new handle on both success and failure; only its extent
            // leaves the block.
            using (FeatureHandle featureHandle = NativeMethods.MutableFeature_Create(FeatureSource.NativeHandle, fid))
            {
                // Overwrite values of newly added feature with main-thread Record (master thread may
                // have modified the record before the transaction executes - don't want overwrite)
                FeatureSource.CopyValues(featureHandle, Record);
                TransactionErrors error = SaveNewFeature(featureHandle);
                TransactionError = GetTransactionErrorString(error);
                if (error == TransactionErrors.NoError)
                {
                    OnFeaturesChanged(FeaturesChangedType.FeaturesAdded, new[] {fid});
                    return FeatureSource.ExtractGeometry(featureHandle).Extent;
                }
            }
            // Reached only when the save failed, after the handle has been disposed.
            return null;
        }

        #endregion

    }
}
