/*
 * Keeps a feature layer of a mobile cache in step with a map service by sending local edits up and
 * pulling server features down. Synchronize checks the connection and state, marks the agent
 * Synchronizing, runs Upload and then Download, and stores any exception in the returned results
 * instead of throwing it. Upload streams deleted, modified and added features into one binary
 * request, sends it in batches once the buffer reaches the connection's recommended size, and
 * commits each server reply to the layer. Download splits the requested extent into pieces whose
 * server feature counts fit the download threshold and applies each piece's response through a
 * transaction. Both paths read the direction setting, the forceRefresh flag, the layer,
 * CacheVersion and Canceled.
 */
using ESRI.ArcGIS.Mobile.MobileServices.Transactions;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.IO;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// Synchronization Agent for the FeatureLayer type.
    /// </summary>
    public class FeatureLayerSyncAgent : SyncAgent, ILayerSyncAgent
    {
        #region Constructors

        /// <summary>
        /// Creates a new instance of the FeatureLayerSyncAgent type.
        /// </summary>
        /// <param name="mapDocumentConnection">The remote connection to use when synchronizing the FeatureLayer.</param>
        public FeatureLayerSyncAgent(MapDocumentConnection mapDocumentConnection)
            : base(mapDocumentConnection)
        {
            // With only a connection the layer is still null, so IsValid stays false until
            // FeatureLayer is set.
            SynchronizationDirection = SyncDirection.Bidirectional;
        }

        /// <summary>
        /// Takes the mobile cache from the layer; a connection must still be supplied, because
        /// Synchronize refuses to run without a valid MapDocumentConnection.
        /// </summary>
        public FeatureLayerSyncAgent(FeatureLayer featureLayer)
            : base(featureLayer.MobileCache)
        {
            SynchronizationDirection = SyncDirection.Bidirectional;
            FeatureLayer = featureLayer;
        }

        public FeatureLayerSyncAgent(FeatureLayer featureLayer, MapDocumentConnection connection)
            : this(featureLayer)
        {
            // Assigned after the chained constructor has already set the layer and the direction.
            MapDocumentConnection = connection;
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Specifies the direction to use when synchronizing data.
        /// </summary>
        public SyncDirection SynchronizationDirection
        {
            get { return synchronizationDirection; }
            set { synchronizationDirection = value; }
        }

        /// <summary>
        /// The layer being managed by the agent.
        /// </summary>
        public FeatureLayer FeatureLayer
        {
            get { return layer; }
            set
            {
                // The layer can only be swapped while the agent is Ready, so a running
                // synchronization keeps the layer it started with.
                if (State != SyncState.Ready) throw new InvalidOperationException();
                layer = value;
            }
        }

        /// <summary>
        /// Exposes the same field through the interface, so the Ready-state check in the
        /// FeatureLayer setter applies here too.
        /// </summary>
        MobileCacheLayer ILayerSyncAgent.Layer
        {
            get { return FeatureLayer; }
            // The cast yields null for a layer that is not a FeatureLayer, and a null layer makes
            // IsValid false.
            set { FeatureLayer = value as FeatureLayer; }
        }

        bool ILayerSyncAgent.ForceRefresh
        {
            // When true, DecomposeExtent requests the whole filter extent instead of only the
            // layer's missing data areas, and the flag is also handed to each download
            // transaction.
            get { return forceRefresh; }
            set { forceRefresh = value; }
        }

        /// <summary>
        /// Specifies if the agent contains enough information to synchronize. 
        /// </summary>
        public override bool IsValid
        {
            get { return base.IsValid && FeatureLayer != null; }
        }

        public QueryFilter DownloadFilter
        {
            // Download replaces a null filter and gives a filter with no spatial constraint the
            // cache extent. That geometry is set on this same object, so the property afterwards
            // holds a spatially constrained filter.
            get { return downloadFilter; }
            set { downloadFilter = value; }
        }

        public QueryFilter UploadFilter
        {
            // Upload treats this the same way as DownloadFilter: null becomes a new filter, and a
            // filter without a spatial constraint gets the cache extent set on it.
            get { return uploadFilter; }
            set { uploadFilter = value; }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Synchronizes the FeatureLayer.
        /// </summary>
        /// <returns>An object with the results of the this synchronization process.</returns>
        public override SyncResults Synchronize()
        {
            // Checked before the try block, so an invalid agent throws to the caller rather than
            // being recorded in the results.
            if (!IsValid) throw new InvalidOperationException();
            FeatureLayerSyncResults results = new FeatureLayerSyncResults();
            bool alreadySynchronizing = false;

            try
            {
                if (MapDocumentConnection == null || !MapDocumentConnection.IsValid)
                    throw new InvalidOperationException("RemoteConnection not defined or invalid.");

                // The flag keeps the finally block from resetting State to Ready while the other
                // synchronization is still running.
                if (State == SyncState.Synchronizing)
                {
                    alreadySynchronizing = true;
                    throw new InvalidOperationException("Already Synchronizing.");
                }

                if (SynchronizationDirection == SyncDirection.None)
                    return results;

                State = SyncState.Synchronizing;

                // Edits are sent and committed before any download request, all within one
                // Synchronizing state; if Upload throws, Download does not run.
                Upload(UploadFilter, results);
                Download(DownloadFilter, results);
            }
            catch (Exception e)
            {
                // Failures from either phase end up here, so callers must inspect
                // results.Exception to learn that a synchronization failed.
                results.Exception = e;
            }
            finally
            {
                // Runs on every exit, including errors and the early return for
                // SyncDirection.None, but leaves a running synchronization's state alone.
                // Setting Ready raises OnStateChanged, which tells the layer
                // that synchronization has finished.
                results.StopSession(Canceled);
                if (!alreadySynchronizing)
                    State = SyncState.Ready;
            }

            return results;
        }

        /// <summary>
        /// Raised when the progress of the synchronization process changes.
        /// </summary>
        public event EventHandler<FeatureLayerSyncProgressEventArgs> ProgressChanged;

        private void OnProgressChanged(FeatureLayerSyncProgressEventArgs args)
        {
            // Returns early when nothing is subscribed.
            if (ProgressChanged == null)
                return;

            ProgressChanged(this, args);
        }

        #endregion

        #region Protected Members

        protected override void OnStateChanged()
        {
            // Every state other than Ready is reported to the layer as a start, so the layer hears
            // of a start and a finish around each synchronization.
            if (State == SyncState.Ready) FeatureLayer.OnDataSynchronizationFinished();
            else FeatureLayer.OnDataSynchronizationStarted();
            base.OnStateChanged();
        }

        protected void Download(QueryFilter downloadFilter, FeatureLayerSyncResults results)
        {
            // Does nothing for UploadOnly or None.
            if (!(SynchronizationDirection == SyncDirection.Bidirectional ||
                SynchronizationDirection == SyncDirection.DownloadOnly))
                return;

            if (downloadFilter == null)
                downloadFilter = new QueryFilter();

            if (!downloadFilter.HasSpatialConstraint)
            {
                // The cache extent becomes the default download area, matched with Intersect.
                downloadFilter.Geometry = MobileCache.GetExtent();
                downloadFilter.GeometricRelationship = GeometricRelationshipType.Intersect;
            }

            if (Canceled)
                return;

            // True when the filter has only a spatial constraint; any attribute or fid constraint
            // makes it false. The value reaches each download transaction as markAsCached.
            bool isCachingAllFeatures = !(downloadFilter.HasAttributeConstraint || downloadFilter.HasFidFilter);

            IList<DecomposedExtent> extents = DecomposeExtent(downloadFilter, results);

            // DecomposeExtent returns null when canceled, so this check also keeps a null list
            // away from ProcessDecomposedExtents.
            if (Canceled) return;

            ProcessDecomposedExtents(downloadFilter.WhereClause, isCachingAllFeatures, results, extents);
        }

        private void PrepareDownloadRequest(BinaryWriter binaryWriter, QueryFilter filter, Dictionary<int, uint> fidChecksumDictionary)
        {
            // One stream is reused for every extent, so it is rewound and truncated before each
            // request is written.
            binaryWriter.BaseStream.Seek(0, SeekOrigin.Begin);
            binaryWriter.BaseStream.SetLength(0);

            WriteDownloadRequestHeader(binaryWriter, CacheVersion, filter);

            // For cache versions up to 9.3 the dictionary is null and nothing is written after the
            // header.
            WriteFidChecksumDictionary(binaryWriter, fidChecksumDictionary);
        }

        private void WriteFidChecksumDictionary(BinaryWriter binaryWriter, Dictionary<int, uint> fidChecksumDictionary)
        {
            // GetFidChecksumDictionary returns null for these versions, so returning here keeps
            // the loop from enumerating null.
            if (CacheVersion <= CacheVersion.Version9_3)
                return;

            // Each local feature is written as an int fid followed by a uint checksum. For entries
            // {5: 10, 9: 20}, the values written are 5, 10, 9, 20 and then the -1 terminator.
            foreach (var pair in fidChecksumDictionary)
            {
                binaryWriter.Write(pair.Key);
                binaryWriter.Write(pair.Value);
            }
            // -1 ends the list, so no count has to be written ahead of it.
            binaryWriter.Write(-1);
        }

        private void WriteDownloadRequestHeader(BinaryWriter binaryWriter, CacheVersion version, QueryFilter filter)
        {
            // Newer versions send the layer's field map. The older format writes an int 0 between
            // the layer header and the spatial filter instead.
            if (version > CacheVersion.Version9_3)
            {
                MobileCache.WriteRequestHeader(ServerRequestCode.DownloadFeatures, binaryWriter);
                FeatureLayer.WriteRequestHeader(binaryWriter);
                FeatureLayer.WriteFieldMap(binaryWriter);
                MobileCache.WriteSpatialFilter(filter, binaryWriter);
            }
            else
            {
                MobileCache.WriteRequestHeader(ServerRequestCode.DownloadFeatures, binaryWriter);
                FeatureLayer.WriteRequestHeader(binaryWriter);
                binaryWriter.Write(0); // totally reserved for future use.
                MobileCache.WriteSpatialFilter(filter, binaryWriter);                
            }
        }

        #region Decompose Extent

        /// <summary>
        /// Returns the extents to download with their server feature counts. The list is empty when
        /// no data is missing, and null when cancellation is seen during counting.
        /// </summary>
        private IList<DecomposedExtent> DecomposeExtent(QueryFilter filter, SyncResults results)
        {
            results.ProgressEventArgs.SyncPhase = SyncPhase.Downloading;
            results.ProgressEventArgs.SyncStep = FeatureLayerSyncStep.DecomposingExtent;
            OnProgressChanged(results.ProgressEventArgs);

            List<Envelope> extents = new List<Envelope>();
            // By default the whole filter extent is requested.
            extents.Add(filter.GetExtent());
            
            // For cache versions before 13.0 without forceRefresh, only the areas the layer
            // reports as missing are requested, each enlarged with Resize(1.01). When there are
            // none, an empty list is returned and no download request follows.
            if (!forceRefresh && CacheVersion < CacheVersion.Version13_0)
            {
                extents.Clear();
                Envelope[] missingDataAreas = FeatureLayer.CalculateMissingDataArea(filter.GetExtent());
                if (missingDataAreas == null || missingDataAreas.Length == 0)
                    return new List<DecomposedExtent>();
                foreach (Envelope e in missingDataAreas)
                    e.Resize(1.01);
                extents.AddRange(missingDataAreas);
            }

            List<DecomposedExtent> decomposedExtents = new List<DecomposedExtent>();
            int totalCount = 0;

            foreach (Envelope extent in extents)
            {
                QueryFilter queryFilter = new QueryFilter(extent, GeometricRelationshipType.Intersect, filter.WhereClause, true);

                // One count request per top-level extent; the where clause of the caller's filter
                // is carried into each count query.
                int count = MapDocumentConnection.GetFeatureCount(FeatureLayer, queryFilter, FeatureLayer.VersionName);
                totalCount += count;

                if (Canceled) return null;

                // An extent within the threshold is downloaded whole; a larger one is split by
                // RecursiveDecomposeExtent.
                if (count <= MapDocumentConnection.FeatureDownloadThreshold)
                    decomposedExtents.Add(new DecomposedExtent(count, extent));                
                else
                {
                    if (Canceled) return null;
                    IList<DecomposedExtent> extentList = RecursiveDecomposeExtent(queryFilter, count, results);
                    // A null list means the recursion saw cancellation.
                    if (extentList == null) return null;
                    decomposedExtents.AddRange(extentList);
                }
            }

            // Raised only when counting finished without cancellation and some extent was
            // requested; the event carries the final list.
            results.ProgressEventArgs.SyncPhase = SyncPhase.Downloading;
            results.ProgressEventArgs.SyncStep = FeatureLayerSyncStep.ExtentDecomposed;
            results.ProgressEventArgs.DecomposedExtents = new ReadOnlyCollection<DecomposedExtent>(decomposedExtents);
            // totalCount sums the counts of the top-level extents, taken before any splitting.
            results.ProgressEventArgs.NumberOfFeaturesToSynchronize = totalCount;
            OnProgressChanged(results.ProgressEventArgs);

            return decomposedExtents;
        }

        private IList<DecomposedExtent> RecursiveDecomposeExtent(QueryFilter filter, int featureCount, SyncResults results)
        {
            // Enough pieces for the count plus ten percent; for 5000 features and a threshold of
            // 1000 this is ceil(5.5) = 6.
            int numberOfDownloadsNeeded = Convert.ToInt32(Math.Ceiling(featureCount * 1.1 / MapDocumentConnection.FeatureDownloadThreshold));

            // iterations tracks how many pieces the list holds. Halving doubles it until it
            // reaches the needed number, so 6 needed goes 2, then 4, then 8 pieces: the smallest
            // power of two not below the target, and never fewer than 2.
            int iterations = 2;
            List<Envelope> extents = new List<Envelope>(DevideExtentBy2(filter.GetExtent()));
            while (iterations < numberOfDownloadsNeeded)
            {
                // Each current piece splits into two, so the new list holds twice the current
                // count.
                List<Envelope> newExtents = new List<Envelope>(iterations * 2);
                foreach (Envelope extent in extents)
                {
                    newExtents.AddRange(DevideExtentBy2(extent));
                }
                extents = newExtents;
                iterations *= 2;
            }

            if (Canceled) return null;

            List<DecomposedExtent> dExtents = new List<DecomposedExtent>(extents.Count);

            // Each piece is counted again on the server, because features need not be spread
            // evenly. A piece still over the threshold is split by a further recursive call.
            for (int i = 0; i < extents.Count; i++)
            {

                if (Canceled) return null;

                QueryFilter queryFilter = new QueryFilter(extents[i], GeometricRelationshipType.Intersect, filter.WhereClause, true);

                int count = MapDocumentConnection.GetFeatureCount(FeatureLayer, queryFilter, FeatureLayer.VersionName);

                if (Canceled) return null;

                if (count <= MapDocumentConnection.FeatureDownloadThreshold)
                    dExtents.Add(new DecomposedExtent(count, extents[i]));
                else
                {
                    IList<DecomposedExtent> extentList = RecursiveDecomposeExtent(queryFilter, count, results);
                    if (Canceled) return null;
                    // The recursive call returns null only after seeing cancellation, which the
                    // check above catches before the list is used.
                    dExtents.AddRange(extentList);
                }
            }
            return dExtents;
        }

        /// <summary>
        /// Cuts the extent in half through its center across the longer side. A 10 by 4 extent
        /// becomes two 5 by 4 halves, and a square one is split into left and right halves.
        /// </summary>
        private static Envelope[] DevideExtentBy2(Envelope extent)
        {
            Envelope[] extents = new Envelope[2];
            if (extent.Height > extent.Width)
            {
                extents[0] = new Envelope(extent.XMin, extent.YMin, extent.XMax, extent.YCenter);
                extents[1] = new Envelope(extent.XMin, extent.YCenter, extent.XMax, extent.YMax);
            }
            else
            {
                extents[0] = new Envelope(extent.XMin, extent.YMin, extent.XCenter, extent.YMax);
                extents[1] = new Envelope(extent.XCenter, extent.YMin, extent.XMax, extent.YMax);
            }
      
            return extents;
        }

        #endregion Decompose Extent

        #region Process Decomposed Extents
      
        private void ProcessDecomposedExtents(string whereClause, bool markAsCached, FeatureLayerSyncResults results, 
            IList<DecomposedExtent> decomposedExtents)
        {
            results.ProgressEventArgs.SyncPhase = SyncPhase.Downloading;
            // Starts at -1 so the first increment in the loop reports index 0.
            results.ProgressEventArgs.DecomposedExtentIndex = -1;  // Incremented on loop

            using (MemoryStream ms = new MemoryStream())
            {
                // One writer over one memory stream serves every extent; PrepareDownloadRequest
                // clears the stream before each request.
                ServerBinaryWriter bw = new ServerBinaryWriter(ms, CacheVersion);
                foreach (DecomposedExtent decomposedExtent in decomposedExtents)
                {
                    results.ProgressEventArgs.SyncStep = FeatureLayerSyncStep.DownloadingData;
                    results.ProgressEventArgs.DecomposedExtentIndex++;
                    OnProgressChanged(results.ProgressEventArgs);

                    // Cancellation is checked after the DownloadingData event for the extent and
                    // before any request or local change for it.
                    if (Canceled) break;

                    // The per-extent filter carries the caller's where clause, but not a fid
                    // filter.
                    QueryFilter filter = new QueryFilter(decomposedExtent.Extent, GeometricRelationshipType.Intersect);
                    filter.WhereClause = whereClause;

                    // When the server counted no features in the extent, no download is sent and
                    // the local features in that area are removed instead.
                    if (decomposedExtent.FeatureCount == 0)
                        ProcessEmptyExtent(filter, results);
                    else
                        DownloadExtent(bw, filter, markAsCached, results);

                    results.ProgressEventArgs.SyncStep = FeatureLayerSyncStep.DataCached;
                    OnProgressChanged(results.ProgressEventArgs);
                }
            }
        }

        private void ProcessEmptyExtent(QueryFilter filter, FeatureLayerSyncResults results)
        {
            // The transaction reports failure by returning an exception. Rethrowing it ends the
            // download, and the calling sync method stores it in its results.
            RemoveFeaturesTransaction transaction = new RemoveFeaturesTransaction(FeatureLayer, filter);
            Exception exception = transaction.Execute();
            if (exception != null)
                throw exception;
            results.AddRemovedFeatures(transaction.RemovedFids);
        }

        private void DownloadExtent(BinaryWriter binaryWriter, QueryFilter filter, bool markAsCached, FeatureLayerSyncResults results)
        {
            // Local features in their original edit state are sent with their checksums in the
            // request for cache versions after 9.3.
            Dictionary<int, uint> fidChecksumDictionary = GetFidChecksumDictionary(filter);

            PrepareDownloadRequest(binaryWriter, filter, fidChecksumDictionary);
            // The request size is added as an int; Convert.ToInt32 throws OverflowException for a
            // stream above int.MaxValue bytes.
            results.DataSizeSent += Convert.ToInt32(binaryWriter.BaseStream.Length);

            if (Canceled) return;

            RequestResponse response = MapDocumentConnection.Execute(binaryWriter.BaseStream);
            results.DataSizeReceived += response.DataSize;

            if (Canceled) return;

            // Responses for cache versions before 14.5 start with one byte, which is skipped here
            // before the transaction reads the rest.
            if (CacheVersion < CacheVersion.Version14_5)
                response.ReadByte();

            // The transaction applies the response to the layer within the filter's extent, with
            // forceRefresh and markAsCached passed along.
            FeatureServerDataTransaction transaction = new FeatureServerDataTransaction(FeatureLayer, 
                filter.GetExtent(), response, forceRefresh, markAsCached);
            Exception ex = transaction.Execute();

            if (ex != null) throw ex;

            // Each fid list may be null and is added to the results only when present.
            if (transaction.RemovedFids != null)
                results.AddRemovedFeatures(transaction.RemovedFids);
            if (transaction.UpdatedFids != null)
                results.AddUpdatedFeatures(transaction.UpdatedFids);
            if (transaction.AddedFids != null)
                results.AddAddedFeatures(transaction.AddedFids);
        }

        /// <summary>
        /// Maps each local fid in the extent to its checksum, reading only the fid column of
        /// features in their original edit state; Dictionary.Add throws on a repeated fid.
        /// </summary>
        private Dictionary<int, uint> GetFidChecksumDictionary(QueryFilter filter)
        {
            // Older versions carry no checksum list; WriteFidChecksumDictionary skips the null for
            // the same versions.
            if (CacheVersion <= CacheVersion.Version9_3) 
                return null;

            using (FeatureDataReader reader = FeatureLayer.GetDataReader(filter, EditState.Original, FeatureLayer.FidColumnName))
            {
                Dictionary<int, uint> dictionary = new Dictionary<int,uint>();
                while (reader.Read())
                {
                    dictionary.Add(reader.GetFid(), reader.Checksum);
                }
                return dictionary;
            }
        }

        #endregion Process Decomposed Extents

        /// <summary>
        /// Download-only entry point for one extent. If a synchronization is already running it
        /// returns empty results without an exception, a null extent stands for the whole layer
        /// extent, and the DownloadFilter and UploadFilter properties are not consulted.
        /// </summary>
        SyncResults ILayerSyncAgent.DownloadExtent(Envelope extent, double minScale, double maxScale)
        {
            if (!IsValid) throw new InvalidOperationException();

            FeatureLayerSyncResults results = new FeatureLayerSyncResults();
            bool alreadySynchronizing = false;

            try
            {
                if (MapDocumentConnection == null || !MapDocumentConnection.IsValid)
                    throw new InvalidOperationException("RemoteConnection not defined or invalid.");

                if (State == SyncState.Synchronizing)
                {
                    alreadySynchronizing = true;
                    return results;
                }

                State = SyncState.Synchronizing;

                if (extent == null)
                    extent = FeatureLayer.GetExtent();

                QueryFilter filter = new QueryFilter(extent, GeometricRelationshipType.Intersect);

                // Download still honours SynchronizationDirection, so an UploadOnly or None agent
                // downloads nothing here. The filter has only a spatial constraint, so the
                // downloaded extents are marked as cached.
                Download(filter, results);
            }
            catch (Exception e)
            {
                results.Exception = e;
            }
            finally
            {
                results.StopSession(Canceled);
                if (!alreadySynchronizing)
                    State = SyncState.Ready;
            }

            return results;
        }

        #region Upload

        /// <summary>
        /// Clears the stream and writes the upload header. It runs at the start of an upload and
        /// again after each batch is sent, so every batch starts from an empty stream.
        /// </summary>
        internal void WriteUploadRequestHeader(BinaryWriter binaryWriter)
        {
            binaryWriter.BaseStream.Seek(0, SeekOrigin.Begin);
            binaryWriter.BaseStream.SetLength(0);

            MobileCache.WriteRequestHeader(ServerRequestCode.UploadFeatures, binaryWriter);

            // Versions before 12.3 get an inline layer block: a short 1, the layer id as a short,
            // the version name, the column count as a short, and each column name.
            if (CacheVersion < CacheVersion.Version12_3)
            {
                binaryWriter.Write((short)1);
                binaryWriter.Write((short)FeatureLayer.Id);
                binaryWriter.Write(FeatureLayer.VersionName);
                binaryWriter.Write((short)FeatureLayer.Columns.Count);
                for (int i = 0; i < FeatureLayer.Columns.Count; i++)
                    binaryWriter.Write(FeatureLayer.Columns[i].ColumnName);
            }
            else
            {
                FeatureLayer.WriteRequestHeader(binaryWriter);
                FeatureLayer.WriteFieldMap(binaryWriter);
            }
        }

        /// <summary>
        /// Builds one upload request with three sections in a fixed order: deleted, then modified,
        /// then added. Each section is written by its own method into a temporary file, and the
        /// request is sent in batches whenever it grows too large.
        /// </summary>
        protected virtual void Upload(QueryFilter uploadFilter, FeatureLayerSyncResults results)
        {
            if (!(synchronizationDirection == SyncDirection.Bidirectional
                    || synchronizationDirection == SyncDirection.UploadOnly))
                return;

            // Layers that are not editable have no edits to send.
            if (!FeatureLayer.Editable) return;

            if (uploadFilter == null)
                uploadFilter = new QueryFilter();

            if (!uploadFilter.HasSpatialConstraint)
            {
                uploadFilter.Geometry = MobileCache.GetExtent();
                uploadFilter.GeometricRelationship = GeometricRelationshipType.Intersect;
            }

            if (Canceled)
                return;

            using (TemporaryFile tempFile = new TemporaryFile(CacheVersion))
            {
                // Maps the global id of every feature written to the current request to its local
                // fid, so the reply can be matched to local features; UploadEditStream clears it
                // after each send.
                Dictionary<GlobalId, int> gidFidDictionary = new Dictionary<GlobalId, int>();

                WriteUploadRequestHeader(tempFile.BinaryWriter);

                WriteDeletedFeatures(tempFile.BinaryWriter, uploadFilter, gidFidDictionary, results);

                // Returning here disposes the temporary file without sending the sections written
                // since the last batch.
                if (Canceled) return;
                WriteModifiedFeatures(tempFile.BinaryWriter, uploadFilter, gidFidDictionary, results);

                if (Canceled) return;
                WriteAddedFeatures(tempFile.BinaryWriter, uploadFilter, gidFidDictionary, results);

                // Sends whatever remains after the last batch; UploadEditStream skips the request
                // when no features were written.
                UploadEditStream(tempFile.FileStream, gidFidDictionary, results);
            }
        }

        /// <summary>
        /// Reads the server's reply to one upload batch in order: errors, deleted features, then
        /// new and modified features. It then commits the accepted changes to the local layer.
        /// </summary>
        private void ProcessUploadResponse(Dictionary<GlobalId, int> gidFidDictionary, RequestResponse uploadResponse, 
                FeatureLayerSyncResults results)
        {
            using (ServerBinaryReader sbr = uploadResponse.CreateCurrentPositionReader(CacheVersion))
            {
                // Responses for versions before 12.3 carry a leading short, which is skipped.
                if (CacheVersion < CacheVersion.Version12_3)
                    sbr.ReadInt16();

                // upload errors
                int uploadErrorsCount = sbr.ReadInt32();
                if (uploadErrorsCount != 0)
                {
                    for (int i = 0; i < uploadErrorsCount; i++)
                    {
                        // string <--> Guid <--> 38 bytes
                        GlobalId gid = new GlobalId(sbr.ReadString());
                        string message = sbr.ReadString();
                        int fid;
                        // A global id missing from the dictionary leaves fid at 0.
                        gidFidDictionary.TryGetValue(gid, out fid);
                        results.UploadedFeaturesErrors.Add(fid, message);
                    }
                }

                // deleted features results
                int deletedFeaturesCount = sbr.ReadInt32();
                // The deleted fids are collected both for the commit transaction and for the
                // results.
                int[] deletedFids = new int[deletedFeaturesCount];
                for (int i = 0; i < deletedFeaturesCount; i++)
                {
                    GlobalId gid = new GlobalId(sbr.ReadString());
                    int fid;
                    gidFidDictionary.TryGetValue(gid, out fid);
                    deletedFids[i] = fid;
                    results.DeletedFeaturesUploaded.Add(fid);
                }

                // new/modified features results
                int newModFeaturesCount = sbr.ReadInt32();
                int[] oids = new int[newModFeaturesCount];
                int[] newoids = new int[newModFeaturesCount];
                for (int i = 0; i < newModFeaturesCount; i++)
                {
                    GlobalId gid = new GlobalId(sbr.ReadString());
                    int newOid = sbr.ReadInt32();
                    int oldOid;
                    gidFidDictionary.TryGetValue(gid, out oldOid);
                    oids[i] = oldOid;
                    newoids[i] = newOid;
                    // A feature whose server id equals its local fid is counted as modified and
                    // taken out of DeletedFeaturesUploaded if it was listed there. A differing id
                    // marks a new feature, recorded as a pair of local fid and server-assigned id.
                    if (oldOid == newOid)
                    {
                        results.ModifiedFeaturesUploaded.Add(oldOid);
                        results.DeletedFeaturesUploaded.Remove(oldOid);
                    }
                    else
                    {
                        results.NewFeaturesUploaded.Add(oldOid, newOid);
                    }
                }

                // The transaction receives the deleted fids and the paired old and new ids in
                // reply order. Its exception is rethrown so the calling sync method records it.
                CommitEditsTransaction transaction = new CommitEditsTransaction(FeatureLayer, deletedFids, oids, newoids);
                Exception exception = transaction.Execute();
                if (exception != null)
                    throw exception;

            }
        }

        #region Write Add Features

        /// <summary>
        /// Section layout: an int count; once a feature exists, a long reserved for the index
        /// position; the feature records; and an index of global id and offset pairs at the end.
        /// With no added features only the int 0 remains.
        /// </summary>
        private void WriteAddedFeatures(BinaryWriter binaryWriter, QueryFilter uploadFilter, Dictionary<GlobalId, int> gidFidDictionary, FeatureLayerSyncResults results)
        {
            long addedCountPosition = binaryWriter.BaseStream.Position;
            binaryWriter.Write(0);

            long addedFeatureInfoPosition = binaryWriter.BaseStream.Position;
            Dictionary<GlobalId, long> featuresPositions = new Dictionary<GlobalId, long>();

            int columnCount = FeatureLayer.Columns.Count;
            object[] newValues = new object[columnCount];
            IList<DataColumn> columns = FeatureLayer.Columns;

            using (FeatureDataReader reader = FeatureLayer.GetDataReader(uploadFilter, EditState.Added))
            {
                while (reader.Read())
                {
                    if (Canceled) return;

                    // The reserved long is written just before the first feature of each section,
                    // so an empty section stays a bare count.
                    if (binaryWriter.BaseStream.Position == addedFeatureInfoPosition)
                        binaryWriter.Write(0L);
                    WriteAddedFeature(binaryWriter, gidFidDictionary, featuresPositions, columns, newValues, reader);
                    // Checked after each feature, so a batch can pass the recommended size by one
                    // feature's bytes.
                    if (ShouldUploadStream(binaryWriter))
                    {
                        // Closes the current added section and sends it. The next batch then gets
                        // a header, two int 0 values for empty deleted and modified sections, and
                        // a fresh count placeholder.
                        WriteFeatureCountAndPositionsDictionary(binaryWriter, addedCountPosition, featuresPositions);
                        UploadEditStream(binaryWriter.BaseStream, gidFidDictionary, results);
                        WriteUploadRequestHeader(binaryWriter);
                        binaryWriter.Write(0);
                        binaryWriter.Write(0);

                        addedCountPosition = binaryWriter.BaseStream.Position;
                        binaryWriter.Write(0);
                        addedFeatureInfoPosition = binaryWriter.BaseStream.Position;
                    }
                }
                WriteFeatureCountAndPositionsDictionary(binaryWriter, addedCountPosition, featuresPositions);
            }
        }

        /// <summary>
        /// Writes one added feature as the values of every column in column order, after recording
        /// the record's start offset for the index.
        /// </summary>
        private static void WriteAddedFeature(BinaryWriter binaryWriter, Dictionary<GlobalId, int> gidFidDictionary, 
            Dictionary<GlobalId, long> featuresPositions, IList<DataColumn> columns, object[] newValues, FeatureDataReader reader)
        {
            reader.GetValues(newValues);

            Geometries.Geometry geometry = newValues[reader.GeometryColumnIndex] as Geometries.Geometry;

            GlobalId gid = (GlobalId)newValues[reader.GlobalIdColumnIndex];
            int fid = (int)newValues[reader.FidColumnIndex];

            // Dictionary.Add throws if the same global id appears twice.
            featuresPositions.Add(gid, binaryWriter.BaseStream.Position);

            for (int j = 0; j < newValues.Length; j++)
            {
                // Non-geometry values are written with WriteServerValue using the column's data
                // type.
                if (j != reader.GeometryColumnIndex)
                    FeatureLayer.WriteServerValue(binaryWriter, newValues[j], columns[j].DataType);
                else
                {
                    // write geometry in shape format.
                    byte[] shape = geometry.ExportToEsriShape();
                    binaryWriter.Write(shape.Length);
                    binaryWriter.Write(shape);
                }
            }

            // Recorded so the server reply can be mapped back to this local fid.
            gidFidDictionary.Add(gid, fid);
        }
        
        #endregion

        #region Write Modified Features

        /// <summary>
        /// Uses the same section layout as added features, but each record lists only the changed
        /// values.
        /// </summary>
        private void WriteModifiedFeatures(BinaryWriter binaryWriter, QueryFilter uploadFilter, 
            Dictionary<GlobalId, int> gidFidDictionary, FeatureLayerSyncResults results)
        {
            long modifiedCountPosition = binaryWriter.BaseStream.Position;
            binaryWriter.Write(0);

            long modifiedFeatureInfoPosition = binaryWriter.BaseStream.Position;
            Dictionary<GlobalId, long> featuresPositions = new Dictionary<GlobalId, long>();

            using (FeatureDataReader reader = FeatureLayer.GetDataReader(uploadFilter, EditState.Modified))
            {
                while (reader.Read())
                {
                    if (Canceled) return;

                    if (binaryWriter.BaseStream.Position == modifiedFeatureInfoPosition)
                        binaryWriter.Write(0L);
                    WriteModifiedFeature(binaryWriter, gidFidDictionary, featuresPositions, reader);

                    if (ShouldUploadStream(binaryWriter))
                    {
                        // After the modified section is closed, an int 0 stands for an empty added
                        // section before the batch is sent. The next batch begins with a header,
                        // an int 0 for an empty deleted section and a new count placeholder.
                        WriteFeatureCountAndPositionsDictionary(binaryWriter, modifiedCountPosition, featuresPositions);
                        binaryWriter.Write(0);
                        UploadEditStream(binaryWriter.BaseStream, gidFidDictionary, results);

                        WriteUploadRequestHeader(binaryWriter);
                        binaryWriter.Write(0);
                        modifiedCountPosition = binaryWriter.BaseStream.Position;
                        binaryWriter.Write(0);
                        modifiedFeatureInfoPosition = binaryWriter.BaseStream.Position;
                    }
                }
                WriteFeatureCountAndPositionsDictionary(binaryWriter, modifiedCountPosition, featuresPositions);
            }
        }

        /// <summary>
        /// Sized from the layer's field count on first use and reused for every later modified
        /// feature; it is never resized.
        /// </summary>
        int[] _modifiedAttributeFlags; // Local member to reduce creation of these.

        /// <summary>
        /// Copies the current record into a mutable native feature and asks it which attributes
        /// changed and whether the geometry changed. If that query returns false, the feature is
        /// skipped: nothing is written and no dictionary entry is made.
        /// </summary>
        private void WriteModifiedFeature(BinaryWriter binaryWriter, Dictionary<GlobalId, int> gidFidDictionary,
            Dictionary<GlobalId, long> featuresPositions, FeatureDataReader reader)
        {
            FeatureDataRecord record = reader.CurrentRecord;

            // Treat this as a normal feature with no modifications, and query modified columns.
            using (FeatureHandle featureHandle = NativeMethods.MutableFeature_Copy(record.NativeHandle))
            {
                if (_modifiedAttributeFlags == null)
                {
                    int fieldCount = NativeMethods.FeatureLayer_GetFieldCount(FeatureLayer.NativeHandle);
                    _modifiedAttributeFlags = new int[fieldCount];
                }

                bool isGeometryChanged = false;
                if (!NativeMethods.MutableFeature_QueryModifications(featureHandle, ref isGeometryChanged, _modifiedAttributeFlags))
                    return;

                IList<DataColumn> columns = FeatureLayer.Columns;

                GlobalId gid = record.GetGlobalId();
                featuresPositions.Add(gid, binaryWriter.BaseStream.Position);
                // Each changed attribute is written as its int column index followed by its value.
                // If fields 2 and 5 changed and the geometry did not, the record is 2, value, 5,
                // value, -1.
                for (int j = 0; j < _modifiedAttributeFlags.Length; j++)
                {
                    if (_modifiedAttributeFlags[j] != 0)
                    {
                        // write column index
                        binaryWriter.Write(j);

                        // write new value
                        object value = NativeMethods.Feature_GetValue(featureHandle, j);
                        FeatureLayer.WriteServerValue(binaryWriter, value, columns[j].DataType);
                    }
                }

                if (isGeometryChanged)
                {
                    Geometries.Geometry geometry = FeatureLayer.ExtractGeometry(featureHandle);

                    // write geometry in shape format
                    byte[] shape = geometry.ExportToEsriShape();
                    // A changed geometry is written as the geometry column index, the shape length
                    // and the shape bytes.
                    binaryWriter.Write(FeatureLayer.GeometryColumnIndex);
                    binaryWriter.Write(shape.Length);
                    binaryWriter.Write(shape);
                }

                // write end of feature info.
                binaryWriter.Write(-1);

                gidFidDictionary.Add(gid, record.GetFid());
            }
        }

        /// <summary>
        /// Overwrites the int count placeholder and the reserved long after it with the feature
        /// count and the current end offset, where the index begins. It then appends one braced
        /// uppercase global id string and one long offset per feature, and clears the positions for
        /// the next section.
        /// </summary>
        private static void WriteFeatureCountAndPositionsDictionary(BinaryWriter binaryWriter, long countPosition,
            Dictionary<GlobalId, long> featuresPositions)
        {
            // With no features, the placeholder keeps its 0 and no index is written.
            if (featuresPositions.Count == 0) return;

            long endPosition = binaryWriter.BaseStream.Position;
            binaryWriter.BaseStream.Seek(countPosition, SeekOrigin.Begin);
            binaryWriter.Write(featuresPositions.Count);
            binaryWriter.Write(endPosition);
            // Returns to the end of the stream so writing continues after the section.
            binaryWriter.BaseStream.Seek(0, SeekOrigin.End);
            foreach (var pair in featuresPositions)
            {
                binaryWriter.Write(pair.Key.ToString("B").ToUpper());
                binaryWriter.Write(pair.Value);
            }
            featuresPositions.Clear();
        }

        #endregion Write Modified Features

        #region Write Deleted Features

        /// <summary>
        /// Writes the deleted section as an int count followed by each deleted feature's braced
        /// uppercase global id string, reading only the fid and global id columns.
        /// </summary>
        private void WriteDeletedFeatures(BinaryWriter binaryWriter, QueryFilter uploadFilter, Dictionary<GlobalId, int> gidFidDictionary, FeatureLayerSyncResults results)
        {
            long deletedCountPosition = binaryWriter.BaseStream.Position;
            binaryWriter.Write(0);

            using (FeatureDataReader reader = FeatureLayer.GetDataReader(uploadFilter, EditState.Deleted, 
                FeatureLayer.FidColumnName, FeatureLayer.GlobalIdColumnName))
            {
                while (reader.Read())
                {
                    if (Canceled) return;

                    GlobalId gid = reader.GetGlobalId();
                    binaryWriter.Write(gid.ToString("B").ToUpper());

                    int fid = reader.GetFid();
                    gidFidDictionary.Add(gid, fid);

                    // When the buffer is full, the count is patched and two int 0 values close
                    // empty modified and added sections before sending. A new header and count
                    // placeholder then start the next batch.
                    if (ShouldUploadStream(binaryWriter))
                    {
                        WriteDeletedCount(binaryWriter, deletedCountPosition, gidFidDictionary.Count);
                        // upload deleted features only.
                        binaryWriter.Write(0);
                        binaryWriter.Write(0);

                        UploadEditStream(binaryWriter.BaseStream, gidFidDictionary, results);
                        WriteUploadRequestHeader(binaryWriter);
                        deletedCountPosition = binaryWriter.BaseStream.Position;
                        binaryWriter.Write(0);
                    }
                }
            }
            // The dictionary size serves as the count because the dictionary holds only deleted
            // features here: this section is written first, and the dictionary is cleared after
            // each send.
            WriteDeletedCount(binaryWriter, deletedCountPosition, gidFidDictionary.Count);
        }

        /// <summary>
        /// Patches the count at its placeholder, then returns to the end of the stream.
        /// </summary>
        private static void WriteDeletedCount(BinaryWriter binaryWriter, long deletedCountPosition, int deletedCount)
        {
            if (deletedCount == 0) return; // if deleted count is 0, there's nothing to do.
            // save deleted count
            binaryWriter.BaseStream.Seek(deletedCountPosition, SeekOrigin.Begin);
            binaryWriter.Write(deletedCount);
            binaryWriter.BaseStream.Seek(0, SeekOrigin.End);
        }

        #endregion Write Deleted Features

        #region Write Upload Stream and Process Upload Response

        /// <summary>
        /// Compares the full stream length, header included, with the connection's recommended
        /// upload size.
        /// </summary>
        private bool ShouldUploadStream(BinaryWriter binaryWriter)
        {
            return binaryWriter.BaseStream.Length >= MapDocumentConnection.RecommendedUploadBufferSize;
        }

        private void UploadEditStream(System.IO.Stream stream, Dictionary<GlobalId, int> gidFidDictionary, FeatureLayerSyncResults results)
        {
            if (gidFidDictionary.Count == 0) return; // no edits in this upload stream.

            // The stream length is added as an int, like the download request size.
            results.DataSizeSent += Convert.ToInt32(stream.Length);

            // The reply is matched against the dictionary before it is cleared. Clearing
            // afterwards lets the next batch count from zero and add the same global ids again
            // without a duplicate-key error.
            RequestResponse response = MapDocumentConnection.Execute(stream);
            results.DataSizeReceived += response.DataSize;

            ProcessUploadResponse(gidFidDictionary, response, results);

            gidFidDictionary.Clear();
        }

        #endregion Write Upload Stream and Process Upload Response

        #endregion Upload

        #endregion

        #region Private Members

        /// <summary>
        /// Set through FeatureLayer, whose setter throws outside the Ready state.
        /// </summary>
        private FeatureLayer layer;
        /// <summary>
        /// Each constructor sets it to Bidirectional.
        /// </summary>
        private SyncDirection synchronizationDirection;
        /// <summary>
        /// Defaults to false and changes only through ILayerSyncAgent.ForceRefresh.
        /// </summary>
        private bool forceRefresh = false;
        private QueryFilter downloadFilter;
        private QueryFilter uploadFilter;

        #endregion
    }
}
