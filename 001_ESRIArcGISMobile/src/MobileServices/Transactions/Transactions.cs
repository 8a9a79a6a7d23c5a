/*
 * Implements feature edits on a layer as native calls and merges each edit's affected area into an
 * Envelope the caller passes in. The save helpers either commit a mutable feature to the layer
 * right away or, when a writer handle is non-zero, hand the feature to that writer.
 * FeatureDataRecordTransaction carries out a single add, modify or delete for a FeatureDataRecord
 * on the writing thread. It returns the changed extent, or null, and raises a features-changed
 * notification after a successful edit.
 */
using System;
using System.Data;
using System.Diagnostics.CodeAnalysis;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices.Transactions;
using ESRI.ArcGIS.Mobile.Properties;
using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.MobileServices.Transactions
{
    internal abstract class FeatureEditsTransaction : FeatureTransaction
    {
        #region constructors and destructor
        protected FeatureEditsTransaction(FeatureLayer layer)
            : base(layer)
        {
        }
        #endregion

        #region public interfaces
        /// <summary>
        /// The native call fills a fresh envelope with the cancelled feature's area, which is then
        /// unioned into modifiedExtent, so the caller's envelope must be non-null.
        /// </summary>
        public void CancelFeatureUpdate(int fid, Envelope modifiedExtent)
        {
            Envelope extent = new Envelope();
            NativeMethods.FeatureLayer_CancelFeatureUpdates(this.FeatureLayer.NativeHandle, extent, new int[] { fid }, 1);
            modifiedExtent.Union(extent);
        }

        public void DeleteFeatures(int[] fids, Envelope modifiedExtent)
        {
            // A null or empty fid array makes no native call and leaves modifiedExtent unchanged.
            if (fids == null || fids.Length == 0)
                return;
            Envelope extent = new Envelope();
            NativeMethods.FeatureLayer_DeleteFeatures(this.FeatureLayer.NativeHandle, extent, fids, fids.Length);
            modifiedExtent.Union(extent);
        }

        public TransactionErrors SaveModifiedFeature(FeatureHandle modifiedFeatureHandle)
        {
            TransactionErrors transResult = NativeMethods.FeatureLayer_SaveModifiedMutableFeature(this.FeatureLayer.NativeHandle, modifiedFeatureHandle);
            // On a failed save the feature's blobs are deleted, so the caller gets only the error
            // code back.
            if (transResult != TransactionErrors.NoError)
                NativeMethods.MutableFeature_DeleteBlobs(modifiedFeatureHandle);
            return transResult;
        }

        /// <summary>
        /// A zero writer saves the feature immediately and records the result text in the row's
        /// RowError, replacing any earlier text. A non-zero writer only queues the modification.
        /// </summary>
        public TransactionErrors SaveModifedFeature(FeatureDataRow feature, System.IntPtr writer, Envelope modifiedExtent)
        {
            using (FeatureHandle modifedFeature = NativeMethods.FeatureLayer_GetCurrentFeatureAsMutable(this.FeatureLayer.NativeHandle, feature.Fid))
            {
                // No current feature exists for this fid, so nothing is written and the call
                // counts as success.
                if (modifedFeature.IsInvalid)
                    return TransactionErrors.NoError;
                this.FeatureLayer.UpdateMutableFeatureValues(modifedFeature, feature, DataRowVersion.Current);
                if (writer == System.IntPtr.Zero)
                {
                    TransactionErrors error = SaveModifiedFeature(modifedFeature);
                    feature.RowError = Transaction.GetTransactionErrorString(error);
                    if (error != TransactionErrors.NoError)
                        return error;
                }
                else
                {
                    NativeMethods.FeatureWriter_ModifyFeature(writer, modifedFeature);
                }
                // Reached only after a successful save or a queued write, so a failed save leaves
                // modifiedExtent untouched.
                modifiedExtent.Union(this.FeatureLayer.ExtractGeometry(modifedFeature).GetExtent());
            }
            return TransactionErrors.NoError;
        }

        /// <summary>
        /// Returns true in every path and passes the writer to the native delete without checking
        /// it for zero.
        /// </summary>
        public bool SaveDeletedFeature(int fid, System.IntPtr writer, Envelope modifiedExtent)
        {
            using (FeatureHandle deletedFeature = NativeMethods.FeatureLayer_GetCurrentFeatureAsMutable(this.FeatureLayer.NativeHandle, fid))
            {
                if (deletedFeature.IsInvalid)
                    return true;
                NativeMethods.FeatureWriter_DeleteFeature(writer, deletedFeature);
                modifiedExtent.Union(this.FeatureLayer.ExtractGeometry(deletedFeature).GetExtent());
            }
            return true;
        }

        public TransactionErrors SaveNewFeature(FeatureHandle newFeatureHandle)
        {
            TransactionErrors transResult = NativeMethods.FeatureLayer_SaveNewMutableFeature(this.FeatureLayer.NativeHandle, newFeatureHandle);
            if (transResult != TransactionErrors.NoError)
                NativeMethods.MutableFeature_DeleteBlobs(newFeatureHandle);
            return transResult;
        }
        /// <summary>
        /// Same two modes as the modify path, but builds a new mutable feature for the row's fid
        /// instead of loading the current one.
        /// </summary>
        public TransactionErrors SaveNewFeature(FeatureDataRow feature, System.IntPtr writer, Envelope modifiedExtent)
        {
            using (FeatureHandle newFeature = NativeMethods.MutableFeature_Create(this.FeatureLayer.NativeHandle, feature.Fid))
            {
                this.FeatureLayer.UpdateMutableFeatureValues(newFeature, feature, DataRowVersion.Current);
                if (writer == System.IntPtr.Zero)
                {
                    TransactionErrors error = SaveNewFeature(newFeature);
                    feature.RowError = Transaction.GetTransactionErrorString(error);
                    if (error != TransactionErrors.NoError)
                        return error;
                }
                else
                {
                    NativeMethods.FeatureWriter_AddFeature(writer, newFeature);
                }
                modifiedExtent.Union(this.FeatureLayer.ExtractGeometry(newFeature).GetExtent());
            }
            return TransactionErrors.NoError;
        }

        public TransactionErrors SaveOriginalFeature(FeatureHandle originalFeatureHandle)
        {
            TransactionErrors transResult = NativeMethods.FeatureLayer_SaveOriginalMutableFeature(this.FeatureLayer.NativeHandle, originalFeatureHandle);
            if (transResult != TransactionErrors.NoError)
                NativeMethods.MutableFeature_DeleteBlobs(originalFeatureHandle);
            return transResult;
        }
        #endregion
    }


    internal class FeatureDataRecordTransaction : FeatureEditsTransaction
    {
        public FeatureDataRecord Record;
        public EditTransactionType TransactionType;
        /// <summary>
        /// Filled with the error text by the modify and add paths; it stays empty for deletes.
        /// </summary>
        public string TransactionError = string.Empty;


        public FeatureDataRecordTransaction(FeatureDataRecord record, EditTransactionType type)
            : base(record.FeatureLayer)
        {
            Record = record;
            TransactionType = type;
        }


        /// <summary>
        /// The result is an Envelope boxed as object. A zero layer handle, or a transaction type
        /// not listed here, yields null.
        /// </summary>
        protected override object ExecuteOnWritingThread()
        {
            //empty cache;
            if (this.FeatureLayer.NativeHandle == System.IntPtr.Zero)
                return null;

            switch (TransactionType)
            {
                case EditTransactionType.DeleteFeature:
                    return DeleteFeature();
                case EditTransactionType.ModifyFeature:
                    return ModifyFeature();
                case EditTransactionType.AddNewFeature:
                    return AddNewFeature();
            }
            return null;
        }


        private Envelope DeleteFeature()
        {
            Envelope extent = new Envelope();
            int[] deleted_fids = new int[] { Record.GetFid() };
            DeleteFeatures(deleted_fids, extent);
            // The record is released after the native delete and before listeners are told about
            // the deleted fid.
            Record.Release();
            OnFeaturesChanged(FeaturesChangedType.FeaturesDeleted, deleted_fids);
            return extent;
        }

        private Envelope ModifyFeature()
        {
            // Edits a copy of the record's native feature, so the record keeps its old state if
            // the save fails.
            FeatureHandle modifiedFeature = NativeMethods.MutableFeature_Copy(Record.NativeHandle);
            this.FeatureLayer.CopyValues(modifiedFeature, Record);
            TransactionErrors error = SaveModifiedFeature(modifiedFeature);
            TransactionError = Transaction.GetTransactionErrorString(error);
            if (error == TransactionErrors.NoError)
            {
                // On success the saved handle is given to the record rather than closed here; on
                // failure it is closed and null is returned.
                Record.Initialize(modifiedFeature);
                OnFeaturesChanged(FeaturesChangedType.FeaturesModified, new int[] { Record.GetFid() });
                return this.FeatureLayer.ExtractGeometry(modifiedFeature).GetExtent();
            }
            else
                modifiedFeature.Close();
            return null;
        }

        private Envelope AddNewFeature()
        {
            int newFid = Record.GetFid();
            // The using block disposes the new feature handle whether or not the save succeeds.
            using (FeatureHandle newFeature = NativeMethods.MutableFeature_Create(this.FeatureLayer.NativeHandle, newFid))
            {
                this.FeatureLayer.CopyValues(newFeature, Record);
                TransactionErrors error = SaveNewFeature(newFeature);
                TransactionError = Transaction.GetTransactionErrorString(error);
                if (error == TransactionErrors.NoError)
                {
                    OnFeaturesChanged(FeaturesChangedType.FeaturesAdded, new int[] { newFid });
                    return this.FeatureLayer.ExtractGeometry(newFeature).GetExtent();
                }
            }
            return null;
        }
    }
}
