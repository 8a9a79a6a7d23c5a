#region using

using System;
using System.Data;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;

#endregion

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Transactions
{
    internal abstract class FeatureEditsTransaction : Transaction
    {
        #region constructor

        protected FeatureEditsTransaction(FeatureSource layer)
            : base(layer)
        { }

        #endregion

        #region update and save

        /// <summary>
        /// Cancels update of the feature with the specified fid and save. 
        /// Also returns modified extent.
        /// </summary>
        public void CancelFeatureUpdate(int fid, Envelope modifiedExtent)
        {
            Envelope envelope = new Envelope();
            // A single fid is passed as a one-element array with count 1. The native call fills
            // the envelope with the affected area.
            NativeMethods.FeatureSource_CancelFeatureUpdates(FeatureSource.NativeHandle, envelope, new int[] { fid }, 1);

            // The caller's envelope is grown in place and acts as an output parameter.
            modifiedExtent.Union(envelope);
        }

        /// <summary>
        /// Deletes an array of features with the specified fids and saves the modifications. 
        /// Also returns modified extent.
        /// </summary>
        public void DeleteFeatures(int[] fids, Envelope modifiedExtent)
        {
            // Null or empty input leaves modifiedExtent unchanged and makes no native call.
            if (fids == null || fids.Length == 0)
                return;

            Envelope envelope = new Envelope();
            NativeMethods.FeatureSource_DeleteFeatures(FeatureSource.NativeHandle, envelope, fids, fids.Length);

            modifiedExtent.Union(envelope);
        }

        /// <summary>
        /// Saves a feature that was modified. 
        /// The feature should have been marked as modified when it was modified.
        /// </summary>
        public TransactionErrors SaveModifiedFeature(FeatureHandle modifiedFeatureHandle)
        {
            TransactionErrors error = NativeMethods.FeatureSource_SaveModifiedFeature(FeatureSource.NativeHandle, modifiedFeatureHandle);
            // On failure the feature's blobs are deleted. SaveNewFeature and SaveOriginalFeature
            // follow the same rule.
            if (error != TransactionErrors.NoError)
                NativeMethods.MutableFeature_DeleteBlobs(modifiedFeatureHandle);

            return error;
        }

        /// <summary>
        /// Saves a feature that was modified. 
        /// The feature should have been marked as modified when it was modified.
        /// Also returns modified extent.
        /// </summary>
        public TransactionErrors SaveModifedFeature(FeatureDataRow feature, IntPtr writer, Envelope modifiedExtent)
        {
            using (FeatureHandle featureHandle = NativeMethods.FeatureSource_GetCurrentFeatureAsMutable(FeatureSource.NativeHandle, feature.Fid))
            {
                // A fid with no current feature is reported as success, and nothing is written or
                // added to the extent.
                if (featureHandle.IsInvalid)
                    return TransactionErrors.NoError;

                FeatureSource.UpdateMutableFeatureValues(featureHandle, feature, DataRowVersion.Current);

                // With no writer, the feature is saved immediately and the row's RowError is set
                // from the result. With a writer, the edit is queued and no error is checked.
                if (writer == IntPtr.Zero)
                {
                    TransactionErrors error = SaveModifiedFeature(featureHandle);
                    feature.RowError = GetTransactionErrorString(error);
                    if (error != TransactionErrors.NoError)
                        return error;
                }
                else
                    NativeMethods.FeatureWriter_ModifyFeature(writer, featureHandle);

                // The extent is grown only after a successful save or a queued write.
                modifiedExtent.Union(FeatureSource.ExtractGeometry(featureHandle).Extent);
            }

            return TransactionErrors.NoError;
        }

        public bool SaveDeletedFeature(int fid, IntPtr writer, Envelope modifiedExtent)
        {
            using (FeatureHandle featureHandle = NativeMethods.FeatureSource_GetCurrentFeatureAsMutable(FeatureSource.NativeHandle, fid))
            {
                    if (featureHandle.IsInvalid)
                        return true;

                    NativeMethods.FeatureWriter_DeleteFeature(writer, featureHandle);
                    modifiedExtent.Union(FeatureSource.ExtractGeometry(featureHandle).Extent);
            }

            return true;

        }

        /// <summary>
        /// Saves a feature that was added. 
        /// The feature should have been marked as new when it was added.
        /// </summary>
        public TransactionErrors SaveNewFeature(FeatureHandle newFeatureHandle)
        {
            TransactionErrors error = NativeMethods.FeatureSource_SaveNewFeature(FeatureSource.NativeHandle, newFeatureHandle);
            if (error != TransactionErrors.NoError)
                NativeMethods.MutableFeature_DeleteBlobs(newFeatureHandle);

            return error;
        }

        /// <summary>
        /// Creates a temporary feature from the FeatureDataRow, 
        /// saves the temporary feature to the feature source. 
        /// Also returns the modified extent.
        /// </summary>
        public TransactionErrors SaveNewFeature(FeatureDataRow feature, IntPtr writer, Envelope modifiedExtent)
        {
            // The new feature takes the row's Fid and current values before it is saved or queued.
            using (FeatureHandle featureHandle = NativeMethods.MutableFeature_Create(FeatureSource.NativeHandle, feature.Fid))
            {
                FeatureSource.UpdateMutableFeatureValues(featureHandle, feature, DataRowVersion.Current);

                if (writer == IntPtr.Zero)
                {
                    TransactionErrors error = SaveNewFeature(featureHandle);
                    feature.RowError = GetTransactionErrorString(error);
                    if (error != TransactionErrors.NoError)
                        return error;
                }
                else
                    NativeMethods.FeatureWriter_AddFeature(writer, featureHandle);

                modifiedExtent.Union(FeatureSource.ExtractGeometry(featureHandle).Extent);
            }

            return TransactionErrors.NoError;
        }

        /// <summary>
        /// Saves the original version of a modified feature. 
        /// </summary>
        public TransactionErrors SaveOriginalFeature(FeatureHandle originalFeatureHandle)
        {
            TransactionErrors error = NativeMethods.FeatureSource_SaveOriginalFeature(FeatureSource.NativeHandle, originalFeatureHandle);
            if (error != TransactionErrors.NoError)
                NativeMethods.MutableFeature_DeleteBlobs(originalFeatureHandle);

            return error;
        }

        #endregion

    }
}
