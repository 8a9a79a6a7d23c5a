/*
 * Writes the pending edits of a FeatureDataTable to its feature source through one native feature
 * writer. ExecuteOnWritingThread selects the added, then the modified, then the deleted rows by
 * row state, validates each, saves it through the writer and accepts it. It then commits with
 * FeatureWriter_ApplyChanges, raises one FeaturesChanged event per change kind and releases the
 * writer. The returned Envelope carries the changed extent; null means the feature source has no
 * native handle.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Transactions
{
  internal class FeatureDataTableTransaction : FeatureEditsTransaction
  {
    private FeatureDataTable _dataTable;

    internal FeatureDataTableTransaction(FeatureDataTable dataTable)
      : base(dataTable.FeatureSource)
    {
      _dataTable = dataTable;
    }

    protected override object ExecuteOnWritingThread()
    {
      if (FeatureSource.NativeHandle == IntPtr.Zero)//if feature source is not part of the feature cache
        return null;

      Envelope modifiedExtent = new Envelope();
      IntPtr featureWriter = IntPtr.Zero;
      try
      {
        featureWriter = NativeMethods.FeatureSource_CreateFeatureWriter(
          _dataTable.FeatureSource.NativeHandle);

        IList<int> newFids = SaveNewRows(modifiedExtent, featureWriter);
        IList<int> modifiedfids = SaveModifiedRows(modifiedExtent, featureWriter);
        IList<int> deletedfids = SaveDeletedRows(modifiedExtent, featureWriter);

        if (featureWriter != IntPtr.Zero)
        {
          // The extent is emptied before the commit so that only what FeatureWriter_ApplyChanges
          // writes into it is returned.
          modifiedExtent.Clear();
          int[] newOids = null;
          int[] modifiedOids = null;
          int[] deletedOids = null;
          // write the features back to the cache
          NativeMethods.FeatureWriter_ApplyChanges(featureWriter, ref newOids, ref modifiedOids, ref deletedOids,
              modifiedExtent);

          // The id arrays filled by the native commit replace the lists built by the save methods,
          // so the events report the ids the commit returned.
          newFids = newOids;
          modifiedfids = modifiedOids;
          deletedfids = deletedOids;
        }

        OnFeaturesChanged(FeaturesChangedType.FeaturesAdded, newFids);
        OnFeaturesChanged(FeaturesChangedType.FeaturesModified, modifiedfids);
        OnFeaturesChanged(FeaturesChangedType.FeaturesDeleted, deletedfids);
      }
      finally
      {
        // The writer is released in finally, so it is freed even when a save or the commit throws.
        if (featureWriter != IntPtr.Zero)
          NativeMethods.FeatureWriter_Release(featureWriter);
      }

      return modifiedExtent;
    }

    private bool ValidateRow(DataRow row)
    {
      // Errors left from an earlier attempt are cleared first, because the result is read from
      // HasErrors at the end.
      row.ClearErrors();

      // check each column
      DataColumnCollection columns = row.Table.Columns;
      for (int i = 0; i < columns.Count; i++)
      {
        // Columns are matched to the schema by name; table columns that are not in the schema get
        // no check.
        int featureSourceIndex = FeatureSource.Schema.Columns.IndexOf(columns[i].ColumnName); ;
        if (featureSourceIndex >= 0)
        {
          if (featureSourceIndex == FeatureSource.Schema.GeometryColumnIndex)
          {
            row.SetColumnError(i, FeatureSource.GeometryValidationErrorMessage(row[i]));
          }
          else if (featureSourceIndex == FeatureSource.Schema.FidColumnIndex)
          {
            row.SetColumnError(i, FeatureSource.FidValidationErrorMessage(row[i]));
          }
          else if (featureSourceIndex == FeatureSource.Schema.GlobalIdColumnIndex)
          {
            row.SetColumnError(i, FeatureSource.GlobalIdValidationErrorMessage(row[i]));
          }
          else
          {
            DataColumn column = FeatureSource.Schema.Columns[featureSourceIndex];
            if (!column.AllowDBNull && row[i] == DBNull.Value)
            {
              row.SetColumnError(i, Resources.InvalidOperationException_InvalidNullValue);
            }
            else
            {
              // An empty string clears the column error.
              row.SetColumnError(i, string.Empty);
            }
          }
        }
      }

      return !row.HasErrors;
    }

    private IList<int> SaveNewRows(Envelope modifiedExtent, IntPtr writer)
    {
      // The empty filter and sort strings select every row whose state is Added.
      DataRow[] rows = _dataTable.Select("", "", DataViewRowState.Added);
      if (rows == null || rows.Length == 0)
        return null;

      List<int> fids = new List<int>();

      // apply changes
      foreach (DataRow row in rows)
      {
        if (!ValidateRow(row))
          continue;

        FeatureDataRow featureRow = row as FeatureDataRow;

        // A new row must carry a negative fid, for example -1. A row with fid 0 or above gets a
        // RowError and stays Added.
        if (featureRow.Fid >= 0)
        {
          featureRow.RowError = "The fid value is invalid for a new feature, must be smaller than zero";
          continue;
        }

        TransactionErrors tres = SaveNewFeature(featureRow, writer, modifiedExtent);
        // Only rows that saved without error are accepted. Rows that failed keep their Added state
        // and are picked up again by a later transaction.
        if (tres == TransactionErrors.NoError)
        {
          // all successful, accept the changes
          row.AcceptChanges();
          fids.Add(featureRow.Fid);
        }
      }
      return fids;
    }

    private IList<int> SaveModifiedRows(Envelope modifiedExtent, IntPtr writer)
    {
      DataRow[] rows = _dataTable.Select("", "", DataViewRowState.ModifiedCurrent);
      if (rows == null || rows.Length == 0)
        return null;

      List<int> fids = new List<int>();

      // apply changes
      foreach (DataRow row in rows)
      {
        if (!ValidateRow(row))
          continue;

        FeatureDataRow featureRow = row as FeatureDataRow;

        TransactionErrors tres = SaveModifedFeature(featureRow, writer, modifiedExtent);
        if (tres == TransactionErrors.NoError)
        {
          // all successful, accept the changes
          row.AcceptChanges();
          fids.Add(featureRow.Fid);
        }
      }
      return fids;
    }

    private IList<int> SaveDeletedRows(Envelope modifiedExtent, IntPtr writer)
    {
      DataRow[] rows = _dataTable.Select("", "", DataViewRowState.Deleted);

      if (rows == null || rows.Length == 0)
        return null;

      List<int> fids = new List<int>(rows.Length);

      // apply changes
      foreach (DataRow row in rows)
      {
        // The fid is read from the Original version, because the current values of a deleted
        // DataRow cannot be read.
        int originalFid = (int)row[_dataTable.FidColumnIndex, DataRowVersion.Original];
        // When there is no writer, each deleted row is accepted and its fid collected. All of them
        // are then removed in one DeleteFeatures call below.
        if (writer == IntPtr.Zero || SaveDeletedFeature(originalFid, writer, modifiedExtent))
        {
          // all successful, accept the changes
          fids.Add(originalFid);
          // Accepting a deleted row removes it from the table.
          row.AcceptChanges();
        }
      }
      if (writer == IntPtr.Zero)
      {
        DeleteFeatures(fids.ToArray(), modifiedExtent);
      }
      return fids;
    }
  }
}
