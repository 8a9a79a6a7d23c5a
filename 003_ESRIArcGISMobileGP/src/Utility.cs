/*
 * Moves data between a mobile cache and the data behind a map document, for geoprocessing tools.
 * Extract first builds the cache schema from the map document and then pulls each layer's data
 * into it. Synchronize takes each feature source in turn, first bringing in server changes and
 * then sending local edits. Both open a MobileDesktopConnection on the map document with a
 * randomly named scratch folder and open the MobileCache. They reach each feature source's native
 * handle by reflection and pass data package files between DataPackageSyncUtility and the
 * connection, reporting through IGPMessages and an optional step progressor. The remaining helpers
 * look up message text, read the install folder, pick a language folder, query the license and
 * write an opt-in log file.
 */
using System;
using System.Data;
using System.IO;
using System.Collections.Generic;

using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;

using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.DesktopConnection;
using ESRI.ArcGIS.Mobile.Geoprocessing;
using ESRI.ArcGIS.Mobile.Geometries;


using Envelope = ESRI.ArcGIS.Mobile.Geometries.Envelope;
using Attachment = ESRI.ArcGIS.Mobile.FeatureCaching.Attachment;
using Path = System.IO.Path;

namespace ESRI.ArcGIS.Mobile.GP
{
  internal static class Utility
  {
    /// <summary>
    /// False until AutoEnableLogging finds the log file, and checked by every Log call. Because it
    /// is static, one setting covers all tool runs in the process.
    /// </summary>
    private static bool _writeLog;

    /// <summary>
    /// The error and warning codes under the names the create mobile map tool reports them by.
    /// </summary>
    internal enum ErrorWarning
    {
      /// <summary>
      /// Each member takes its value from ErrorWarningCodes, so casting a member to int gives the
      /// code that AddError and GetErrorWarningString expect.
      /// </summary>
      CouldNotDeleteAndReCreateOutputFolder = ErrorWarningCodes.UnableToDeleteOutputFolderContents,
      OutputCacheFolderAlreadyExists = ErrorWarningCodes.OutputAlreadyExists,
      InvalidMapDocument = ErrorWarningCodes.NotValidMxdFile,
      MapDocumentDoesNotExist = ErrorWarningCodes.MapDocDoesNotExist,
      ProblemCopyingAmpTemplateFile = ErrorWarningCodes.UnableToCopyAmpFileToOutput,
      CannotFindAmpTemplateFile = ErrorWarningCodes.UnableToLocateTemplateAmp
    }

    #region <<Sync>>
    /// <summary>
    /// perform bi-directional synchronization
    /// </summary>
    /// <param name="mapDoc">local mxd</param>
    /// <param name="mobileCacheFolder">mobile cache folder</param>
    /// <param name="layers">a list of layers from the mxd document to perform upload/download</param>
    /// <param name="envelope">map extent to perform upload/download</param>
    /// <param name="upload">true to perform upload</param>
    /// <param name="download">true to perform download</param>
    /// <param name="message">IGPMessages a logger</param>
    /// <param name="trackCancel">ITrackCancel to track the cancel event</param>
    static public void Synchronize(string mapDoc,
        string mobileCacheFolder,
        List<string> layers,
        IEnvelope envelope,
        bool upload,
        bool download,
        IGPMessages message,
        ITrackCancel trackCancel)
    {

      Utility.Log("Synchronize begin");

      // Only the cache's existence is checked here. Open is called later, after the connection is
      // initialized, so a missing cache ends the run with error 70005 before any scratch folder is
      // created.
      MobileCache mobileCache = new MobileCache(mobileCacheFolder);
      if (!mobileCache.CacheExists)
      {
        message.AddError(70005, GetErrorWarningString(70005));
        return;
      }

      // The progressor is optional. If trackCancel is only a cancel tracker, `as` yields null and
      // every progress update below is skipped.
      IStepProgressor progress = null;
      if (trackCancel != null)
      {
        progress = trackCancel as IStepProgressor;
      }

      // Gives this run its own scratch folder inside the cache folder for the package files. The
      // finally block deletes it and everything in it.
      string tempPackageFolder = Path.Combine(
                  mobileCacheFolder, Path.GetRandomFileName());

      MobileDesktopConnection mdc = new MobileDesktopConnection();
      try
      {
        System.IO.Directory.CreateDirectory(tempPackageFolder);
        try
        {
          // Initialize binds the connection to the map document and the scratch folder. The
          // returns in these catch blocks still run the finally below, so the connection, cache
          // and scratch folder are released on those paths too.
          mdc.Initialize(mapDoc, tempPackageFolder);
        }
        catch (Exception)
        {
          message.AddError(70002,
              GetErrorWarningString(70002));
          return;
        }

        try
        {
          mobileCache.Open();
        }
        catch (Exception)
        {
          message.AddError(70004,
              GetErrorWarningString(70004));
          return;
        }

        // Defaults to the cache's full extent. A given envelope replaces it corner by corner,
        // converted from the ArcObjects envelope to the mobile Envelope type.
        Envelope syncExtent = new Envelope(mobileCache.FullExtent);
        if (envelope != null)
        {
          syncExtent = new Envelope(envelope.XMin, envelope.YMin, envelope.XMax, envelope.YMax);
        }

        if (progress != null)
        {
          progress.MinRange = 0;
          // One step per layer to process. With a name filter the range is the filter's length, so
          // names that match no feature source leave the bar short of its end.
          if (layers != null && layers.Count > 0)
          {
            progress.MaxRange = layers.Count;
          }
          else
          {
            progress.MaxRange = mobileCache.FeatureSources.Count;
          }
          progress.Show();
        }


        // CreateDirectory has no effect when the folder already exists, so the folder created
        // above is left as it is.
        System.IO.Directory.CreateDirectory(tempPackageFolder);

        string sMsg;
        foreach (FeatureSource fs in mobileCache.FeatureSources)
        {
          // A null or empty filter means every feature source. Otherwise names must match fs.Name
          // exactly, since List.Contains uses string equality.
          if (layers == null || layers.Count <= 0 || layers.Contains(fs.Name))
          {
            // post a message
            sMsg = string.Format(Properties.Resources.PostingUpdatesForLayerFormatString, fs.Name);
            if (progress != null)
            {
              progress.Message = sMsg;
              progress.Step();
            }
            message.AddMessage(sMsg);

            // Download runs first and Upload only when it did not fail. For example, with download
            // true and a failed download, the 70014 warning is added and that layer's upload is
            // skipped. With download false, the first condition is false at once and only the
            // upload runs.
            if (download && !Utility.Download(mdc, fs, syncExtent, tempPackageFolder, true, message))
            {
              message.AddWarning(string.Format(Utility.GetErrorWarningString(70014),
                fs.Name));
            }
            else if (upload && !Utility.Upload(mdc, mobileCache, fs, syncExtent, tempPackageFolder, message))
            {
              message.AddWarning(string.Format(Utility.GetErrorWarningString(70013),
                fs.Name));

            }
            else
            {
              // Cancellation is checked only after a layer that got through both steps, so a layer
              // that produced a warning moves on to the next without checking.
              if (trackCancel != null && !trackCancel.Continue())
              {
                message.AddAbort(Properties.Resources.ReceivedCancelMessage);
                return;
              }

              message.AddMessage(string.Format(Properties.Resources.PostForLayerSuccessfulFormatString, fs.Name));
            }
          }
        }

      }
      catch (Exception ex)
      {
        Utility.Log("Synchronize catch");
        Utility.Log(ex.Message);
        Utility.Log(ex.StackTrace);
        // Upload and Download catch their own exceptions. Anything reaching here comes from the
        // loop or setup, and it ends the remaining layers with error 999999.
        message.AddError(999999, GetErrorWarningString(999999));
      }
      finally
      {
        // Cleanup order is: connection disposed, cache closed and disposed, scratch folder
        // removed, progressor hidden.
        mdc.Dispose();

        if (mobileCache != null)
        {
          mobileCache.Close();
          mobileCache.Dispose();
          mobileCache = null;
        }

        try
        {
          if (System.IO.Directory.Exists(tempPackageFolder))
          {
            // Deletes recursively. An IOException is only logged, so a leftover folder does not
            // change the messages already reported.
            System.IO.Directory.Delete(tempPackageFolder, true);
          }
        }
        catch (IOException err)
        {
          Utility.Log(err.ToString());
        }

        if (progress != null)
        {
          progress.Hide();
        }
      }//try..catch


    }//sync

    /// <summary>
    /// Sends a feature source's local edits, then its attachment edits, through the connection and
    /// commits the server's response back into the cache. It returns false at the first step that
    /// produces no file, reports an error or fails to commit, and the caller then adds the 70013
    /// warning.
    /// </summary>
    static private bool Upload(ESRI.ArcGIS.Mobile.DesktopConnection.MobileDesktopConnection mdc,
      MobileCache mobileCache,
        FeatureSource featureSource,
        Envelope syncExtent,
        string tempPackageFolder,
        IGPMessages message)
    {
      string fsName = featureSource.Name;

      string strError = string.Empty;

      Utility.Log("Upload start: " + fsName);

      try
      {
        //i.e. featuresource handle
        System.Reflection.PropertyInfo pi = featureSource.GetType().GetProperty("NativeHandle",
            System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);
        // NativeHandle is a non-public instance property read by reflection, and its IntPtr is
        // what the native packaging calls take. If the property is absent, pi is null and GetValue
        // throws, which the catch below turns into false.
        IntPtr pFSHandle = (IntPtr)pi.GetValue(featureSource, null);
        if (pFSHandle == System.IntPtr.Zero)
        {
          return false;
        }

        // Edit counts taken before the upload. Subtracting the counts taken after the commit gives
        // the numbers reported as uploaded.
        int bcount = featureSource.GetFeatureCount(EditState.Original);
        int nfCount = featureSource.GetFeatureCount(EditState.Added);
        int ufCount = featureSource.GetFeatureCount(EditState.Modified);
        int tfCount = featureSource.GetFeatureCount(EditState.Deleted);
        // The cache keeps no inserted-then-hidden features (it has no such edit state).
        int scount = 0;

        int nat = 0;
        int dat = 0;
        // Attachment edit counts are read only when the source has an attachment manager with
        // attachments; otherwise both stay 0 and the attachment pass is skipped.
        if (featureSource.AttachmentManager != null && featureSource.AttachmentManager.HasAttachments)
        {
          nat = featureSource.AttachmentManager.GetAttachments(null, EditState.Added).Count;
          dat = featureSource.AttachmentManager.GetAttachments(null, EditState.Deleted).Count;
        }

        string tempInDataPackageFile;
        string tempOutDataPackageFile;
        bool succeeded;
        int insertedCount;
        int updatedCount;
        int deletedCount;
        // The feature pass runs only when there is at least one added, modified or deleted
        // feature.
        if (nfCount + ufCount + tfCount > 0)
        {
          // Package files are named after the feature source inside the scratch folder, so each
          // layer's files are kept apart.
          tempInDataPackageFile = tempPackageFolder + "\\" + fsName + "_ul_UpIn.db";
          tempOutDataPackageFile = string.Empty;
          succeeded = DataPackageSyncUtility.FeatureSourcePackageEdits(pFSHandle,
          tempInDataPackageFile, syncExtent, string.Empty);
          // Whether packaging worked is decided by the file's presence; the value assigned to
          // succeeded is replaced before it is read.
          if (!File.Exists(tempInDataPackageFile))
          {
            return false;
          }

          // ImportChanges applies the edit package through the connection and returns the path of
          // a response package plus error text. A missing response file or any error text fails
          // the layer.
          mdc.ImportChanges(tempInDataPackageFile, out tempOutDataPackageFile, out strError);
          if (!File.Exists(tempOutDataPackageFile) || !string.IsNullOrEmpty(strError))
          {
            return false;
          }

          // The response package is committed into the cache within a copy of the sync extent. The
          // counts read again afterwards show how many edits the commit cleared.
          succeeded = DataPackageSyncUtility.FeatureSourceCommitDataPackage(pFSHandle,
            new Envelope(syncExtent),
          tempOutDataPackageFile);

          if (!succeeded)
          {
            return false;
          }

          bcount = featureSource.GetFeatureCount(EditState.Original);
          insertedCount = featureSource.GetFeatureCount(EditState.Added);
          updatedCount = featureSource.GetFeatureCount(EditState.Modified);
          deletedCount = featureSource.GetFeatureCount(EditState.Deleted);

          // Example: 4 added features before and 1 after gives a message of 3 uploaded. When a
          // count is unchanged, no message is posted for that kind of edit.
          if (nfCount - insertedCount > 0)
          {
            message.AddMessage(string.Format(Properties.Resources.NewFeaturesUploadedFormatString,
              nfCount - insertedCount));
          }
          if (ufCount - updatedCount > 0)
          {
            message.AddMessage(string.Format(Properties.Resources.ModifiedFeaturesUploadedFormatString,
              ufCount - updatedCount));
          }
          if (tfCount - deletedCount > 0)
          {
            message.AddMessage(string.Format(Properties.Resources.DeletedFeaturesUploadedFormatString,
              tfCount - deletedCount));
          }
        }
        // The attachment pass runs after the feature pass and uses its own package file. It only
        // runs when there are added or deleted attachments.
        if (featureSource.AttachmentManager != null && featureSource.AttachmentManager.HasAttachments
            && nat + dat > 0)
        {
          tempInDataPackageFile = tempPackageFolder + "\\" + fsName + "_ul_AttUpIn.db";
          tempOutDataPackageFile = string.Empty;
          string s = string.Empty;
          succeeded = DataPackageSyncUtility.FeatureSourcePackageEdits(pFSHandle,
          tempInDataPackageFile, syncExtent, string.Empty);

          if (!File.Exists(tempInDataPackageFile))
          {
            return false;
          }

          PropertySetClass ps = new PropertySetClass();
          // ImportAttachments receives the cache's attachment storage folder through a property
          // set under the key "AttachPath".
          ps.SetProperty("AttachPath", featureSource.AttachmentManager.AttachmentsStoragePath);
          mdc.ImportAttachments(tempInDataPackageFile, ps, out tempOutDataPackageFile, out strError);
          if (!File.Exists(tempOutDataPackageFile) || !string.IsNullOrEmpty(strError))
          {
            return false;
          }

          succeeded = DataPackageSyncUtility.FeatureSourceCommitDataPackage(pFSHandle,
            new Envelope(syncExtent),
          tempOutDataPackageFile);

          if (!succeeded)
          {
            return false;
          }

          // Unlike the feature messages, both attachment messages are posted even when the
          // difference is 0. For example, 2 added before and 0 after reports 2.
          int navat = featureSource.AttachmentManager.GetAttachments(null, EditState.Added).Count;
          int davat = featureSource.AttachmentManager.GetAttachments(null, EditState.Deleted).Count;

          message.AddMessage(string.Format(Properties.Resources.AttachmentsUploadFormatString, nat - navat));
          message.AddMessage(string.Format(Properties.Resources.AttachmentsDeletedFormatString, dat - davat));
        }
      }
      catch (Exception e)
      {
        // Any exception, including a failed reflection lookup, makes the layer count as not
        // uploaded; the detail goes only to the log.
        Utility.Log("Failed uploading :" + e.ToString());
        return false;
      }

      Utility.Log("Upload succeed: " + featureSource.Name);

      return true;
    }

    /// <summary>
    /// Brings server changes for one feature source into the cache within env, then optionally
    /// fetches attachment files that are missing locally. It returns false when a package is not
    /// produced, the connection reports an error or the server package cannot be applied.
    /// </summary>
    static private bool Download(ESRI.ArcGIS.Mobile.DesktopConnection.MobileDesktopConnection mdc,
        FeatureSource fs, Envelope env, string tempFolder, bool downloadAttachments, IGPMessages message)
    {
      string layerName = fs.Name;
      Utility.Log("download start: " + layerName);
      try
      {
        //i.e. featuresource handle
        System.Reflection.PropertyInfo pi = fs.GetType().GetProperty("NativeHandle",
            System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);
        IntPtr pFSHandle = (IntPtr)pi.GetValue(fs, null);
        if (pFSHandle == System.IntPtr.Zero)
        {
          return false;
        }


        // The in-package describes the cache's current state for this layer within env. The
        // connection uses it to work out what to send back.
        string tempInDataPackageFile = tempFolder + "\\" + layerName + "_dl_In.db";

        DataPackageSyncUtility.FeatureSourcePackageState(pFSHandle,
               tempInDataPackageFile, env, string.Empty);


        if (!File.Exists(tempInDataPackageFile))
        {
          Utility.Log("Failed to create in Data Package");
          return false;
        }

        Utility.Log("tempInDataPackageFile = " + tempInDataPackageFile);


        string outputDataPackage = string.Empty;
        string error = string.Empty;

        // ExportChanges produces the server-side package of changes for that state. A missing
        // output file or any error text fails the layer.
        mdc.ExportChanges(tempInDataPackageFile, env, string.Empty, out outputDataPackage, out error);
        if (!File.Exists(outputDataPackage) || !string.IsNullOrEmpty(error))
        {
          Utility.Log("ExportChanges failed. Error: " + "\r\n" + error);
          return false;
        }

        Utility.Log("OutPackagePathName = " + outputDataPackage);



        // Failures thrown while applying the server package are logged and the layer counts as
        // not downloaded.
        try
        {
          Utility.Log("Start Sync Data package to mc");
          int[] added = null;
          int[] updated = null;
          int[] removed = null;
          int[] received = null;

          // Applies the server package to the cache and fills the four arrays with the affected
          // feature ids. Only their lengths are reported, and received is not reported.
          bool ok = DataPackageSyncUtility.FeatureSourceSynchronizeServerDataPackage(
                       pFSHandle, ref added, ref updated, ref removed, ref received, outputDataPackage);

          if (!ok)
          {
            Utility.Log("SynchronizeDataPage failed.");
            return false;
          }

          // The arrays may stay null when the native call returns no list, so each is checked
          // before its length is read.
          if (added != null && added.Length > 0)
          {
            message.AddMessage(string.Format(Properties.Resources.FeaturesAddedToCacheFormatString, added.Length));
          }

          if (updated != null && updated.Length > 0)
          {
            message.AddMessage(string.Format(Properties.Resources.FeaturesUpdatedInCacheFormatString, updated.Length));
          }

          if (removed != null && removed.Length > 0)
          {
            message.AddMessage(string.Format(Properties.Resources.FeaturesRemovedFromCacheFormatString, removed.Length));
          }

          Utility.Log("SynchronizeDataPage succeed.");
        }
        catch (Exception e)
        {
          Utility.Log(e.ToString());
          return false;
        }

        //download attachment
        if (downloadAttachments && fs.AttachmentManager != null && fs.AttachmentManager.HasAttachments)
        {
          Utility.Log("export attachment for " + layerName);
          //downloading attachments
          IList<int> idList = new List<int>();
          // Only attachments in the Original state whose files are absent on disk are requested.
          foreach (Attachment att in fs.AttachmentManager.GetAttachments(null, EditState.Original))
          {
            if (!att.FileExist)
            {
              idList.Add(att.Id);
            }
          }

          // Returns early when no attachment file is missing, skipping the success log line below.
          if (idList.Count == 0)
          {
            return true;
          }

          int[] ids = new int[idList.Count];
          idList.CopyTo(ids, 0);

          string attTempInDataPackage = tempFolder + "\\" + layerName + "_dl_AttIn.db";

          DataPackageSyncUtility.FeatureSourcePackageStateForDownloadAttachments(pFSHandle,
            attTempInDataPackage, ids);

          // If no attachment package file was produced, the attachment step is skipped and the
          // layer still counts as downloaded.
          if (File.Exists(attTempInDataPackage))
          {
            ILongArray attachmentIds;
            IStringArray attachmentFileList;

            string strError = string.Empty;

            // ExportAttachments returns the ids of the downloaded attachments and the paths of
            // their files, read pairwise by index below.
            mdc.ExportAttachments(attTempInDataPackage, out attachmentIds,
              out attachmentFileList, out strError);

            if (!string.IsNullOrEmpty(strError))
            {
              Utility.Log("error downloading attachments.");
              message.AddWarning(string.Format(GetErrorWarningString(70014), layerName));
              return false;
            }

            if (attachmentIds != null && attachmentIds.Count > 0)
            {
              // The Attachments folder and a per-layer subfolder are created under the cache's
              // storage path if absent.
              string attStoragePath = Path.Combine(fs.MobileCache.StoragePath, "Attachments");
              if (!System.IO.Directory.Exists(attStoragePath))
              {
                System.IO.Directory.CreateDirectory(attStoragePath);
              }

              string fsAttDir = Path.Combine(attStoragePath, layerName);

              if (!System.IO.Directory.Exists(fsAttDir))
              {
                System.IO.Directory.CreateDirectory(fsAttDir);
              }

              // Index i picks an id and a file path from the two lists. Any existing file at the
              // attachment's FilePath is deleted first, because File.Move throws when the
              // destination exists. Ids with no matching Original attachment leave their
              // downloaded file where it is.
              for (int i = 0; i < attachmentFileList.Count; i++)
              {
                Attachment attachment = fs.AttachmentManager.GetAttachmentUsingAttachmentId(
                    attachmentIds.get_Element(i), EditState.Original);
                if (attachment != null)
                {
                  string filePath = attachment.FilePath;

                  if (File.Exists(filePath))
                  {
                    File.Delete(filePath);
                  }

                  File.Move(attachmentFileList.get_Element(i), filePath);
                }
              }

              // Reports the number of ids returned, not the number of files moved.
              if (attachmentIds.Count > 0)
              {
                message.AddMessage(string.Format(Properties.Resources.AttachmentsAddedToCacheFormatString,
                  attachmentIds.Count));
              }
            }
          }//checking attachment file processed
        }//download attachments

      }
      catch (Exception e)
      {
        // Any exception in the whole download, attachments included, counts as a failed layer and
        // is only logged.
        Utility.Log("Failed downloading :" + e.ToString());
        return false;
      }

      Utility.Log("download succeed: " + fs.Name);

      return true;
    }
    #endregion

    /// <summary>
    /// Creates the mobile cache in the output folder from the map document's map and, unless only
    /// the map's schema is asked for, extracts the layers' data into it within the extent.
    /// </summary>
    static public bool Extract(string mapDoc,
        string outputFolder,
        bool mapSchemaOnly,
        Envelope extent,
        List<string> layers,
        string version,
        IGPMessages message,
        ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr,
        ITrackCancel trackCancel)
    {
      message.AddMessage(Properties.Resources.CreatingMobileCacheSchema);
      // This connection is opened on the output folder itself and disposed when the schema is
      // built. The data step opens a second connection with its own scratch folder.
      using (MobileDesktopConnection mdc = new MobileDesktopConnection())
      {
        try
        {
          mdc.Initialize(mapDoc, outputFolder);
        }
        catch (Exception e)
        {
          Utility.Log("Error creating MDC, " + e.Message);
          message.AddError(ErrorWarningCodes.ErrorOpeningMapDocument, GetErrorWarningString(ErrorWarningCodes.ErrorOpeningMapDocument));
          return false;
        }

        try
        {
          // CreateCache writes the cache schema for the map document's layers into the output
          // folder, which the data step then opens as a MobileCache.
          mdc.CreateCache(new ESRI.ArcGIS.Mobile.MobileServices.MobileCache(outputFolder));
        }
        catch (Exception e)
        {
          Utility.Log("error creating mobile cache schema " + e.ToString());
          message.AddError(ErrorWarningCodes.ErrorCreatingMobileCacheSchema, GetErrorWarningString(ErrorWarningCodes.ErrorCreatingMobileCacheSchema));
          return false;
        }
      }

      // Schema only: the cache is left with no data, and no scratch folder or second connection is
      // made.
      if (mapSchemaOnly)
      {
        return true;
      }

      // Converts the mobile Envelope into an ArcObjects envelope for the overload below. A null
      // extent stays null, so that overload uses the cache's full extent.
      IEnvelope envelope = null;
      if (extent != null)
      {
        envelope = new EnvelopeClass();
        envelope.XMin = extent.XMin;
        envelope.YMin = extent.YMin;
        envelope.XMax = extent.XMax;
        envelope.YMax = extent.YMax;
      }
      // Attachments are always downloaded on this path.
      return Extract(mapDoc, outputFolder, layers, true, version, envelope, message, trackCancel);
    }

    static public bool Extract(string mapDoc,
        string outputFolder,
        List<string> layers,
        bool downloadAttachments,
        string version,
        IEnvelope envelope,
        IGPMessages message,
        ITrackCancel trackCancel)
    {

      Utility.Log("extract begin");

      IStepProgressor progress = null;
      if (trackCancel != null)
      {
        progress = trackCancel as IStepProgressor;
      }

      // The scratch folder sits inside the output folder, which is also the cache folder opened
      // below.
      string tempFolder = Path.Combine(outputFolder, Path.GetRandomFileName());
      System.IO.Directory.CreateDirectory(tempFolder);

      ESRI.ArcGIS.Mobile.DesktopConnection.MobileDesktopConnection mdc = 
        new ESRI.ArcGIS.Mobile.DesktopConnection.MobileDesktopConnection();

      try
      {
        mdc.Initialize(mapDoc, tempFolder);
      }
      catch (Exception e)
      {
        Utility.Log("Error creating MDC, " + e.Message);
        // Failures to initialize the connection and to open the cache both report 70002.
        message.AddError(70002,
            GetErrorWarningString(70002));
        return false;
      }
     

      MobileCache mobileCache = new MobileCache(outputFolder);
      try
      {
        mobileCache.Open();
      }
      catch (Exception e)
      {
        Utility.Log("error opening mobile cache " + e.ToString());
        message.AddError(70002, GetErrorWarningString(70002));
        return false;
      }

      // As for Synchronize, no layer named means every feature source.
      if (layers == null || layers.Count == 0)
      {
        // Replaces a null or empty list with every feature source's name, so progress and the loop
        // below work from the same list.
        layers = new List<string>();
        foreach (FeatureSource fs in mobileCache.FeatureSources)
        {
          layers.Add(fs.Name);
        }
      }

      Envelope syncExtent = mobileCache.FullExtent;
      if (envelope != null)
      {
        syncExtent = new Envelope(envelope.XMin, envelope.YMin, envelope.XMax, envelope.YMax);
      }

      if (progress != null)
      {
        progress.MinRange = 0;
        if (layers != null && layers.Count > 0)
        {
          progress.MaxRange = layers.Count;
        }
        else
        {
          progress.MaxRange = mobileCache.FeatureSources.Count;
        }
        progress.Show();
      }

      try
      {
        // Each name must match a feature source in the cache.
        foreach (string fsName in layers)
        {
          Log("Start processing " + fsName);
          // Looks up the feature source by its name from the list.
          FeatureSource fs = mobileCache.FeatureSources[fsName];

          //progress
          string sMsg = string.Format(Properties.Resources.ExtractingLayerFormatString, fsName);
          if (progress != null)
          {
            progress.Message = sMsg;
            progress.Step();
          }
          message.AddMessage(sMsg);
          

          // A failed layer gets the 70014 warning and the loop continues, skipping that layer's
          // cancellation check.
          if (Download(mdc, fs, syncExtent, tempFolder, downloadAttachments, message))
          {
            message.AddMessage(string.Format(
              Properties.Resources.ExtractSuccessfulForLayerFormatString, fsName));

            Utility.Log("succeed exporting " + fsName);
          }
          else
          {
            message.AddWarning(string.Format(
                 GetErrorWarningString(70014), fsName));
            Utility.Log("failed exporting " + fsName);
            continue;
          }

          // Cancelling returns false with an abort message. The finally block still closes the
          // cache, disposes the connection and removes the scratch folder.
          if (trackCancel != null && !trackCancel.Continue())
          {
            message.AddAbort(Properties.Resources.ReceivedCancelMessage);
            return false;
          }


        }

      }
      catch (Exception)
      {
        // Exceptions outside Download stop the remaining layers and make Extract return false with
        // error 999999.
        message.AddError(999999, GetErrorWarningString(999999));
        return false;
      }
      finally
      {
        // The cache is closed before the connection is disposed, and the scratch folder is removed
        // last.
        if (mobileCache != null)
        {
          mobileCache.Close();
          mobileCache.Dispose();
          mobileCache = null;
        }

        if (mdc != null)
        {
          mdc.Dispose();
          mdc = null;
        }


        try
        {
          if (System.IO.Directory.Exists(tempFolder))
          {
            System.IO.Directory.Delete(tempFolder, true);
          }
        }
        catch (IOException err)
        {
          Utility.Log(err.ToString());
        }

        if (progress != null)
        {
          progress.Hide();
        }
      }//try..catch

      Utility.Log("extract end");

      // True even when some layers failed; those failures appear only as warnings.
      return true;
    }

    static public string GetErrorWarningString(int code)
    {
      // A new message manager is made on each call, and the text is whatever it holds for the
      // code.
      IGPMessageManager messageManager  = new GPMessageManagerClass();
      return messageManager.GetMessage(code);
    }

    static public string GetInstallDir()
    {
      // The default folder is used unless the registry key exists and holds an InstallDir value.
      string installDir="C:\\Program Files\\ArcGIS\\Mobile10.2.1";
      Microsoft.Win32.RegistryKey AGORegKey = 
          Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\ESRI\Mobile10.2.1");
      if (AGORegKey != null)
      {
        object installdirValue = AGORegKey.GetValue("InstallDir");
        if (installdirValue != null)
        {
          installDir = installdirValue.ToString();
        }
      }

      return installDir;
    }

    static public string GetLanguageCountryFolder(string folderPath)
    {
      string languageCountry;
      try
      {
        //get current culture, aka how mobile client is configured.
        ESRI.ArcGIS.esriSystem.IArcGISLocale arcGisLocale = new ESRI.ArcGIS.esriSystem.ArcGISLocaleClass();
        // The culture comes from the ArcGIS locale's language id, not from the thread's UI
        // culture.
        System.Globalization.CultureInfo arcGisLocaleCulture = new System.Globalization.CultureInfo(arcGisLocale.LangID);
        //get subfolder under toolbox
        string[] langSubFolder = Directory.GetDirectories(folderPath, "*", System.IO.SearchOption.TopDirectoryOnly);
        //compare the full culture string or 2-letter string
        foreach (string lang in langSubFolder)
        {
          // The first pass matches the full culture name at the end of a subfolder path, ignoring
          // case. For example, with culture "de-DE" and a subfolder ending "de-DE", it returns
          // "de-de".
          if (lang.ToLower().EndsWith(arcGisLocaleCulture.Name.ToLower()))
          {
            languageCountry = arcGisLocaleCulture.Name.ToLower();
            return languageCountry;
          }
        }
        foreach (string lang in langSubFolder)
        {
          // The second pass falls back to the two-letter language. For example, with culture
          // "de-DE" and only a subfolder ending "de", it returns "de".
          if (lang.ToLower().EndsWith(arcGisLocaleCulture.TwoLetterISOLanguageName.ToLower()))
          {
            languageCountry = arcGisLocaleCulture.TwoLetterISOLanguageName.ToLower();
            return languageCountry;
          }
        }
      }
      catch (Exception) { }
      // Returns an empty string when no subfolder matches or when any step throws, such as for a
      // missing folder or an unknown language id.
      return "";
    }

    static public bool IsLicensed()
    {
      IAoInitialize m_AOLicenseInitializer = new AoInitializeClass();
      ILicenseInformation _ILicenseInformation = (ILicenseInformation)m_AOLicenseInitializer;
      // Asks for the name of the initialized product; when these calls return without throwing,
      // the method returns true.
      _ILicenseInformation.GetLicenseProductName(m_AOLicenseInitializer.InitializedProduct());

      return true;
    }

    static public void AutoEnableLogging()
    {
      // Logging turns on only if the log file already exists, so creating that file beforehand is
      // what opts a machine in.
      Utility._writeLog = System.IO.File.Exists(@"c:\temp\MobileGpTools.txt");
    }

    static public void Log(string s)
    {
      // With logging off, Log does nothing, so the many Log calls cost almost nothing by default.
      if (!Utility._writeLog) return;

      try
      {
        if (!System.IO.Directory.Exists(@"c:\temp")) System.IO.Directory.CreateDirectory(@"C:\temp");
        // Opens the file in append mode for each line, so each message is written and the file
        // closed before the next call.
        System.IO.StreamWriter writer=new System.IO.StreamWriter(@"c:\temp\MobileGpTools.txt", true);
        writer.WriteLine(s);
        // Any exception while writing is swallowed, so logging can never change a tool's result.
        writer.Close();
      }
      catch (Exception) { }
    }
  }
}
