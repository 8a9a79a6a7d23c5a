using System;
using System.Runtime.CompilerServices;

using ESRI.ArcGIS.Mobile;
using System.Collections.Generic;
using System.IO;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;
using System.Diagnostics;
using ESRI.ArcGIS.Mobile.FeatureCaching.Transactions;
using System.Collections.ObjectModel;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
    /// <summary>
    /// This class implements the feature synchronization agent. This class uploads and downloads features
    /// from and to a server. The upload phase uploads changes to features and attributes. The download phase
    /// downloads updated and new features from the server to the client.
    /// </summary>
    public class FeatureSyncAgent : SyncAgent
    {
        #region Member Variables

        //Events
        private EventHandler<FeatureSyncProgressEventArgs> cb;
        //Other
        private FeatureSource _featureSource;
        private int[] _modifiedAttributeFlags;

        #endregion

        #region Events

        /// <summary>
        /// Raised every time the feature synchronization progress changes.
        /// </summary>
        public event EventHandler<FeatureSyncProgressEventArgs> ProgressChanged
        {
            // Handlers are added and removed under a lock on this instance.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { cb += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { cb -= value; }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="FeatureSyncAgent"/> class.
        /// </summary>
        /// <param name="mapDocumentConnection"> Specifies the connection to the server.
        /// It can be a reference to a connection to a local or remote mobile map document.
        /// </param>
        public FeatureSyncAgent(MapDocumentConnection mapDocumentConnection)
            : base(mapDocumentConnection)
        {
            this.SynchronizationDirection = SyncDirection.Bidirectional;

            //Force refresh cache prior to V1.3
            this.ForceRefresh_930 = this.CacheVersion <= CacheVersion.V1_2_0;

        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FeatureSyncAgent"/> class.
        /// </summary>
        /// <param name="featureSource"> Specifies the feature source to synchronize.</param>
        public FeatureSyncAgent(FeatureSource featureSource)
            : base(featureSource.MobileCache)
        {
            this.SynchronizationDirection = SyncDirection.Bidirectional;

            this.FeatureSource = featureSource;

            //Force refresh cache prior to V1.3
            this.ForceRefresh_930 = this.CacheVersion <= CacheVersion.V1_2_0;

            // Default to true to allow for backwards compatibility. Match what the 
            // defaults were in pre 10.1 which is true.
            this.SynchronizeAttachments = true;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FeatureSyncAgent"/> class.
        /// </summary>
        /// <param name="featureSource">Specifies the feature source to synchronize.</param>
        /// <param name="connection">Specifies the connection to the server.</param>
        public FeatureSyncAgent(FeatureSource featureSource, MapDocumentConnection connection)
            : this(featureSource)
        {
            this.MapDocumentConnection = connection;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FeatureSyncAgent"/> class.
        /// </summary>
        /// <param name="featureSource"> Specifies the feature source to synchronize.</param>
        /// <param name="synchronizeAttachments"> When using B10 and greater server synchronization needs to be agreed upon by client and server 
        /// before attempting to synchronize tightly coupled rasters. If synchronize is attachments are enabled lets client and server know not
        /// to synchronize raster attachments.
        /// </param>
        public FeatureSyncAgent(FeatureSource featureSource, bool synchronizeAttachments)
            : this(featureSource)
        {
           this.SynchronizeAttachments = synchronizeAttachments;
        }

        
        /// <summary>
        /// Initializes a new instance of the <see cref="FeatureSyncAgent"/> class.
        /// </summary>
        /// <param name="featureSource"> Specifies the feature source to synchronize.</param>
        /// <param name="connection"> Specifies the connection to the server.</param>
        /// <param name="forceRefresh"> Forces the cache to be refreshed regardless of the existence of the features.</param>
        internal FeatureSyncAgent(FeatureSource featureSource, MapDocumentConnection connection, bool forceRefresh)
            : this(featureSource,connection)
        {
            this.ForceRefresh_930 = forceRefresh;        
        }
 
        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets a value specifying the direction of synchronization.
        /// </summary>
        public SyncDirection SynchronizationDirection { get; set; }

        /// <summary>
        /// The feature source specifying the cache on which synchronization is performed.
        /// </summary>
        public FeatureSource FeatureSource
        {
            get { return _featureSource; }
            set
            {
                // The source cannot be replaced while a synchronisation is running.
                if (State != SyncState.Ready)
                    throw new InvalidOperationException();

                _featureSource = value;
            }
        }

        /// <summary>
        /// Returns <b>true</b> if agent is valid, <b>false</b> otherwise.
        ///	</summary>
        ///	<remarks>
        /// Valid means: the HttpConnection property is defined, network is reachable and cache is valid.
        /// </remarks>
        public override bool IsValid
        {
            get { return base.IsValid && FeatureSource != null; }
        }

        
        private bool ForceRefresh_930 { get; set; }

        /// <summary>
        /// Gets of sets the download filter.
        /// </summary>
        public QueryFilter DownloadFilter { get; set; }

        /// <summary>
        /// Gets of sets the upload filter.
        /// </summary>
        public QueryFilter UploadFilter { get; set; }

        /// <summary>
        /// Gets the attachment Sync Results.
        /// </summary>
        public FeatureAttachmentSyncResults AttachmentSyncResults { get; private set; }

        /// <summary>
        /// Gets or sets wether this feature source will synchronize attachments.
        /// </summary>
        public bool SynchronizeAttachments { get; set; }
        #endregion

        #region Overridden Methods

        /// <summary>
        /// Called whenever the state changes
        /// </summary>
        protected override void OnStateChanged()
        {
            // Any state other than Ready is reported to the feature source as synchronisation
            // started.
            if (State == SyncState.Ready)
                FeatureSource.OnDataSynchronizationFinished();
            else
                FeatureSource.OnDataSynchronizationStarted();

            base.OnStateChanged();
        }

        /// <summary>
        /// Performs a feature data synchronization for the cache specified by the feature source.
        /// </summary>
        ///	<returns> A synchronization results object</returns>
        public override SyncResults Synchronize()
        {
            if (!IsValid)
                throw new InvalidOperationException();

            bool stateSet = false;

            FeatureSyncResults result = new FeatureSyncResults();
            
            try
            {
                if (MapDocumentConnection == null || !MapDocumentConnection.IsValid)
                    throw new InvalidOperationException("RemoteConnection not defined or invalid.");

                if (State == SyncState.Synchronizing)
                    throw new InvalidOperationException("Already Synchronizing.");

                // With no direction set, the state never changes, so the feature source gets no
                // started or finished notification.
                if (SynchronizationDirection == SyncDirection.None)
                    return result;

                // The state is set only after validation and the direction check. The finally
                // block returns it to Ready.
                State = SyncState.Synchronizing;
                stateSet = true;

                // Upload runs first, so local edits are committed before server data is applied to
                // the cache.
                Upload(UploadFilter, result);

                Download(DownloadFilter, result);
            }
            catch (Exception exception)
            {
               result.Exception =  exception;
            }
            finally
            {
                result.StopSession(Canceled);
                if (stateSet)
                    State = SyncState.Ready;
            }
            return result;
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Raise the ProgressChanged Event
        /// </summary>
        /// <param name="args">The event argument</param>
        private void OnProgressChanged(FeatureSyncProgressEventArgs args)
        {
            if (cb != null)
                cb(this, args);
        }

        #region Download Methods

        /// <summary>
        /// Downloads the features and updated cache extents to the client.
        /// </summary>
        /// <param name="downloadFilter">Specifies the area of the extent to download.
        ///If not specified the entire area of the cache will be downloaded.</param>
        ///<param name="results">The SyncResults instance crewted by the synchronization start method.
        ///</param>
        protected void Download(QueryFilter downloadFilter,
            FeatureSyncResults results)
        {
            if (SynchronizationDirection != SyncDirection.Bidirectional && SynchronizationDirection != SyncDirection.DownloadOnly) return;

            if (downloadFilter == null)
            {
                downloadFilter = new QueryFilter();
            }

            // This assigns to the filter object passed in, so a caller's DownloadFilter keeps the
            // full extent afterwards.
            if (!downloadFilter.HasSpatialConstraint)
            {
                downloadFilter.Geometry = MobileCache.Schema.FullExtent;
                downloadFilter.GeometricRelationship = GeometricRelationshipType.Intersect;
            }

            if (Canceled) return;

            // Areas are marked as cached only when no attribute or fid constraint narrows the
            // download, since only then is every feature in the area fetched.
            bool markAsCached = !downloadFilter.HasAttributeConstraint && !downloadFilter.HasFidFilter;

            IList<DecomposedExtent> toDownload = DecomposeExtent(downloadFilter, results);

            // DecomposeExtent returns null when cancelled, so this check must stay before the list
            // is used.
            if (Canceled) return;

            ProcessDecomposedExtents(downloadFilter.WhereClause, downloadFilter.Fids, markAsCached, results, toDownload);
        }

        private void PrepareDownloadRequest(
            BinaryWriter binaryWriter,
            QueryFilter filter,
            Dictionary<int, uint> fidChecksumDictionary)
        {

            // The writer's stream is reused for every extent, so it is emptied before each request
            // is written.
            binaryWriter.BaseStream.Seek(0, SeekOrigin.Begin);
            binaryWriter.BaseStream.SetLength(0);

            WriteDownloadRequestHeader(binaryWriter, this.CacheVersion, filter);
            // The order of the request is: header, fid and checksum pairs (after V1.2), then
            // attachment ids (from V1.4). The version checks keep the null dictionary of V1.2 and
            // earlier from being read.
            WriteFidChecksumDictionary(binaryWriter, fidChecksumDictionary);
            WriteAttachmentIDs(binaryWriter, fidChecksumDictionary);
        }

        private void WriteAttachmentIDs(BinaryWriter binaryWriter, Dictionary<int, uint> fidChecksumDictionary)
        {
            // Attachment ids are only part of the request from V1.4.
            if (this.CacheVersion < CacheVersion.V1_4_0)
                return;

            if (!FeatureSource.AttachmentManager.HasAttachments)
                return;

            List<int> objectIds = new List<int>();
            IList<Attachment> attachments = new List<Attachment>();
            foreach (KeyValuePair<int, uint> pair in fidChecksumDictionary)
            {
                objectIds.Add(pair.Key);
            }

            attachments = this.FeatureSource.AttachmentManager.GetAttachments(objectIds);

            for (int i = 0; i < attachments.Count; i++)
            {
                binaryWriter.Write(attachments[i].Id);
            }
            // -1 ends the attachment id list. It is written even when there are no ids.
            binaryWriter.Write(-1);
        }

        private void WriteFidChecksumDictionary(BinaryWriter binaryWriter, Dictionary<int, uint> fidChecksumDictionary)
        {
            // The dictionary is null for V1.2 and earlier. This return must come before it is
            // read.
            if (this.CacheVersion <= CacheVersion.V1_2_0)
                return;

            foreach (var pair in fidChecksumDictionary)
            {
                binaryWriter.Write(pair.Key);
                binaryWriter.Write(pair.Value);
            }

            // -1 ends the fid and checksum list.
            binaryWriter.Write(-1);
        }

        private void WriteDownloadRequestHeader(BinaryWriter binaryWriter, CacheVersion version, QueryFilter filter)
        {

            MobileCache.Schema.WriteRequestHeader(ServerRequestCode.DownloadFeatures, binaryWriter);

            FeatureSource.WriteRequestHeader(binaryWriter);

            FeatureSource.Schema.WriteFieldMap(binaryWriter, version);

            MobileCache.Schema.WriteSpatialFilter(filter, binaryWriter);

        }


        private IList<DecomposedExtent> DecomposeExtent(QueryFilter filter, FeatureSyncResults results)
        {
            //Decompose originnal extent as missing extents can not be decomposed correctly
            results.ProgressEventArgs.SyncPhase = SyncPhase.Downloading;
            results.ProgressEventArgs.SyncStep = FeatureSyncStep.DecomposingExtent;
            OnProgressChanged(results.ProgressEventArgs);

            List<Envelope> extents = new List<Envelope>();
            extents.Add(filter.Extent);

            //if client is running an older cache version, execute old behavior
            if (!ForceRefresh_930 && this.CacheVersion <= CacheVersion.V1_2_0)
            {
                extents.Clear();

                Envelope[] extentsToDownload = this.FeatureSource.CalculateMissingDataArea(filter.Extent);
                
                if (extentsToDownload == null || extentsToDownload.Length == 0)
                    return new List<DecomposedExtent>(); //empty list

                foreach (Envelope extent in extentsToDownload)
                    extent.Resize(1.01); // 101% takes care of Precsion Errors

                extents.AddRange(extentsToDownload);
            }


            // The total covers only the first-level counts and is reported as the number of
            // features to synchronise.
            int total = 0;
            List<DecomposedExtent> toDownload = new List<DecomposedExtent>();

            foreach (Envelope env in extents)
            {
                QueryFilter f = new QueryFilter(env, GeometricRelationshipType.Intersect
                    , filter.WhereClause);
                f.Fids = filter.Fids;

                int featureCount = MapDocumentConnection.GetFeatureCount(FeatureSource, f, FeatureSource.VersionName);
                total += featureCount;

                // Null is returned on cancel. Download checks Canceled before it uses the list.
                if (Canceled) return null;

                if (featureCount <= MapDocumentConnection.FeatureDownloadThreshold)
                    toDownload.Add(new DecomposedExtent(featureCount, env));
                else
                {
                    if (Canceled) return null;

                    toDownload.AddRange(RecursiveDecomposeExtent(f, featureCount, results));
                }
            }

            results.ProgressEventArgs.SyncPhase = SyncPhase.Downloading;
            results.ProgressEventArgs.SyncStep = FeatureSyncStep.ExtentDecomposed;
            results.ProgressEventArgs.DecomposedExtents = new ReadOnlyCollection<DecomposedExtent>(toDownload);
            results.ProgressEventArgs.NumberOfFeaturesToSynchronize = total;
            OnProgressChanged(results.ProgressEventArgs);

            return toDownload;
        }

        private IList<DecomposedExtent> RecursiveDecomposeExtent(QueryFilter filter, int featureCount, SyncResults results)
        {
            //try to Devide extent in half 
            //But account for the number of neccessary divisions
            int divisions = Convert.ToInt32(Math.Ceiling(((featureCount * 1.1) / this.MapDocumentConnection.FeatureDownloadThreshold)));

            int currentDivCount = 2;
            //start with 2
            List<Envelope> newExtents = new List<Envelope>(DevideExtentBy2(filter.Extent));

            // Each pass halves every piece, so the final count is the smallest power of two not
            // below the divisions, and never less than 2. Three divisions give 4 pieces; nine give
            // 16.
            while (currentDivCount < divisions)
            {
                List<Envelope> toDivide = new List<Envelope>(currentDivCount * 2); //next div count
                //O(n) + O(n)  = O(n) func calls
                foreach (Envelope curExtent in newExtents)
                {
                    //O(n)
                    toDivide.AddRange(DevideExtentBy2(curExtent));
                }

                newExtents = toDivide; //only one copy
                currentDivCount *= 2;  //double the count
            }

            if (Canceled) return null;

            List<DecomposedExtent> toDownload = new List<DecomposedExtent>(newExtents.Count);
            for (int i = 0; i < newExtents.Count; i++)
            {
                if (Canceled) return null;
                
                QueryFilter newFilter = new QueryFilter(newExtents[i], GeometricRelationshipType.Intersect
                    , filter.WhereClause);
                int newFeatureCount = MapDocumentConnection.GetFeatureCount(
                    FeatureSource, newFilter, FeatureSource.VersionName);
                if (Canceled) return null;

                // Pieces are recounted on the server because features are rarely spread evenly. A
                // piece still over the threshold is split again, and a piece with zero features is
                // kept so that ProcessDecomposedExtents can clear it locally.
                if (newFeatureCount <= MapDocumentConnection.FeatureDownloadThreshold)
                    toDownload.Add(new DecomposedExtent(newFeatureCount, newExtents[i]));
                else
                {
                    IList<DecomposedExtent> decomposedExtents = RecursiveDecomposeExtent(newFilter, newFeatureCount, results);
                    if (Canceled) return null;
                    toDownload.AddRange(decomposedExtents);
                }
            }

            return toDownload;
        }

        private static Envelope[] DevideExtentBy2(Envelope extent)
        {
            //split into two 
            Envelope[] newExtents = new Envelope[2];

            // The split is along the longer side, so pieces stay close to square. A square extent
            // is split at its X centre.
            if (extent.Height > extent.Width)
            {
                //Split into a minx,miny,maxx,ycenter and a minx,ycenter,maxx,maxy
                newExtents[0] = new Envelope(extent.XMin, extent.YMin, extent.XMax, extent.YCenter);
                newExtents[1] = new Envelope(extent.XMin, extent.YCenter, extent.XMax, extent.YMax);
            }
            else
            {
                //Split into a minx,miny,xcenter,maxx and a xcenter,miny,maxx,maxy
                newExtents[0] = new Envelope(extent.XMin, extent.YMin, extent.XCenter, extent.YMax);
                newExtents[1] = new Envelope(extent.XCenter, extent.YMin, extent.XMax, extent.YMax);
            }

            return newExtents;
        }

        private void ProcessDecomposedExtents(string whereClause, IList<int> fids, bool markAsCached, FeatureSyncResults results
            , IList<DecomposedExtent> decomposedExtents)
        {
            results.ProgressEventArgs.SyncPhase = SyncPhase.Downloading;
            // The index starts at -1 and is incremented before each event, so the first extent is
            // reported as 0.
            results.ProgressEventArgs.DecomposedExtentIndex = -1;

            using (MemoryStream tempMemoryStream = new MemoryStream())
            {
                ServerBinaryWriter writer = new ServerBinaryWriter(tempMemoryStream, this.CacheVersion);

                foreach (DecomposedExtent decomposedExtent in decomposedExtents)
                {
                    results.ProgressEventArgs.SyncStep = FeatureSyncStep.DownloadingData;
                    results.ProgressEventArgs.DecomposedExtentIndex++;
                    OnProgressChanged(results.ProgressEventArgs);

                    if (Canceled) break;

                    QueryFilter filter = new QueryFilter(decomposedExtent.Extent, GeometricRelationshipType.Intersect, whereClause);
                    filter.Fids = fids;
                    // An extent the server counted as empty needs no request. Any features it
                    // still holds locally are removed.
                    if (decomposedExtent.FeatureCount == 0)
                    {
                        ProcessEmptyExtent(filter, results);
                    }
                    else
                    {
                        DownloadExtent(writer, filter, markAsCached, results);
                    }

                    results.ProgressEventArgs.SyncStep = FeatureSyncStep.DataCached;
                    OnProgressChanged(results.ProgressEventArgs);
                }
            }
        }

        private void ProcessEmptyExtent(QueryFilter filter, FeatureSyncResults results)
        {

            //Because the extent is empty, execute a RemoveFeaturesTransaction locally
            RemoveFeaturesTransaction command = new RemoveFeaturesTransaction(FeatureSource, filter);
            Exception error = command.Execute();
            if (error != null) throw error;            
         
            results.AddRemovedFeatures(command.RemovedFids);
        }

        private void DownloadExtent(BinaryWriter binaryWriter, QueryFilter filter, bool markAsCached, FeatureSyncResults results)
        {
            Dictionary<int, uint> fidChecksumDictionary = GetFidChecksumDictionary(filter);

            PrepareDownloadRequest(binaryWriter, filter, fidChecksumDictionary); 
            // Sent size is the request stream length after it was rebuilt for this extent.
            results.DataSizeSent += Convert.ToInt32(binaryWriter.BaseStream.Length);

            if (Canceled) return;

            RequestResponse serverData = MapDocumentConnection.Execute(binaryWriter.BaseStream);
            results.DataSizeReceived += serverData.DataSize;

            if (Canceled) return;

            // Read ReleaseBehavior
            if (this.CacheVersion <= CacheVersion.V1_3_0)
                serverData.ReadByte();


            FeatureServerDataTransaction command = new FeatureServerDataTransaction(FeatureSource, filter.Extent, serverData, ForceRefresh_930, markAsCached);
            Exception error = command.Execute();
            if (error != null) throw error;

            if (command.RemovedFids != null)
                results.AddRemovedFeatures(command.RemovedFids);

            if (command.UpdatedFids != null)
                results.AddUpdatedFeatures(command.UpdatedFids);

            if (command.AddedFids != null)
                results.AddAddedFeatures(command.AddedFids);
            
                     
            //Attachment implementation

            if (this.CacheVersion < CacheVersion.V1_4_0) return;

            if (FeatureSource.AttachmentManager.HasAttachments && SynchronizeAttachments)
            {
                // The checksums are read again after the server data is applied, so that features
                // just added are included.
                fidChecksumDictionary = GetFidChecksumDictionary(filter);
                if (fidChecksumDictionary == null || fidChecksumDictionary.Count <= 0) return;

                IList<Attachment> cachedAttachments = FeatureSource.AttachmentManager.GetAttachments(
                                                                        new List<int>(fidChecksumDictionary.Keys));
                IList<Attachment> filteredAttachments = new List<Attachment>();
                for (int i = 0; i < cachedAttachments.Count; i++)
                {
                    // Only attachments with no local file are downloaded.
                    if (!cachedAttachments[i].FileExist)
                        filteredAttachments.Add(cachedAttachments[i]);
                }

                if (filteredAttachments.Count != 0)
                {
                    //Download all attachments that have been added
                    //We do that by using a FeatureAttachmentSyncAgent
                    FeatureAttachmentSyncAgent attachmentSyncAgent = new FeatureAttachmentSyncAgent(this.FeatureSource, this.MapDocumentConnection);
                    attachmentSyncAgent.SynchronizationDirection = SyncDirection.DownloadOnly;
                    attachmentSyncAgent.AttachmentsToDownload = filteredAttachments;
                    this.AttachmentSyncResults = attachmentSyncAgent.Synchronize() as FeatureAttachmentSyncResults;
                    this.AttachmentSyncResults.StopSession(true);
                }

                results.StopSession(true);
            }
            //end of attachment implementation

        }

        private Dictionary<int, uint> GetFidChecksumDictionary(QueryFilter filter)
        {
            if (this.CacheVersion <= CacheVersion.V1_2_0)
                return null;

            // Only the fid column of the original edit state is read. Each fid with its checksum
            // tells the server what the client already holds.
            using (FeatureDataReader reader = new FeatureDataReader(this.FeatureSource, filter, EditState.Original, true, FeatureSource.Schema.FidColumnName))
            {
                Dictionary<int, uint> fidChecksumDictionary = new Dictionary<int, uint>();
                while (reader.Read())
                {
                    fidChecksumDictionary.Add(reader.GetFid(), reader.Checksum);
                }

                return fidChecksumDictionary;
            }
        }

        internal FeatureSyncResults DownloadExtent(Envelope extent)
        {
            if (!IsValid)
                throw new InvalidOperationException();

            bool stateSet = false;

            FeatureSyncResults result = new FeatureSyncResults();
            try
            {
                if (MapDocumentConnection == null || !MapDocumentConnection.IsValid)
                    throw new InvalidOperationException("RemoteConnection not defined or invalid.");

                // Unlike Synchronize, a call during a running synchronisation returns an empty
                // result instead of throwing.
                if (State == SyncState.Synchronizing)
                    return result;

                State = SyncState.Synchronizing;
                stateSet = true;

                // A null extent falls back to the feature source's full extent, not the cache's.
                if (extent == null)
                    extent = this.FeatureSource.Schema.FullExtent;

                QueryFilter filter = new QueryFilter(extent, GeometricRelationshipType.Intersect);

                Download(filter, result);
            }
            catch (Exception exception)
            {
                result.Exception = exception;
            }
            finally
            {
                result.StopSession(Canceled);
                if (stateSet)
                    State = SyncState.Ready;
            }
            return result;

        }
        #endregion

        #region UploadMethods

        internal void WriteUploadRequestHeader(BinaryWriter binaryWriter)
        {
            // The stream is emptied so that each batch starts a new request in the same stream.
            binaryWriter.BaseStream.Seek(0, SeekOrigin.Begin);
            binaryWriter.BaseStream.SetLength(0);

            MobileCache.Schema.WriteRequestHeader(ServerRequestCode.UploadFeatures, binaryWriter);

            // Before V1.3 the header is written inline: layer count 1, the source id as a short,
            // version name, then column count and names. Later versions use the source's header
            // and field map.
            if (this.CacheVersion < CacheVersion.V1_3_0)
            {
                binaryWriter.Write((short)1);
                binaryWriter.Write((short)FeatureSource.Id);
                binaryWriter.Write(FeatureSource.VersionName);
                binaryWriter.Write((short)FeatureSource.Schema.Columns.Count);
                for (int i = 0; i < FeatureSource.Schema.Columns.Count; i++)
                {
                    binaryWriter.Write(FeatureSource.Schema.Columns[i].ColumnName);
                }
            }
            else
            {
                FeatureSource.WriteRequestHeader(binaryWriter);
                FeatureSource.Schema.WriteFieldMap(binaryWriter, this.CacheVersion);
            }
        }

        /// <summary>
        /// Uploads the specified features and their attribute changes to the server.
        /// </summary>
        /// <param name="uploadFilter">Specifies the area and features to synchronize.
        /// If not specified all newly added or updated features in the cache will be uploaded to the server.
        ///</param>
        /// <param name="results">The results of the synchronization.</param>

        protected virtual void Upload(QueryFilter uploadFilter, FeatureSyncResults results)
        {
            //Do not upload changes for annotation sources
            if (this.FeatureSource.Schema.IsAnnotationSource)
                return;

            if (SynchronizationDirection != SyncDirection.Bidirectional && SynchronizationDirection != SyncDirection.UploadOnly) return;
            // Non-editable sources have no edits to send.
            if (!FeatureSource.Schema.Editable) return;

            if (uploadFilter == null)
            {
                uploadFilter = new QueryFilter();
            }

            if (!uploadFilter.HasSpatialConstraint)
            {
                uploadFilter.Geometry = MobileCache.Schema.FullExtent;
                uploadFilter.GeometricRelationship = GeometricRelationshipType.Intersect;
            }

            if (Canceled) return;

            //Create a TemporaryFile. Deleted, modified and added features are written to the TemporaryFile
            using (TemporaryFile temporaryFile = new TemporaryFile(this.CacheVersion))
            {
                //Used to keep track of client features positions and temporary gids
                Dictionary<GlobalId, int> gidFidDictionary = new Dictionary<GlobalId, int>();

                // The sections are always written deleted, then modified, then added. Each one may
                // send a full request part way through.
                WriteUploadRequestHeader(temporaryFile.BinaryWriter);

                WriteDeletedFeatures(temporaryFile.BinaryWriter, uploadFilter, gidFidDictionary, results);

                // Returning on cancel drops the batch written so far. Batches already sent have
                // been committed locally.
                if (Canceled) return;

                WriteModifiedFeatures(temporaryFile.BinaryWriter, uploadFilter, gidFidDictionary, results);

                if (Canceled) return;

                WriteAddedFeatures(temporaryFile.BinaryWriter, uploadFilter, gidFidDictionary, results);

                //Upload the content of the TemporaryFile
                UploadEditStream(temporaryFile.FileStream, gidFidDictionary, results);

                //Attachment implementation

                if (this.CacheVersion < CacheVersion.V1_4_0) return;

                if (!SynchronizeAttachments)
                    return;
                
                // Attachment upload is skipped only when the source has no attachments and does
                // have a global id column.
                if (!this.FeatureSource.AttachmentManager.HasAttachments && this.FeatureSource.AttachmentManager.GlobalIdColumnIndex >= 0)
                    return;

                //Upload all attachment changes since the last synchronization 
                //We do that by using a FeatureAttachmentSyncAgent
                FeatureAttachmentSyncAgent syncAgent = new FeatureAttachmentSyncAgent(this.FeatureSource, this.MapDocumentConnection);
                syncAgent.SynchronizationDirection = SyncDirection.UploadOnly;
                this.AttachmentSyncResults = syncAgent.Synchronize() as FeatureAttachmentSyncResults;
                //end of attachment implementation
            }
        }

        /// <summary>
        /// The response holds, in order: a layer id (before V1.3 only), error count with GlobalId
        /// and message pairs, deleted count with GlobalIds, and then a count of GlobalId and server
        /// fid pairs for modified and added features.
        /// </summary>
        private void ProcessUploadResponse(Dictionary<GlobalId, int> gidFidDictionary, RequestResponse uploadResponse, FeatureSyncResults results)
        {
            using (ServerBinaryReader reader = uploadResponse.CreateCurrentPositionReader(this.CacheVersion))
            {
                if (this.CacheVersion < CacheVersion.V1_3_0)
                    reader.ReadInt16(); //layerId

                //Process error features and do not add them to the temporary tables.
                int errorNum = reader.ReadInt32();
                if (errorNum != 0)
                {
                    for (int i = 0; i < errorNum; i++)
                    {
                        GlobalId errorGlobalId = new GlobalId(reader.ReadString());
                        string errorMessage = reader.ReadString();
                        int errorFid;
                        // A GlobalId missing from the map leaves the fid at 0.
                        gidFidDictionary.TryGetValue(errorGlobalId, out errorFid);
                        results.UploadedFeaturesErrors.Add(errorFid, errorMessage);
                    }
                }

                //Process Synchronized deleted features and remove them from placeholder tables
                int deletedNum = reader.ReadInt32();

                int[] deletedGidsArray = new int[deletedNum];
                for (int i = 0; i < deletedNum; i++)
                {
                    GlobalId gid = new GlobalId(reader.ReadString());
                    int fid;
                    gidFidDictionary.TryGetValue(gid, out fid);
                    deletedGidsArray[i] = fid;
                    results.DeletedFeaturesUploaded.Add(fid);
                }

                //Process modified and added features
                int newNum = reader.ReadInt32();

                int[] clientFids = new int[newNum];
                int[] serverFids = new int[newNum];
                for (int i = 0; i < newNum; i++)
                {
                    GlobalId gid = new GlobalId(reader.ReadString());
                    int serverFid = reader.ReadInt32();
                    int gidsFid;
                    gidFidDictionary.TryGetValue(gid, out gidsFid);

                    clientFids[i] = gidsFid;
                    serverFids[i] = serverFid;

                    // An unchanged fid marks an existing feature that was modified. A different
                    // server fid marks a newly added feature whose client fid must be remapped.
                    if (gidsFid == serverFid)
                    {
                        results.ModifiedFeaturesUploaded.Add(gidsFid);
                        // A feature reported as modified is removed from the deleted list of the
                        // results.
                        results.DeletedFeaturesUploaded.Remove(gidsFid);
                    }
                    else
                    {
                        results.NewFeaturesUploaded.Add(gidsFid, serverFid);
                    }
                }

                // The local cache is updated only after the whole response has been read. Deleted
                // fids, client fids and matching server fids are passed as parallel arrays.
                CommitEditsTransaction command = new CommitEditsTransaction(this.FeatureSource, deletedGidsArray, clientFids, serverFids);
                Exception error = command.Execute();
                if (error != null) throw error;
            }
        }

        private void WriteAddedFeatures(BinaryWriter binaryWriter, QueryFilter uploadFilter, Dictionary<GlobalId, int> gidFidDictionary, FeatureSyncResults results)
        {
            long addedCountPosition = binaryWriter.BaseStream.Position;
            binaryWriter.Write(0); //placeholder written now    
            long firstAddedFeaturePosition = binaryWriter.BaseStream.Position;
            
            //Mapping between client GlobalIds and the position in the stream where the feature is written
            Dictionary<GlobalId, long> featuresPositions = new Dictionary<GlobalId, long>(); 

            // Setup to read new values
            int arraySize = this.FeatureSource.Schema.Columns.Count;
            object[] newValues = new object[arraySize];
            IList<SourceDataColumn> columns = this.FeatureSource.Schema.Columns;

            using (FeatureDataReader reader = new FeatureDataReader(this.FeatureSource, uploadFilter, EditState.Added))
            {
                //Read all added features and write them to the TemporaryFile
                while (reader.Read())
                {
                    //Do not write features if the download method is cancelled
                    //prevents the syncagent from processing the upload response
                    if (Canceled) return;
                    
                    // The 8-byte slot after the count is reserved only once a feature exists.
                    // WriteFeatureCountAndPositionsDictionary later fills it with the offset of
                    // the position table.
                    if (binaryWriter.BaseStream.Position == firstAddedFeaturePosition)
                        binaryWriter.Write((long)0);

                    WriteAddedFeature(binaryWriter, gidFidDictionary, featuresPositions, columns, newValues, reader);

                    if (ShouldUploadStream(binaryWriter))
                    {
                        WriteFeatureCountAndPositionsDictionary(binaryWriter, addedCountPosition, featuresPositions);
                        UploadEditStream(binaryWriter.BaseStream, gidFidDictionary, results);

                        //Rewrite the request header and placeholder for number of features
                        WriteUploadRequestHeader(binaryWriter);
                        // Each request must carry the deleted, modified and added sections in that
                        // order. This new request starts with empty deleted and modified counts,
                        // followed by a fresh added-count placeholder.
                        binaryWriter.Write(0);
                        binaryWriter.Write(0);
                        addedCountPosition = binaryWriter.BaseStream.Position;
                        binaryWriter.Write(0);
                        firstAddedFeaturePosition = binaryWriter.BaseStream.Position;
                    }
                }
                
                WriteFeatureCountAndPositionsDictionary(binaryWriter, addedCountPosition, featuresPositions);
            }
        }

        private static void WriteAddedFeature(BinaryWriter binaryWriter, Dictionary<GlobalId, int> gidFidDictionary,
            Dictionary<GlobalId, long> featuresPositions, IList<SourceDataColumn> columns, object[] newValues, FeatureDataReader reader)
        {
            reader.GetValues(newValues);
            Geometry featureGeometry = newValues[reader.GeometryColumnIndex] as Geometry;

            GlobalId fGlobalId = (GlobalId)newValues[reader.GlobalIdColumnIndex];
            int fFid = (int)newValues[reader.FidColumnIndex];

            // The feature's start offset is recorded before its values are written. These offsets
            // form the section's position table.
            featuresPositions.Add(fGlobalId, binaryWriter.BaseStream.Position);

            // Added features carry every column in schema order. The geometry column is written as
            // a length-prefixed Esri shape.
            for (int i = 0; i < newValues.Length; i++)
            {
                if (i != reader.GeometryColumnIndex)
                {
                    FeatureSource.WriteServerValue(binaryWriter, newValues[i], columns[i].DataType);
                }
                else
                {
                    byte[] shape = featureGeometry.ExportToEsriShape();
                    binaryWriter.Write(shape.Length);
                    binaryWriter.Write(shape);
                }
            }

            gidFidDictionary.Add(fGlobalId, fFid);
        }

        private void WriteModifiedFeatures(BinaryWriter binaryWriter, QueryFilter uploadFilter, Dictionary<GlobalId, int> gidFidDictionary, FeatureSyncResults results)
        {
            //write a placeholder for the count of modified features
            long modifiedCountPosition = binaryWriter.BaseStream.Position;
            binaryWriter.Write(0);
            long firstModifiedFeaturePosition = binaryWriter.BaseStream.Position;
            Dictionary<GlobalId, long> featuresPositions = new Dictionary<GlobalId, long>();
            
            using (FeatureDataReader reader = new FeatureDataReader(this.FeatureSource, uploadFilter, EditState.Modified))
            {
                //Read all modified features and write them to the TemporaryFile
                while (reader.Read())
                {
                    if (Canceled) return;

                    if (binaryWriter.BaseStream.Position == firstModifiedFeaturePosition)
                        binaryWriter.Write((long)0);

                    WriteModifiedFeature(binaryWriter, gidFidDictionary, featuresPositions, reader);

                    if (ShouldUploadStream(binaryWriter))
                    {
                        WriteFeatureCountAndPositionsDictionary(binaryWriter, modifiedCountPosition, featuresPositions);
                        // This is the empty added-section count that closes this request before it
                        // is sent.
                        binaryWriter.Write(0);

                        //Upload content stream once it's big enough
                        UploadEditStream(binaryWriter.BaseStream, gidFidDictionary, results);

                        //Rewrite the request header and placeholder for number of features
                        WriteUploadRequestHeader(binaryWriter);
                        // This is the empty deleted-section count for the next request. The
                        // modified count placeholder follows it.
                        binaryWriter.Write(0);
                        modifiedCountPosition = binaryWriter.BaseStream.Position;
                        binaryWriter.Write(0);
                        firstModifiedFeaturePosition = binaryWriter.BaseStream.Position;
                    }
                }
                WriteFeatureCountAndPositionsDictionary(binaryWriter, modifiedCountPosition, featuresPositions);
            }
        }

        private void WriteModifiedFeature(BinaryWriter binaryWriter, Dictionary<GlobalId, int> gidFidDictionary,
            Dictionary<GlobalId, long> featuresPositions, FeatureDataReader reader)
        {
            FeatureDataRecord record = reader.CurrentRecord;

            // Get the modified values.
            using (FeatureHandle newFeature = NativeMethods.MutableFeature_Copy(record.NativeHandle))
            {
                if (newFeature == IntPtr.Zero)
                    throw new Exception("error creating a mutable copy of a feature.");

                int columnCount;
                // The flags array is allocated once per agent and reused for every modified
                // record. Its length is one less than the column count, and it is passed to the
                // query on each call.
                if (_modifiedAttributeFlags == null)
                {
                    columnCount = FeatureSource.Schema.Columns.Count - 1;
                    _modifiedAttributeFlags = new int[columnCount];
                }

                bool geometryChanged = false;
                // When the query returns false, the record is not written and not added to the
                // maps, so it is not counted as uploaded.
                if (!NativeMethods.MutableFeature_QueryModifications(newFeature, ref geometryChanged, _modifiedAttributeFlags))
                {
                    // There were no modifications on this record to upload, move to next one.
                    return;
                }

                IList<SourceDataColumn> columns = this.FeatureSource.Schema.Columns;

                GlobalId gid = record.GetGlobalId();

                featuresPositions.Add(gid, binaryWriter.BaseStream.Position);

                // Only changed attributes are sent, each as its ordinal followed by its value.
                for (int i = 0; i < _modifiedAttributeFlags.Length; i++)
                {
                    if (_modifiedAttributeFlags[i] != 0)
                    {
                        // Write the ordinal value to the server.
                        binaryWriter.Write(i);
                        object newValue = NativeMethods.Feature_GetValue(newFeature, i);
                        FeatureSource.WriteServerValue(binaryWriter, newValue, columns[i].DataType);
                    }
                }

                if (geometryChanged)
                {
                    Geometry newGeom = FeatureSource.ExtractGeometry(newFeature);
                    byte[] shape = newGeom.ExportToEsriShape();
                    // A changed geometry is sent under the geometry column ordinal as a
                    // length-prefixed Esri shape.
                    binaryWriter.Write(this.FeatureSource.Schema.GeometryColumnIndex);
                    binaryWriter.Write(shape.Length);
                    binaryWriter.Write(shape);
                }

                // -1 ends this feature's list of changed ordinals.
                binaryWriter.Write(-1);

                gidFidDictionary.Add(gid, record.GetFid());
            }
        }

        private static void WriteFeatureCountAndPositionsDictionary(BinaryWriter binaryWriter, long countPosition, Dictionary<GlobalId, long> featuresPositions)
        {
            // An empty section keeps its zero count and gets no offset slot or table, which
            // matches the callers. They reserve the 8-byte offset slot only before the first
            // feature.
            if (featuresPositions.Count == 0)
                return;

            long currentPosition = binaryWriter.BaseStream.Position;
            // The section's count and the stream offset where its position table begins are
            // patched into the int and long slots reserved at countPosition. Then the writer
            // returns to the end of the stream to append the table of GlobalId and feature offset
            // pairs.
            binaryWriter.BaseStream.Seek(countPosition, SeekOrigin.Begin);
            binaryWriter.Write(featuresPositions.Count);
            binaryWriter.Write(currentPosition);
            binaryWriter.BaseStream.Seek(0, SeekOrigin.End);
            foreach (KeyValuePair<GlobalId, long> pair in featuresPositions)
            {
                binaryWriter.Write(pair.Key.ToString("B").ToUpper());
                binaryWriter.Write(pair.Value);
            }

            featuresPositions.Clear();
        }

        private void WriteDeletedFeatures(BinaryWriter binaryWriter, QueryFilter uploadFilter, Dictionary<GlobalId,int> gidFidDictionary, FeatureSyncResults results)
        {
            //Write the number of deleted records in the stream
            long deletedCountPosition = binaryWriter.BaseStream.Position;
            binaryWriter.Write(0); //placeholder written now

            // Only the fid and global id columns are needed for a deleted feature.
            using (FeatureDataReader reader = new FeatureDataReader(this.FeatureSource, uploadFilter, EditState.Deleted, FeatureSource.Schema.FidColumnName, FeatureSource.Schema.GlobalIdColumnName))
            {

                //Read all deleted features and write them to the TemporaryFile
                while (reader.Read())
                {
                    if (Canceled) return;

                    GlobalId gid =  reader.GetGlobalId();
                    // GlobalIds are written in braces format and upper case, as are the position
                    // table keys.
                    binaryWriter.Write(gid.ToString("B").ToUpper());
                    int fid = reader.GetFid();

                    //Used to track which features haven't been uploaded to the server yet
                    gidFidDictionary.Add(gid, fid); 

                    if (ShouldUploadStream(binaryWriter))
                    {
                        // The dictionary can stand for the deleted count because it holds only
                        // this batch's deleted features. UploadEditStream clears it after each
                        // request.
                        WriteDeletedCount(binaryWriter, deletedCountPosition, gidFidDictionary.Count);

                        //write placeholder and feature count for modified features
                        binaryWriter.Write(0);
                        binaryWriter.Write(0);

                        //Upload content stream once it's big enough
                        UploadEditStream(binaryWriter.BaseStream, gidFidDictionary, results);

                        //Rewrite the request header and placeholder for number of features
                        WriteUploadRequestHeader(binaryWriter);
                        deletedCountPosition = binaryWriter.BaseStream.Position;
                        binaryWriter.Write(0);
                    }
                }
            }

            WriteDeletedCount(binaryWriter, deletedCountPosition, gidFidDictionary.Count);
        }

        private static void WriteDeletedCount(BinaryWriter binaryWriter,long deletedCountPosition, int deletedCount)
        {
            // A zero count leaves the placeholder as written.
            if (deletedCount == 0)
                return;

            // The count is patched at its placeholder, and the writer returns to the end for
            // further writes.
            binaryWriter.BaseStream.Seek(deletedCountPosition, SeekOrigin.Begin);
            binaryWriter.Write(deletedCount);
            binaryWriter.BaseStream.Seek(0, SeekOrigin.End);
        }

        private bool ShouldUploadStream(BinaryWriter binaryWriter)
        {
            // The check runs after a feature has been written, so a request can exceed the
            // recommended size by up to one feature.
            return binaryWriter.BaseStream.Length >= this.MapDocumentConnection.RecommendedUploadBufferSize;
        }

        private void UploadEditStream(Stream stream, Dictionary<GlobalId, int> gidFidDictionary, FeatureSyncResults results)
        {
            // An empty dictionary means nothing was written since the last request, so no request
            // is sent. It also sends nothing when every modified record had no actual changes.
            if (gidFidDictionary.Count == 0)
                return;

            results.DataSizeSent += Convert.ToInt32(stream.Length);
            RequestResponse uploadResponse = MapDocumentConnection.Execute(stream);
            results.DataSizeReceived += uploadResponse.DataSize;
            ProcessUploadResponse(gidFidDictionary, uploadResponse, results);
            // The GlobalId to fid map only covers the request just sent. Clearing it keeps later
            // counts and response lookups per batch.
            gidFidDictionary.Clear();
        }
        #endregion
        #endregion
    }
}
