/*
 * Runs on the writing thread and pushes a feature data table's pending inserts, updates and
 * deletes into the feature layer's native store. Each saved feature's extent is merged into one
 * envelope, which is returned as the changed area. New and modified rows are revalidated and
 * accepted only when the save reports no error. Deleted rows are accepted as their ids are
 * gathered and are then removed in one batch.
 */
using System;
using System.Collections.Generic;
using System.Data;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices.Transactions
{
    /// <summary>
    /// Saves the pending rows of a feature data table into its feature layer: new rows, then
    /// changed rows, then deleted rows. A row that fails validation or saving keeps its pending
    /// state and its errors; the others are accepted.
    /// </summary>
    internal class FeatureDataTableTransaction : FeatureEditsTransaction
    {
        private readonly FeatureDataTable _dataTable;

        internal FeatureDataTableTransaction(FeatureDataTable dataTable)
            : base(dataTable.FeatureLayer)
        {
            _dataTable = dataTable;
        }

        protected override object ExecuteOnWritingThread()
        {
            // Returns null rather than an envelope when the layer has no native object, so nothing
            // is saved and every row stays pending.
            if (FeatureLayer.NativeHandle == IntPtr.Zero)
            {
                return null;
            }
            Envelope modifiedExtent = new Envelope();
            SaveNewRows(modifiedExtent);
            SaveModifiedRows(modifiedExtent);
            SaveDeletedRows(modifiedExtent);
            return modifiedExtent;
        }

        private bool ValidateRow(FeatureDataRow row)
        {
            // Clears errors left from an earlier attempt so that only this validation decides
            // whether the row is saved.
            row.ClearErrors();
            _dataTable.Validate(row);
            return !row.HasErrors;
        }

        private void SaveNewRows(Envelope modifiedExtent)
        {
            foreach (DataRow row in _dataTable.Select("", "", DataViewRowState.Added))
            {
                FeatureDataRow featureRow = row as FeatureDataRow;
                // A row that is not a feature row or fails validation keeps its Added state, so a
                // later transaction selects it again.
                if (featureRow == null || !ValidateRow(featureRow))
                {
                    continue;
                }
                if (SaveNewFeature(featureRow, IntPtr.Zero, modifiedExtent) == TransactionErrors.NoError)
                {
                    // Accepting turns the row Unchanged, so the next transaction no longer picks
                    // it up.
                    row.AcceptChanges();
                }
            }
        }

        private void SaveModifiedRows(Envelope modifiedExtent)
        {
            foreach (DataRow row in _dataTable.Select("", "", DataViewRowState.ModifiedCurrent))
            {
                FeatureDataRow featureRow = row as FeatureDataRow;
                if (featureRow == null || !ValidateRow(featureRow))
                {
                    continue;
                }
                if (SaveModifedFeature(featureRow, IntPtr.Zero, modifiedExtent) == TransactionErrors.NoError)
                {
                    row.AcceptChanges();
                }
            }
        }

        private void SaveDeletedRows(Envelope modifiedExtent)
        {
            // Select returns an array, so accepting rows inside the loop, which detaches deleted
            // ones, does not disturb the iteration; DeleteFeatures is called even when no ids were
            // gathered.
            List<int> fids = new List<int>();
            foreach (DataRow row in _dataTable.Select("", "", DataViewRowState.Deleted))
            {
                // A deleted row only has its original values.
                fids.Add((int)row[_dataTable.FidColumnIndex, DataRowVersion.Original]);
                row.AcceptChanges();
            }
            DeleteFeatures(fids.ToArray(), modifiedExtent);
        }
    }
}
