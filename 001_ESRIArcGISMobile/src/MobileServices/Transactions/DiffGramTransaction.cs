/*
 * Applies the pending row changes of a FeatureDataTable to its feature layer on the writing thread
 * in three passes: deleted rows first, then modified rows, then added rows, each chosen from the
 * table by DataViewRowState. For each row, the edit state the layer has stored for that fid
 * decides the path. The feature's original values may be saved first, an earlier edit may be
 * cancelled, or the change is simply written. All three passes receive the same envelope, and each
 * pass that counts any fid raises one FeaturesChanged notification.
 */
using System;
using System.Collections.Generic;
using System.Data;
using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.MobileServices.Transactions
{
  internal class DiffGramTransaction : FeatureEditsTransaction
  {
    private FeatureDataTable m_dataTable;

    public DiffGramTransaction(FeatureDataTable dataTable)
      : base(dataTable.FeatureLayer)
    {
      m_dataTable = dataTable;
    }

    /// <summary>
    /// The summed counts only decide the result: null when no pass counted a feature, otherwise the
    /// envelope that every save, delete and cancel call was given.
    /// </summary>
    protected override object ExecuteOnWritingThread()
    {
      Geometries.Envelope modifiedExtent = new ESRI.ArcGIS.Mobile.Geometries.Envelope();
      int totalFeatureCount = 0;

      totalFeatureCount += DeleteFeatures(modifiedExtent);
      totalFeatureCount += ModifyFeatures(modifiedExtent);
      totalFeatureCount += this.AddNewFeature(modifiedExtent);

      if(totalFeatureCount == 0)
        return null;

      return modifiedExtent;
    }

    private int AddNewFeature(ESRI.ArcGIS.Mobile.Geometries.Envelope modifiedExtent)
    {
      DataRow[] rows = this.m_dataTable.Select(
          "", 
          "",
          System.Data.DataViewRowState.Added);

      if (rows.Length == 0)
        return 0;

      // Maps the global id to the fid of each feature the layer already stores as Added. A row
      // whose global id is found reuses that fid; only unknown rows draw a new fid from GetNewFID.
      // Dictionary.Add throws if the reader yields one global id twice.
      Dictionary<GlobalId, int> globalIdToFidLookup = 
        new Dictionary<GlobalId, int>();

      using (FeatureDataReader reader = 
          new FeatureDataReader(this.FeatureLayer, null, EditState.Added, 
          new string[] { this.FeatureLayer.GlobalIdColumnName }))
      {
        while (reader.Read())
        {
          globalIdToFidLookup.Add(reader.GetGlobalId(), reader.GetFid());
        }
      }// end using

      // The fid column is writable only while fids are assigned. The finally block restores
      // ReadOnly even when a save throws.
      m_dataTable.Columns[m_dataTable.FidColumnIndex].ReadOnly = false;

      List<int> fids = new List<int>();

      try
      {
        foreach(DataRow row in rows)
        {
          FeatureDataRow feature = row as FeatureDataRow;

          //assign fids to new features based on their globalids

          int fid;
          if (globalIdToFidLookup.TryGetValue(feature.GlobalId, out fid))
          {
            feature.Fid = fid;
          }
          else
          {
            feature.Fid = this.FeatureLayer.GetNewFID();
          }

          this.SaveNewFeature(feature, IntPtr.Zero, modifiedExtent);
          fids.Add(feature.Fid);
        }
      }
      finally
      {
        m_dataTable.Columns[m_dataTable.FidColumnIndex].ReadOnly = true;
      }

      if (fids.Count > 0)
      {
        this.OnFeaturesChanged(FeaturesChangedType.FeaturesModified, fids);
      }

      return fids.Count;
    }
    private int ModifyFeatures(ESRI.ArcGIS.Mobile.Geometries.Envelope modifiedExtent)
    {
      DataRow[] rows = this.m_dataTable.Select(
         "",
         "",
         System.Data.DataViewRowState.ModifiedCurrent);

      if (rows.Length == 0)
        return 0;

      List<int> fids = new List<int>();

      foreach (DataRow row in rows)
      {
        FeatureDataRow feature = row as FeatureDataRow;

        //get the original values from the modified row
        int origFid = Convert.ToInt32(feature[this.m_dataTable.FidColumnIndex, DataRowVersion.Original]);

        // The fid comes from the Original row version, so the lookup uses the fid the layer stored
        // even if the row's fid value was edited. For a NotDefined feature the original values are
        // saved first. If that fails, the row is skipped with the error left in its RowError.
        EditState originalState = this.FeatureLayer.GetStoredEditState(origFid);

        switch (originalState)
        {
          case EditState.NotDefined:

            TransactionErrors errorCode = this.SaveOriginalFeature(feature);

            if (errorCode != TransactionErrors.NoError)
              continue;

            this.SaveModifedFeature(feature, IntPtr.Zero, modifiedExtent);
            break;

          case EditState.Original:
            this.SaveModifedFeature(feature, IntPtr.Zero, modifiedExtent);
            // Rows whose stored state was Original or Deleted are written but neither counted nor
            // included in the notification.
            continue; //do not add the fid to the list

          case EditState.Deleted:
            this.CancelFeatureUpdate(origFid, modifiedExtent);
            this.SaveModifedFeature(feature, IntPtr.Zero, modifiedExtent);
            continue; //do not add the fid to the list

          case EditState.Modified:
            this.SaveModifedFeature(feature, IntPtr.Zero, modifiedExtent);
            break;

          case EditState.Added:
            this.SaveModifedFeature(feature, IntPtr.Zero, modifiedExtent);
            break;

          default:
            break;
        }


        fids.Add(origFid);
      }

      if (fids.Count > 0)
      {
        this.OnFeaturesChanged(FeaturesChangedType.FeaturesModified, fids);
      }

      return fids.Count;
    }
    private int DeleteFeatures(ESRI.ArcGIS.Mobile.Geometries.Envelope modifiedExtent)
    {
      DataRow[] rows = this.m_dataTable.Select(
        "",
        "",
        System.Data.DataViewRowState.Deleted);

      if (rows.Length == 0)
        return 0;

      List<int> fids = new List<int>();

      foreach (DataRow row in rows)
      {
        FeatureDataRow feature = row as FeatureDataRow;
        int fid = Convert.ToInt32(feature[this.m_dataTable.FidColumnIndex, DataRowVersion.Original]);
        EditState originalState = this.FeatureLayer.GetStoredEditState(fid);

        switch (originalState)
        {
          // As in ModifyFeatures, a never-edited feature has its original saved before the delete,
          // and it is skipped if that fails.
          case EditState.NotDefined:

            TransactionErrors errorCode = this.SaveOriginalFeature(feature);

            if (errorCode != TransactionErrors.NoError)
              continue;

            this.DeleteFeatures(new int[] { fid }, modifiedExtent);

            break;

          case EditState.Original:
            this.DeleteFeatures(new int[] { fid }, modifiedExtent);
            break;

          case EditState.Modified:
            // A Modified feature has its update cancelled before it is deleted. An Added feature
            // only has its addition cancelled, and no delete is issued.
            this.CancelFeatureUpdate(fid, modifiedExtent);
            this.DeleteFeatures(new int[] { fid }, modifiedExtent);
            break;

          case EditState.Added:
            this.CancelFeatureUpdate(fid, modifiedExtent);
            break;

          default:
            break;
        }

        // Every row that gets past the switch is counted, including rows in the default case,
        // where nothing was written.
        fids.Add(fid);
      }

      if (fids.Count > 0)
      {
        this.OnFeaturesChanged(FeaturesChangedType.FeaturesDeleted, fids);
      }

      return fids.Count;

    }
    /// <summary>
    /// Builds a native mutable feature for the original fid from the row's Original values and
    /// saves it. The result is stored as text in RowError and returned so callers can skip the row;
    /// the using block disposes the handle.
    /// </summary>
    private TransactionErrors SaveOriginalFeature(FeatureDataRow feature)
    {
      TransactionErrors retVal = TransactionErrors.NoError;

      int fid = Convert.ToInt32(feature[this.m_dataTable.FidColumnIndex, DataRowVersion.Original]);

      using (FeatureHandle handle =
          NativeMethods.MutableFeature_Create(this.FeatureLayer.NativeHandle, fid))
      {
        this.FeatureLayer.UpdateMutableFeatureValues(handle, feature, DataRowVersion.Original);

        retVal = this.SaveOriginalFeature(handle);

        feature.RowError = Transaction.GetTransactionErrorString(retVal);
      }

      return retVal;
    }

  }
}
