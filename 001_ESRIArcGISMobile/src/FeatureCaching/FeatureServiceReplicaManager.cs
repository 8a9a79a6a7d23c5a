/*
 * Manages an offline replica of a feature service inside a MobileCache: it reads the service
 * description, builds a local schema, creates or registers a replica, synchronizes edits both ways
 * and fetches attachment files. Each public operation has a blocking form, guarded by ThrowIfBusy
 * and IsBusy, and an Async form that runs it on the thread pool and reports through an event
 * posted to the captured synchronization context. Server calls go through CreateWebRequest, which
 * adds f=json and a cached token; a token error clears the token and the caller retries once.
 * Downloaded replica JSON is written to a temporary file and handed to the native import, whose
 * callbacks fill _lastSyncResult, queue attachments for a background worker and update
 * ReplicaMetaData, which persists replica ids and server generations in the first feature source's
 * metadata.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.XPath;

using ESRI.ArcGIS.Mobile.CatalogServices;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Exceptions;
using ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.JsonSerializer;
using ESRI.ArcGIS.Mobile.Native;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using System.Linq;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
  /// <summary>
  /// One instance runs one operation at a time, because IsBusy is shared by every operation and
  /// ThrowIfBusy rejects a new call while it is set.
  /// </summary>
  public sealed class FeatureServiceReplicaManager : IDisposable
  {
    #region Constants

    /// <summary>
    /// Sent as the User-Agent header on form POSTs and attachment uploads; GET requests do not set
    /// it.
    /// </summary>
    private const string USER_AGENT = "ArcGIS Mobile";
    /// <summary>
    /// Sent as the Referer header on the same requests that carry USER_AGENT.
    /// </summary>
    private const string REFERER = "www.esri.com";
    #endregion

    #region Event Definitions

    /// <summary>
    /// Event raised when the initialize call has been completed.
    /// </summary>
    public event EventHandler<AsyncRequestCompletedEventArgs<bool>> InitializeAsyncCompleted;

    /// <summary>
    /// Event raised when the create replica async call has been completed.
    /// </summary>
    public event EventHandler<AsyncRequestCompletedEventArgs<IDictionary<int, FeatureServiceReplicaResults>>> CreateReplicaAsyncCompleted;

    /// <summary>
    /// Event raised when the synchronize async call has been completed.
    /// </summary>
    public event EventHandler<AsyncRequestCompletedEventArgs<IDictionary<int, FeatureServiceReplicaResults>>> SynchronizeAsyncCompleted;

    /// <summary>
    /// Event raised when the register replica async call has been completed.
    /// </summary>
    public event EventHandler<AsyncRequestCompletedEventArgs<bool>> RegisterReplicaAsyncCompleted;

    /// <summary>
    /// Event raised when the unregister replica async call has been completed.
    /// </summary>
    public event EventHandler<AsyncRequestCompletedEventArgs<bool>> UnregisterReplicaAsyncCompleted;

    /// <summary>
    /// Event raised when the download attachment async call has been completed.
    /// </summary>
    public event EventHandler<AsyncRequestCompletedEventArgs<bool>> DownloadAttachmentAsyncCompleted;

    #endregion

    /// <summary>
    /// Captured when the instance is constructed, so Async completion events are posted to the
    /// context that was current at construction; when it is null they are raised on the thread-pool
    /// thread instead.
    /// </summary>
    private ESRI.ArcGIS.Mobile.CatalogServices.SynchronizationContext _context = ESRI.ArcGIS.Mobile.CatalogServices.SynchronizationContext.Current;

    #region Private Fields

    private MobileCache _mobileCache;
    /// <summary>
    /// Holds the request in flight so Cancel can abort it; CreateWebRequest and the attachment
    /// download overwrite it with each new request, and the Async methods clear it before queuing
    /// work.
    /// </summary>
    private HttpWebRequest webRequest;
    /// <summary>
    /// Cancel flag kept as an int so Interlocked can read and write it atomically from the caller
    /// thread and the worker; 1 means cancelled, 0 means not.
    /// </summary>
    private int _cancel;
    /// <summary>
    /// int.MinValue means no native error; OnImportProgressChanged stores the code of an error-type
    /// report here, and CreateCache, CreateSchema and ImportData check it after their native call
    /// and reset it in their finally blocks.
    /// </summary>
    private int _lastNativeErrorCode = int.MinValue;
    /// <summary>
    /// Attachments reported by the native import and waiting for the background worker; the
    /// callback that adds and the worker that removes both touch it under
    /// _attachmentdownloadQueueLock.
    /// </summary>
    private Queue<AttachmentData> _attachmentsToDownload;

    /// <summary>
    /// Wakes the worker when an item is queued or when it should check _exitDownloadThread; created
    /// and closed within each ImportData call.
    /// </summary>
    private ManualResetEvent _attachmentDownloadResetEvent;
    /// <summary>
    /// Set by the worker as it leaves its loop, so ImportData can wait for it before closing both
    /// events.
    /// </summary>
    private ManualResetEvent _attachmentDownloadCompletedEvent;
    private object _attachmentdownloadQueueLock;
    /// <summary>
    /// Null until GetServerCapabilities parses a service description; once set it is never
    /// refreshed, and IsInitialzed reports whether it is present.
    /// </summary>
    private ServiceCapabilities? _capabilities;

    /// <summary>
    /// Replica ids, envelope and per-layer server generations for the current cache; replaced by a
    /// snapshot when a failed registration is rolled back.
    /// </summary>
    private ReplicaMetaData _replicaInfo;
    /// <summary>
    /// Token appended to requests; TryThrowJsonException and GenerateToken set it to null on a
    /// token failure so the next GenerateToken fetches a fresh one.
    /// </summary>
    private string _token;
    /// <summary>
    /// Built lazily by GenerateToken from the part of Url up to and including /rest/, then reused
    /// for later token requests.
    /// </summary>
    private ServerCatalog _serverCatalog;
    /// <summary>
    /// Per feature source results filled by OnImportProgressChanged during schema creation, import
    /// and attachment transfers; ThrowIfBusy clears it at the start, and the public methods return
    /// a copy before their finally blocks clear it again.
    /// </summary>
    private IDictionary<int, FeatureServiceReplicaResults> _lastSyncResult;
    /// <summary>
    /// Tells the attachment worker to leave once its queue is empty; ImportData sets it after a
    /// successful import and again in its finally block.
    /// </summary>
    private bool _exitDownloadThread;
    /// <summary>
    /// Upper-cased feature source names whose attachments should be downloaded; filled by
    /// CreateReplica and Synchronize, read by OnAttachmentAddedCallback and
    /// DownloadMissingAttachments, and reset to null when the operation ends.
    /// </summary>
    private IDictionary<string, bool> _downloadAttachments;
    #endregion

    #region Constructor
    /// <summary>
    /// Only the queue lock, queue, results map and replica metadata are created here; the two wait
    /// handles are made per import, and the ReplicaMetaData constructor reads the device id that
    /// later feeds the registration checksum.
    /// </summary>
    public FeatureServiceReplicaManager()
    {
      _attachmentdownloadQueueLock = new object();
      _attachmentsToDownload = new Queue<AttachmentData>();
      _lastSyncResult = new Dictionary<int, FeatureServiceReplicaResults>();
      _replicaInfo = new ReplicaMetaData();
    }
    #endregion

    #region Properties

    /// <summary>
    /// Gets or sets the rest mobile service url for which the replica will be created.
    /// </summary>
    public string Url { get; set; }

    /// <summary>
    /// Gets if the task is busy.
    /// </summary>
    public bool IsBusy { get; private set; }

    /// <summary>
    /// Gets if the replica manager has successfully called initialize and inital properties are loaded in.
    /// </summary>
    public bool IsInitialzed { get { return _capabilities.HasValue; } }

    /// <summary>
    /// Gets or sets the credentials to use when accessing a token secured service.
    /// </summary>
    public TokenCredential TokenCredential { get; set; }

    /// <summary>
    /// Gets or sets the credentials to use when accessing a network secured service.
    /// </summary>
    public ICredentials Credentials { get; set; }

    /// <summary>
    /// Gets or sets the mobile cache that the task is going to use.
    /// </summary>
    public MobileCache MobileCache
    {
      get { return _mobileCache; }
      set
      {
        _mobileCache = value;
        // Handing the cache to _replicaInfo makes it save the metadata of any previous cache,
        // compute the checksum for the new one and load its stored replica data, so IsRegistered
        // reflects the new cache at once.
        _replicaInfo.MobileCache = value;
      }
    }

    /// <summary>
    /// Checks to see if the current mobile cache is a replica.
    /// </summary>
    public bool IsRegistered { get { return _replicaInfo.IsRegistered; } }

    /// <summary>
    /// Checks to see if the current mobile cache is a master replica.
    /// </summary>
    public bool IsMasterReplica { get { return _replicaInfo.IsMasterReplica; } }

    /// <summary>
    /// Checks to see if the service supports synchronization direction.
    /// By default when attempting to register the mobile cache as a
    /// replica, the replica manager will call Initialize to examine the
    /// capabilities of the web service.
    /// </summary>
    public bool SupportsSyncDirection
    {
      get
      {
        // Capability flags are only known after Initialize or an operation that runs
        // ValidateCapabilities; reading earlier throws instead of returning a default false.
        if (!IsInitialzed)
          throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_NotInitialized);

        return _capabilities.Value.SupportsSyncDirection;
      }
    }

    /// <summary>
    /// Checks to see if the service supports registering existing data as a replica.
    /// By default when attempting to register the mobile cache as a
    /// replica, the replica manager will call Initialize to examine the
    /// capabilities of the web service.
    /// <remarks>
    /// When this property is false, attempt to register the mobile
    /// will cause an exception to be thrown.
    /// </remarks>
    /// </summary>
    bool SupportsRegisteringExistingCache
    {
      get
      {
        if (!IsInitialzed)
          throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_NotInitialized);

        return _capabilities.Value.SupportsRegisteringExistingCache;
      }
    }

    #endregion

    #region Public Methods
    /// <summary>
    /// Perform any necessary initializaion operations that need to happen before
    /// using the FeatureServiceReplicaManager.
    /// </summary>
    public void InitializeAsync()
    {
      // An already initialized manager returns without queuing work, so InitializeAsyncCompleted
      // is not raised in that case.
      if (IsInitialzed)
        return;

      // Clears any cancel left from a previous operation and forgets the previous request, so a
      // later Cancel does not abort a finished request.
      IsCancelled = false;
      webRequest = null;

      // The work runs on a thread-pool thread; exceptions are caught and handed to the completion
      // event instead of escaping the worker, and result stays false when Initialize throws.
      ThreadPool.QueueUserWorkItem(delegate
      {
        Exception error = null;
        bool result = false;
        try
        {
          result = Initialize();
        }
        catch (Exception ex)
        {
          error = ex;
        }

        // With a captured context the event is posted there as an array of handler, result and
        // error, which UpdateOnCallingThread unpacks; otherwise it is raised directly on the
        // worker thread.
        if (_context != null)
          _context.Post(UpdateOnCallingThread<bool>, new object[] { InitializeAsyncCompleted, result, error });
        else
          RaiseAsyncCompleted(InitializeAsyncCompleted, result, error);
      });
    }

    /// <summary>
    /// Cancel the InitializeAsync Task.
    /// </summary>
    public void InitializeAsyncCancel()
    {
      // Every ...AsyncCancel method calls the same Cancel, so it stops whichever operation is
      // currently running, not only an initialization.
      Cancel();
    }

    /// <summary>
    /// Perform any necessary initializaion operations that need to happen before
    /// using the FeatureServiceReplicaManager.
    /// </summary>
    public bool Initialize()
    {
      // ThrowIfBusy also empties _lastSyncResult; Initialize itself never sets IsBusy.
      ThrowIfBusy();

      if (IsInitialzed)
        return true;

      // Returns false without throwing when the request gives no response or was cancelled,
      // because GetServerCapabilities then leaves _capabilities empty.
      GetServerCapabilities();
      return _capabilities.HasValue;
    }

    /// <summary>
    /// Asynchronously registers the mobile cache with the feature service. 
    /// There must be an existing replica on the server prior to calling. 
    /// The purpose of registering the mobile cache is in case a sync is 
    /// called, it can us the frame of reference provided by the registration 
    /// process to know how to keep the two in sync.
    /// </summary>
    public void RegisterReplicaAsync()
    {
      IsCancelled = false;
      webRequest = null;

      // Same pattern as InitializeAsync; the event carries RegisterReplica's return value, or
      // false with the error when it throws.
      ThreadPool.QueueUserWorkItem(delegate
      {
        Exception error = null;
        bool result = false;
        try
        {
          result = RegisterReplica();
        }
        catch (Exception ex)
        {
          error = ex;
        }

        if (_context != null)
          _context.Post(UpdateOnCallingThread<bool>, new object[] { RegisterReplicaAsyncCompleted, result, error });
        else
          RaiseAsyncCompleted(RegisterReplicaAsyncCompleted, result, error);
      });
    }

    /// <summary>
    /// Registers the mobile cache with the feature service. There must be an existing replica on the server prior to calling. 
    /// The purpose of registering the mobile cache is in case a sync is called, it can us the frame of reference provided 
    /// by the registration process to know how to keep the two in sync. It is required that the mobile cache by open with 
    /// schema prior to calling register.
    /// </summary>
    public bool RegisterReplica()
    {
      // Checks run in order busy, cache present, cache open; registration needs an open cache
      // because replica metadata is read from and written to its first feature source.
      ThrowIfBusy();

      if (MobileCache == null)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_CacheRequired);

      if (!MobileCache.IsOpen)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_CacheClosed);

      // IsBusy is set before the try so the finally block clears it on every exit path.
      IsBusy = true;
      // The temp file name is used only for its random stem; the response is stored as that stem
      // plus .json in the cache storage path, for example abc123.tmp becomes
      // StoragePath\abc123.json.
      string responseFileName = Path.Combine(MobileCache.StoragePath, Path.GetFileNameWithoutExtension(Path.GetTempFileName())) + ".json";

      try
      {
        // Fetches capabilities if needed and rejects services lacking per-layer sync, a spatial
        // reference, a unit, a full extent or layers.
        ValidateCapabilities();

        // A parent replica id is required because the replicaOptions below reference it;
        // ClearReplicaInfo keeps it for non-master replicas, which is what allows registering
        // again.
        if (string.IsNullOrEmpty(_replicaInfo.ParentReplicaId))
          throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_CannotRegister);

        // The clone is bound to the same cache and reloads the persisted metadata, giving a
        // snapshot to restore if the import fails; its Envelope is what is sent as the geometry.
        ReplicaMetaData clone = _replicaInfo.Clone();
        string requestUri = Url + "/createReplica";
        NameValueCollection queryParams = new NameValueCollection();
        queryParams.Add("syncModel", "perLayer");
        queryParams.Add("transportType", "esriTransportTypeUrl");

        string layers = string.Empty;
        // Builds the layers parameter from the local feature source ids: ids 0, 1 and 4 give
        // "0,1,4," which is trimmed and wrapped as [0,1,4]; no feature sources give [].
        foreach (FeatureSource fSource in MobileCache.FeatureSources)
          layers += fSource.Id.ToString() + ",";
        queryParams.Add("layers", string.Format("[{0}]", layers.TrimEnd(new char[] { Char.Parse(",") })));
        queryParams.Add("geometry", clone.Envelope);
        queryParams.Add("geometryType", "esriGeometryEnvelope");
       
        // Only an unregistered cache can be registered; a registered one throws below, and so does
        // a service that does not support registering existing data.
        if (!IsRegistered)
        {
          if (!_capabilities.Value.SupportsRegisteringExistingCache)
            throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_RegisterNotSupported);

          // replicaOptions carries the parent replica id and each layer's stored server
          // generation; with no stored generations GetReplicaOptionsJson returns an empty string.
          queryParams.Add("replicaOptions", _replicaInfo.GetReplicaOptionsJson(_replicaInfo.ParentReplicaId));
        }
        else
          throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_Registered);

        if (IsCancelled)
          return false;

        // responeUrl receives the location of the replica JSON named in the server's reply; a
        // second request downloads it.
        string responeUrl = null;
        int retryCount = 0;
        // If a previous token attempt resulted in token expiration, retry the operation once and then generate a new token.
        while (true)
        {
          // Each pass builds a fresh POST; a token error has already cleared _token, so the
          // GenerateToken inside CreateWebRequest obtains a new token on the retry.
          using (WebResponse req = CreateWebRequest(requestUri, queryParams, true, null))
          {
            // A null response comes from a cancel while the request was being written, so
            // registration ends with false.
            if (req == null)
              return false;

            using (Stream response = req.GetResponseStream())
            using (StreamReader readStream = new StreamReader(response))
            {
              JavaScriptSerializer serializer = new JavaScriptSerializer();

              if (IsCancelled)
                return false;

              Dictionary<string, object> jsonData = serializer.Deserialize<Dictionary<string, object>>(readStream.ReadToEnd());
              try
              {
                  TryThrowJsonException(jsonData);
              }
              catch (TokenCredentialException ex)
              {
                  // Retry the operation one time if the first attempt fails because of an expired token.
                  if (retryCount == 0)
                  {
                      retryCount++;
                      continue;
                  }
                  throw ex;
              }

              // A successful reply must name the result URL; any other shape counts as a failed
              // create.
              if (!jsonData.ContainsKey("URL"))
                throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_ErrorCreatingReplica);

              responeUrl = jsonData["URL"].ToString();
            }

            break;
          }
        }

        if (String.IsNullOrEmpty(responeUrl))
          throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_InvalidResponse);

        // For an https service the returned URL is rebuilt with https and the same host, path and
        // query, so the download uses the service's scheme even when the reply names another.
        if (Url.ToLower().Contains("https://"))
        {
          Uri uri = new Uri(responeUrl);
          responeUrl = String.Format("https://{0}{1}", uri.Host, uri.PathAndQuery);
        }

        // The replica body is fetched with a GET and streamed to the temp file; WriteToFile stops
        // early on cancel.
        using (WebResponse weResponse = CreateWebRequest(responeUrl, null, false, null))
        {
          if (weResponse == null)
            throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_RequestFailed);

          WriteToFile(responseFileName, weResponse.GetResponseStream());
        }

        // Attachments are not downloaded during registration. ImportData's finally block sets
        // IsBusy to false, which is what lets the UnregisterReplica call below pass its
        // ThrowIfBusy check.
        bool imported = ImportData(responseFileName, false, null);
        if (IsCancelled || !imported)
        {
          // If the import already marked the cache registered, the server registration is undone
          // and the pre-import metadata snapshot is put back.
          if (IsRegistered)
          {
            UnregisterReplica();
            _replicaInfo = clone;
          }
        }

        // Persists whatever metadata is now current; SaveReplicaData writes only when the data is
        // marked dirty.
        _replicaInfo.SaveReplicaData();

        if (IsCancelled)
          return false;

        return imported;
      }
      finally
      {
        IsBusy = false;
      }
    }

    public void CreateReplicaAsync()
    {
      CreateReplicaAsync(null, null);
    }

    public void CreateReplicaAsync(Envelope extent)
    {
      CreateReplicaAsync(extent, null);
    }

    /// <summary>
    /// Runs CreateReplica on the thread pool; the event's result stays null when it throws.
    /// </summary>
    public void CreateReplicaAsync(Envelope extent, IDictionary<int, CreateReplicaOption> createOptions)
    {
      IsCancelled = false;
      webRequest = null;

      ThreadPool.QueueUserWorkItem(delegate
      {
        Exception error = null;
        IDictionary<int, FeatureServiceReplicaResults> result = null;
        try
        {
          result = CreateReplica(extent, createOptions);
        }
        catch (Exception ex)
        {
          error = ex;
        }

        if (_context != null)
          _context.Post(UpdateOnCallingThread<IDictionary<int, FeatureServiceReplicaResults>>, new object[] { CreateReplicaAsyncCompleted, result, error });
        else
          RaiseAsyncCompleted(CreateReplicaAsyncCompleted, result, error);
      });
    }

    public IDictionary<int, FeatureServiceReplicaResults> CreateReplica()
    {
      return CreateReplica((Envelope)null, null);
    }

    public IDictionary<int, FeatureServiceReplicaResults> CreateReplica(Envelope extent)
    {
      return CreateReplica(extent, null);
    }

    public IDictionary<int, FeatureServiceReplicaResults> CreateReplica(Envelope extent, IDictionary<int, CreateReplicaOption> createOptions)
    {
      ThrowIfBusy();

      if (MobileCache == null)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_CacheRequired);

      // Unlike registration, creation needs a closed cache, because a new schema is written into
      // its storage path before it is opened.
      if (MobileCache.IsOpen)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_CacheOpen);

      if (IsRegistered)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_Registered);

      IsBusy = true;
      string responseFileName = Path.Combine(MobileCache.StoragePath, Path.GetFileNameWithoutExtension(Path.GetTempFileName())) + ".json";

      try
      {
        // A supplied but empty option map is rejected; null means every layer the service lists.
        if (createOptions != null && createOptions.Count < 1)
          throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_CreateOptionsRequired);

        ValidateCapabilities();

        // Without an extent the service full extent is used both as the replica geometry and as
        // the max extent of the new schema.
        if (extent == null)
        {
          ServiceCapabilities caps = _capabilities.Value;
          extent = caps.FullExtent;
        }

        bool validateCreateOptionlayers = true;
        // Default options take every server layer with attachments and skip the layer check below,
        // since those ids come from the server list itself.
        if (createOptions == null)
        {
          validateCreateOptionlayers = false;
          createOptions = new Dictionary<int, CreateReplicaOption>();
          for (int i = 0; i < _capabilities.Value.Layers.Length; i++)
          {
            CreateReplicaOption copt = new CreateReplicaOption();
            copt.IncludeAttachments = true;

            createOptions.Add(_capabilities.Value.Layers[i], copt);
          }
        }

        if (validateCreateOptionlayers)
        {
          // Each requested id must appear in the server's layer list, found by a linear search
          // that stops at the first match; server layers [0,2] with an option for 1 throw
          // IdNotFound with "1".
          foreach (KeyValuePair<int, CreateReplicaOption> co in createOptions)
          {
            bool exist = false;
            for (int i = 0; i < _capabilities.Value.Layers.Length; i++)
            {
              exist = co.Key == _capabilities.Value.Layers[i];
              if (exist) break;
            }

            if (!exist)
              throw new InvalidOperationException(String.Format(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_IdNotFound, co.Key.ToString()));
          }
        }

        // Downloads each layer's schema and creates the local geodatabase, then opens it so
        // feature sources exist for the layers parameter and for metadata writes.
        CreateSchema(createOptions, extent);
        MobileCache.Open();

        string requestUri = Url + "/createReplica";
        NameValueCollection queryParams = new NameValueCollection();
        queryParams.Add("syncModel", "perLayer");
        queryParams.Add("transportType", "esriTransportTypeUrl");
        string lyrs = string.Empty;
        foreach (FeatureSource fSource in MobileCache.FeatureSources)
          lyrs += fSource.Id.ToString() + ",";
        queryParams.Add("layers", string.Format("[{0}]", lyrs.TrimEnd(new char[] { Char.Parse(",") })));

        // The envelope string is xmin,ymin,xmax,ymax in invariant culture, e.g. -10.5,20,30.25,40
        // whatever the device's decimal separator; it is stored in the replica metadata as well as
        // sent.
        _replicaInfo.Envelope = extent.XMin.ToString(CultureInfo.InvariantCulture) + "," + extent.YMin.ToString(CultureInfo.InvariantCulture) + "," + extent.XMax.ToString(CultureInfo.InvariantCulture) + "," + extent.YMax.ToString(CultureInfo.InvariantCulture);
        queryParams.Add("geometry", _replicaInfo.Envelope);
        queryParams.Add("geometryType", "esriGeometryEnvelope");

        bool includeAttachments = false;
        _downloadAttachments = new Dictionary<string, bool>();
        // includeAttachments becomes true if any option asks for attachments; only those layers'
        // names, upper-cased, enter _downloadAttachments, which filters attachment callbacks
        // during import.
        foreach (KeyValuePair<int, CreateReplicaOption> co in createOptions)
        {
          if (!includeAttachments) includeAttachments = co.Value.IncludeAttachments;
          FeatureSource fSource = GetFeatureSource(co.Key);
          if (fSource != null && !string.IsNullOrEmpty(fSource.Name))
          {
            if (co.Value.IncludeAttachments)
              _downloadAttachments.Add(fSource.Name.ToUpper(), co.Value.IncludeAttachments);
          }
        }

        // Attachments are always requested from the server as URLs; whether their files are
        // fetched depends on _downloadAttachments.
        queryParams.Add("returnAttachments", "true");
        queryParams.Add("returnAttachmentDatabyURL", "true");

        if (IsCancelled)
          return null;

        string responeUrl = null;
        int retryCount = 0;
        // If a previous token attempt resulted in token expiration, retry the operation once and then generate a new token.
        while (true)
        {
          using (WebResponse req = CreateWebRequest(requestUri, queryParams, true, null))
          {
            // A copy of the results gathered so far is returned because the finally block clears
            // the shared dictionary.
            if (req == null)
              return new Dictionary<int, FeatureServiceReplicaResults>(_lastSyncResult);

            using (Stream response = req.GetResponseStream())
            using (StreamReader readStream = new StreamReader(response))
            {
              JavaScriptSerializer serializer = new JavaScriptSerializer();

              if (IsCancelled)
                return new Dictionary<int, FeatureServiceReplicaResults>(_lastSyncResult);

              Dictionary<string, object> jsonData = serializer.Deserialize<Dictionary<string, object>>(readStream.ReadToEnd());
              try
              {
                  TryThrowJsonException(jsonData);
              }
              catch (TokenCredentialException ex)
              {
                  // Retry the operation one time if the first attempt fails because of an expired token.
                  if (retryCount == 0)
                  {
                      retryCount++;
                      continue;
                  }
                  throw ex;
              }

              if (!jsonData.ContainsKey("URL"))
                throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_ErrorCreatingReplica);

              responeUrl = jsonData["URL"].ToString();
            }

            break;
          }
        }

        if (String.IsNullOrEmpty(responeUrl))
          throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_InvalidResponse);

        if (Url.ToLower().Contains("https://"))
        {
          Uri uri = new Uri(responeUrl);
          responeUrl = String.Format("https://{0}{1}", uri.Host, uri.PathAndQuery);
        }

        using (WebResponse weResponse = CreateWebRequest(responeUrl, null, false, null))
        {
          if (weResponse == null)
            throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_RequestFailed);

          WriteToFile(responseFileName, weResponse.GetResponseStream());
        }

        // A cancel after download skips the import; the replica is unregistered only if the
        // metadata already shows the cache as registered.
        if (IsCancelled)
        {
          if (IsRegistered)
            UnregisterReplica();

          return null;
        }

        // The import updates _replicaInfo through OnReplicaInfoChanged, so saving right after
        // persists the new replica id and server generations.
        bool imported = ImportData(responseFileName, includeAttachments, null);
        _replicaInfo.SaveReplicaData();

        // A failed import undoes a recorded server registration and returns null instead of
        // partial results.
        if (!imported)
        {
          if (IsRegistered)
            UnregisterReplica();

          return null;
        }

        // The copy is taken before the finally block clears _lastSyncResult.
        return new Dictionary<int, FeatureServiceReplicaResults>(_lastSyncResult);
      }
      finally
      {
        // The cache is closed on every exit, so a caller must reopen it before Synchronize or
        // RegisterReplica, which both require it open.
        _lastSyncResult.Clear();
        MobileCache.Close();
        _downloadAttachments = null;
        IsBusy = false;
      }
    }

    /// <summary>
    /// Cancel the CreateReplicaAsync Task.
    /// </summary>
    public void CreateReplicaAsyncCancel()
    {
      Cancel();
    }

    public void SynchronizeAsync()
    {
      SynchronizeAsync(null);
    }

    public void SynchronizeAsync(IDictionary<int /*featureSourceId*/, SyncOption> syncOptions)
    {
      IsCancelled = false;
      webRequest = null;

      // Runs Synchronize on the thread pool; the event's result stays null when it throws.
      ThreadPool.QueueUserWorkItem(delegate
      {
        Exception error = null;
        IDictionary<int, FeatureServiceReplicaResults> result = null;
        try
        {
          result = Synchronize(syncOptions);
        }
        catch (Exception ex) { error = ex; }

        if (_context != null)
          _context.Post(UpdateOnCallingThread<IDictionary<int, FeatureServiceReplicaResults>>, new object[] { SynchronizeAsyncCompleted, result, error });
        else
          RaiseAsyncCompleted(SynchronizeAsyncCompleted, result, error);
      });
    }

    /// <summary>
    /// Cancel the SynchronizeAsyncCancel Task.
    /// </summary>
    public void SynchronizeAsyncCancel()
    {
      Cancel();
    }

    public IDictionary<int /*featureSourceId*/, FeatureServiceReplicaResults> Synchronize()
    {
      return Synchronize(null);
    }

    public IDictionary<int /*featureSourceId*/, FeatureServiceReplicaResults> Synchronize(IDictionary<int /*featureSourceId*/, SyncOption> syncOptions)
    {
      ThrowIfBusy();

      if (MobileCache == null)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_CacheRequired);

      if (!MobileCache.IsOpen)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_CacheClosed);

      IsBusy = true;
      string responseFileName = Path.Combine(MobileCache.StoragePath, Path.GetFileNameWithoutExtension(Path.GetTempFileName())) + ".json";
      string attachmentSyncs = null;
      IList<string> uploadedAttachmentItemIds = new List<string>();

      try
      {
        // An empty map is an argument error; null means every local feature source.
        if (syncOptions != null && syncOptions.Count < 1)
          throw new ArgumentException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_SyncOptionsRequired);

        bool validateSyncOptions = true;
        // Defaults sync each local feature source both ways and include attachments only for
        // sources whose AttachmentManager reports HasAttachments.
        if (syncOptions == null)
        {
          validateSyncOptions = false;
          syncOptions = new Dictionary<int, SyncOption>();
          foreach (FeatureSource fSource in MobileCache.FeatureSources)
            syncOptions.Add(fSource.Id, new SyncOption()
            {
              SyncDirection = SyncDirection.Bidirectional,
              IncludeAttachments = fSource.AttachmentManager.HasAttachments
            });
        }

        // Capabilities are validated before SupportsSyncDirection is read below, since that
        // property throws when capabilities were never loaded.
        ValidateCapabilities();

        if (!IsRegistered)
          throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_InvalidReplica);

        // A service without direction control accepts only bidirectional options; any upload-only
        // or download-only entry aborts the sync.
        if (!SupportsSyncDirection)
        {
          foreach (KeyValuePair<int, SyncOption> so in syncOptions)
          {
            if (so.Value.SyncDirection != SyncDirection.Bidirectional)
              throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_SyncDirectionNotSupported);
          }
        }

        // Supplied ids must be local feature sources, because server generations and edits are
        // looked up per local source.
        if (validateSyncOptions)
        {
          foreach (KeyValuePair<int, SyncOption> so in syncOptions)
          {
            bool exist = false;
            foreach (FeatureSource fSource in MobileCache.FeatureSources)
            {
              exist = so.Key == fSource.Id;
              if (exist) break;
            }
            if (!exist)
              throw new InvalidOperationException(String.Format(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_IdNotFound, so.Key.ToString()));
          }
        }

        _downloadAttachments = new Dictionary<string, bool>();
        bool includeAttachments = false;

        // replicaID names the registered replica; returnIdsForAdds asks the server to report ids
        // for features added by the upload.
        NameValueCollection queryParams = new NameValueCollection();
        queryParams.Add("replicaID", _replicaInfo.ReplicaId);
        queryParams.Add("returnIdsForAdds", "true");
        queryParams.Add("transportType", "esriTransportTypeUrl");

        // Ids of download-only layers, handed to the native import as the layers whose data was
        // downloaded.
        List<int> downloadedLayers = new List<int>();
        // syncLayers is built in memory with escaping off; a bidirectional layer 3 with server
        // generation 12 gives [{"id":"3","serverGen":12,"syncDirection":"bidirectional"}], the id
        // quoted because it is written as a string.
        using (JsonWriter writer = new JsonWriter(new MemoryStream()))
        {
          writer.EscapeDataString = false;
          writer.WriteStartArray();

          int totalLayers = 0;
          foreach (KeyValuePair<int, SyncOption> so in syncOptions)
          {
            // Separators go only between array items, so the first layer is written without one.
            if (totalLayers > 0)
              writer.WriteSeperator();

            totalLayers++;

            if (!includeAttachments)
              includeAttachments = so.Value.IncludeAttachments;

            FeatureSource fSource = GetFeatureSource(so.Key);
            if (fSource != null && !string.IsNullOrEmpty(fSource.Name))
            {
              if (so.Value.IncludeAttachments)
                _downloadAttachments.Add(fSource.Name.ToUpper(), so.Value.IncludeAttachments);
            }

            writer.WriteStartElement();
            writer.WriteElementValue<string>("id", so.Key.ToString());
            writer.WriteSeperator();
            // -1 is sent when no generation is stored for the layer.
            writer.WriteElementValue<int>("serverGen", GetLayerServerGen(so.Key));
            writer.WriteSeperator();
            // With direction control, upload-only and download-only map to their server names;
            // without it every layer is sent as bidirectional, which the earlier check already
            // required.
            if (SupportsSyncDirection)
            {
              if (so.Value.SyncDirection == SyncDirection.UploadOnly)
                  writer.WriteElementValue<string>("syncDirection", "upload");
              else if (so.Value.SyncDirection == SyncDirection.DownloadOnly)
              {
                  downloadedLayers.Add(so.Key);
                  writer.WriteElementValue<string>("syncDirection", "download");
              }
              else
                  writer.WriteElementValue<string>("syncDirection", SyncDirection.Bidirectional.ToString().ToLower());
            }
            else
                writer.WriteElementValue<string>("syncDirection", SyncDirection.Bidirectional.ToString().ToLower());
            writer.WriteEndElement();
          }
          writer.WriteEndArray();
          // Flushing before GetString is needed because GetString reads the underlying stream, not
          // the writer's buffer.
          writer.Flush();
          queryParams.Add("syncLayers", writer.GetString());
        }
        queryParams.Add("returnAttachmentDataByUrl", "true");
        // edits is added last with a null value, so the query ends in "&edits=" and the exported
        // file that CreateWebRequest streams after the query becomes that parameter's value.
        queryParams.Add("edits", null);

        // Writes local adds, updates, deletes and attachment edits to a temp JSON file and returns
        // its path, which the finally block later deletes.
        attachmentSyncs = ExportChanges(syncOptions, uploadedAttachmentItemIds);
        // A cancel inside ExportChanges returns null and so ends here with the export error.
        if (String.IsNullOrEmpty(attachmentSyncs))
          throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_ErrorExporting);

        if (IsCancelled)
          return null;

        string requestUri = Url + "/synchronizeReplica";
        string responeUrl = null;

        int retryCount = 0;
        // If a previous token attempt resulted in token expiration, retry the operation once and then generate a new token.
        while (true)
        {
          // The edits file is sent chunked after the query; a cancel while it streams yields a
          // null response, treated as a failed request.
          using (WebResponse req = CreateWebRequest(requestUri, queryParams, true, attachmentSyncs))
          {
            if (req == null)
              throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_RequestFailed);

            using (Stream response = req.GetResponseStream())
            using (StreamReader readStream = new StreamReader(response))
            {
              JavaScriptSerializer serializer = new JavaScriptSerializer();

              if (IsCancelled)
                return new Dictionary<int, FeatureServiceReplicaResults>(_lastSyncResult);

              Dictionary<string, object> jsonData = serializer.Deserialize<Dictionary<string, object>>(readStream.ReadToEnd());
              try
              {
                  TryThrowJsonException(jsonData);
              }
              catch (TokenCredentialException ex)
              {
                  // Retry the operation one time if the first attempt fails because of an expired token.
                  if (retryCount == 0)
                  {
                      retryCount++;
                      continue;
                  }
                  throw ex;
              }

              if (!jsonData.ContainsKey("URL"))
                throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_SyncFailed);

              responeUrl = jsonData["URL"].ToString();
            }

            break;
          }
        }

        if (IsCancelled)
          return null;

        if (String.IsNullOrEmpty(responeUrl))
          throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_InvalidResponse);

        if (Url.ToLower().Contains("https://"))
        {
          Uri uri = new Uri(responeUrl);
          responeUrl = String.Format("https://{0}{1}", uri.Host, uri.PathAndQuery);
        }

        using (WebResponse weResponse = CreateWebRequest(responeUrl, null, false, null))
        {
          if (weResponse == null)
            throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_RequestFailed);

          WriteToFile(responseFileName, weResponse.GetResponseStream());
        }

        if (IsCancelled)
          return null;

        // Download-only layers are named to the import; a failed import drops the collected
        // results so an empty map is returned.
        if (!ImportData(responseFileName, includeAttachments, downloadedLayers))
          _lastSyncResult.Clear();

        return new Dictionary<int, FeatureServiceReplicaResults>(_lastSyncResult);
      }
      finally
      {
        _lastSyncResult.Clear();
        IsBusy = false;
        _downloadAttachments = null;
        // The edits file is removed even on failure; the downloaded response file is deleted by
        // ImportData itself.
        if (!string.IsNullOrEmpty(attachmentSyncs) &&File.Exists(attachmentSyncs))
          File.Delete(attachmentSyncs);
      }
    }

    public void UnregisterReplicaAsync()
    {
      IsCancelled = false;
      webRequest = null;

      ThreadPool.QueueUserWorkItem(delegate
      {
        Exception error = null;
        try
        {
          UnregisterReplica();
        }
        catch (Exception ex) { error = ex; }

        // The reported result is always true; failures show only through the error argument.
        if (_context != null)
          _context.Post(UpdateOnCallingThread<bool>, new object[] { UnregisterReplicaAsyncCompleted, true, error });
        else
          RaiseAsyncCompleted(UnregisterReplicaAsyncCompleted, true, error);
      });
    }

    /// <summary>
    /// Unregister the replica and release the ties between the replica manager and the replica service.
    /// </summary>
    public void UnregisterReplica()
    {
      // Validation runs before ThrowIfBusy, so an unregistered cache gets InvalidReplica even
      // while another operation is running.
      if (!IsRegistered)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_InvalidReplica);

      if (MobileCache == null)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_CacheRequired);

      if (!MobileCache.IsOpen)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_CacheClosed);

      ThrowIfBusy();
      try
      {
        IsBusy = true;

        string requestUri = Url + "/unRegisterReplica";
        NameValueCollection queryParams = new NameValueCollection();
        queryParams.Add("replicaID", _replicaInfo.ReplicaId);

        int retryCount = 0;
        // If a previous token attempt resulted in token expiration, retry the operation once and then generate a new token.
        while (true)
        {
          using (WebResponse req = CreateWebRequest(requestUri, queryParams, true, null))
          {
            if (req == null)
              throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_InvalidResponse);

            // Only errors matter in the reply; any response without an error object counts as
            // success.
            using (StreamReader readStream = new StreamReader(req.GetResponseStream()))
            {
              JavaScriptSerializer serializer = new JavaScriptSerializer();

              Dictionary<string, object> jsonData = serializer.Deserialize<Dictionary<string, object>>(readStream.ReadToEnd());
              try
              {
                  TryThrowJsonException(jsonData);
              }
              catch (TokenCredentialException ex)
              {
                  // Retry the operation one time if the first attempt fails because of an expired token.
                  if (retryCount == 0)
                  {
                      retryCount++;
                      continue;
                  }
                  throw ex;
              }
            }

            break;
          }
        }

        // Clears the replica id and stored checksum and persists that at once, so the cache no
        // longer carries the registration.
        ClearCacheReplicaInfo();
      }
      finally
      {
        IsBusy = false;
      }
    }

    public void DownloadAttachmentAsync(Attachment attachment)
    {
      IsCancelled = false;
      webRequest = null;

      ThreadPool.QueueUserWorkItem(delegate
      {
        Exception error = null;
        try
        {
          DownloadAttachment(attachment);
        }
        catch (Exception ex) { error = ex; }

        // Reports true whatever the outcome; DownloadAttachment's own result, whether the file now
        // exists, is not passed on.
        if (_context != null)
          _context.Post(UpdateOnCallingThread<bool>, new object[] { DownloadAttachmentAsyncCompleted, true, error });
        else
          RaiseAsyncCompleted(DownloadAttachmentAsyncCompleted, true, error);
      });
    }

    public bool DownloadAttachment(Attachment attachment)
    {
      if (!IsRegistered)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_InvalidReplica);

      if (MobileCache == null)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_CacheRequired);

      if (!MobileCache.IsOpen)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_CacheClosed);

      ThrowIfBusy();

      AttachmentData data;
      try
      {
        IsBusy = true;
        ValidateCapabilities();
        // The token is generated up front because the attachment download puts _token in its URL
        // directly instead of going through CreateWebRequest.
        GenerateToken();

        data = new AttachmentData();
        data.FeatureId = attachment.FeatureId;
        data.FeatureSourceName = attachment.FeatureSource.Name;
        data.FeatureSourceId = attachment.FeatureSource.Id;
        data.GlobalId = attachment.GlobalId.ToString();
        data.Id = attachment.Id;
        data.Name = attachment.Name;
        // The URL is Url with trailing slashes trimmed followed by source, feature and attachment
        // ids: source 2, feature 15 and attachment 7 give Url/2/15/attachments/7.
        data.Url = string.Format("{0}/{1}/{2}/attachments/{3}", Url.TrimEnd(new char[] { '/' }), attachment.FeatureSource.Id, attachment.FeatureId, attachment.Id);

        DownloadAttachment(data);
      }
      finally
      {
        IsBusy = false;
      }

      // The result says whether the attachment file is present afterwards; a failed request throws
      // from the download instead.
      return attachment.FileExist;
    }

    /// <summary>
    /// Creates the local schema for every layer the service lists, with the service full extent as
    /// max extent and no replica; unlike CreateSchema it takes the layer list from capabilities
    /// rather than from options.
    /// </summary>
    internal bool CreateCache()
    {
      string layersFileName = "Layers";
      string layersStoragePath = string.Empty;
      int[] layers = null;

      try
      {
        // Reset so only an error raised by this native call is seen afterwards.
        _lastNativeErrorCode = int.MinValue;

        //Ensure we have the directory
        if (!Directory.Exists(MobileCache.StoragePath))
          Directory.CreateDirectory(MobileCache.StoragePath);

        ValidateCapabilities();

        // Each layer schema is saved as Layers_<id>.json in the storage path, e.g. Layers_3.json,
        // while the native call gets the base name Layers and a storage path ending in exactly one
        // backslash, e.g. C:\data and C:\data\\ both become C:\data\.
        layersStoragePath = Path.Combine(MobileCache.StoragePath, layersFileName) + "_{0}.json";
        layers = new int[_capabilities.Value.Layers.Length];
        //download the schema for each layer
        for (int i = 0; i < layers.Length; i++)
        {
          int layerId = _capabilities.Value.Layers[i];
          DownloadLayerSchema(Url.TrimEnd(new char[] { '/' }) + "/" + layerId.ToString(), string.Format(layersStoragePath, layerId.ToString()));
          layers[i] = layerId;
        }

        //create the cache schema
        NativeMethods.MobileCache_CreateSchema(string.Format(@"{0}\", MobileCache.StoragePath.TrimEnd(new char[] { '\\' })),//Mobile File Geodatabase storage path
                                               _capabilities.Value.InitialExtent == null ? _capabilities.Value.FullExtent : _capabilities.Value.InitialExtent, //extent
                                               _capabilities.Value.FullExtent, //max extent
                                               layersFileName,//relative json file for layers
                                               _capabilities.Value.SpatialReference, //coordinate system
                                               _capabilities.Value.Unit.FactoryCode, //unit system
                                               layers, //layer ids to create
                                               layers.Length, //number of layer to create
                                               null,
                                               OnUTCtoDateTimeCallback, //convert utc to date time
                                               OnBitmapDecoderCallBack,//for createing picture marker symbols
                                               OnImportProgressChanged); //progress callback to lookout for errors

        // The native call reports failures through OnImportProgressChanged rather than a return
        // value, so the stored error code is checked here and turned into a message.
        if (_lastNativeErrorCode != int.MinValue)
          throw new InvalidOperationException(GetErrorString(_lastNativeErrorCode));
      }
      finally
      {
        // The finally block always clears the error and deletes the downloaded schema files,
        // whether or not the native call succeeded.
        _lastNativeErrorCode = int.MinValue;

        //cleanup the schema files
        if (layers != null)
        {
          foreach (int layerId in layers)
          {
            string layerFile = string.Format(layersStoragePath, layerId.ToString());
            if (File.Exists(layerFile))
              File.Delete(layerFile);
          }
        }
      }

      return true;
    }

    /// <summary>
    /// ClearReplicaInfo marks the data dirty, so the SaveReplicaData right after does not skip the
    /// write.
    /// </summary>
    private void ClearCacheReplicaInfo()
    {
      _replicaInfo.ClearReplicaInfo();
      _replicaInfo.SaveReplicaData();
    }

    /// <summary>
    /// Setting MobileCache to null makes ReplicaMetaData save any pending metadata for the old
    /// cache and unsubscribe from its Opened event.
    /// </summary>
    public void Dispose()
    {
      if (IsBusy)
        Cancel();

      MobileCache = null;
      _exitDownloadThread = true;

      if (_attachmentsToDownload != null)
      {
        _attachmentsToDownload.Clear();
        _attachmentsToDownload = null;
      }

      if (_attachmentDownloadResetEvent != null)
      {
        _attachmentDownloadResetEvent.Close();
        _attachmentDownloadResetEvent = null;
      }

      if (_attachmentDownloadCompletedEvent != null)
      {
        _attachmentDownloadCompletedEvent.Close();
        _attachmentDownloadCompletedEvent = null;
      }

      _attachmentdownloadQueueLock = null;
    }
    #endregion

    #region Private Methods

    /// <summary>
    /// Same steps as CreateCache, but only for the layer ids in createOptions, in the map's
    /// enumeration order, and with the caller's extent as max extent; the initial extent still
    /// comes from the service.
    /// </summary>
    private bool CreateSchema(IDictionary<int, CreateReplicaOption> createOptions, Envelope fullExtent)
    {
      string layersFileName = "Layers";
      string layersStoragePath = string.Empty;
      int[] layers = null;
      try
      {
        _lastNativeErrorCode = int.MinValue;

        //Ensure we have the directory
        if (!Directory.Exists(MobileCache.StoragePath))
          Directory.CreateDirectory(MobileCache.StoragePath);

        layersStoragePath = Path.Combine(MobileCache.StoragePath, layersFileName) + "_{0}.json";
        layers = new int[createOptions.Count];
        //download the schema for each layer
        int ctr = 0;
        foreach (KeyValuePair<int, CreateReplicaOption> co in createOptions)
        {
          layers[ctr] = co.Key;
          DownloadLayerSchema(Url.TrimEnd(new char[] { '/' }) + "/" + co.Key.ToString(), string.Format(layersStoragePath, co.Key.ToString()));

          ctr++;
        }

        //create the cache schema
        NativeMethods.MobileCache_CreateSchema(string.Format(@"{0}\", MobileCache.StoragePath.TrimEnd(new char[] { '\\' })),//Mobile File Geodatabase storage path
                                               _capabilities.Value.InitialExtent == null ? _capabilities.Value.FullExtent : _capabilities.Value.InitialExtent, //extent
                                               fullExtent, //max extent
                                               layersFileName,//relative json file for layers
                                               _capabilities.Value.SpatialReference, //coordinate system
                                               _capabilities.Value.Unit.FactoryCode, //unit system
                                               layers, //layer ids to create
                                               layers.Length, //number of layer to create
                                               null,
                                               OnUTCtoDateTimeCallback, //convert utc to date time
                                               OnBitmapDecoderCallBack,//for createing picture marker symbols
                                               OnImportProgressChanged); //progress callback to lookout for errors

        if (_lastNativeErrorCode != int.MinValue)
          throw new InvalidOperationException(GetErrorString(_lastNativeErrorCode));
      }
      finally
      {
        _lastNativeErrorCode = int.MinValue;

        //cleanup the schema files
        if (layers != null)
        {
          foreach (int layerId in layers)
          {
            string layerFile = string.Format(layersStoragePath, layerId.ToString());
            if (File.Exists(layerFile))
              File.Delete(layerFile);
          }
        }
      }

      return true;
    }

    /// <summary>
    /// Copies the stream to the file in 4096-byte blocks and disposes the source stream;
    /// FileMode.Create replaces an existing file. On cancel the loop stops and the file keeps only
    /// the bytes written so far.
    /// </summary>
    private void WriteToFile(string filePath, Stream reader)
    {
      byte[] buffer = new byte[4096];
      int bytesRead;

      using (Stream saveStream = reader)
        using (FileStream saveFileStream = new FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.Write))
          while ((bytesRead = reader.Read(buffer, 0, buffer.Length)) > 0)
          {
            if (IsCancelled)
              break;

            saveFileStream.Write(buffer, 0, bytesRead);
          }
    }

    /// <summary>
    /// Runs the native JSON import on the file and, when attachments are wanted, a background
    /// worker that downloads files as the import reports them. The file is deleted and IsBusy
    /// cleared in the finally block whatever happens.
    /// </summary>
    private bool ImportData(string importFile, bool includeAttachments, List<int> downloadedLayers)
    {
      bool result = false;
      try
      {
        _lastNativeErrorCode = int.MinValue;
        // Reset per import, because a previous import or Dispose leaves it true.
        _exitDownloadThread = false;

        // Both events start unsignaled; the worker blocks on the reset event until the first
        // attachment is queued or the import ends.
        _attachmentDownloadCompletedEvent = new ManualResetEvent(false);
        _attachmentDownloadResetEvent = new ManualResetEvent(false);

        // The worker starts before the import so files can download while the native code is still
        // reading the JSON.
        if (includeAttachments)
          ThreadPool.QueueUserWorkItem(delegate { DownloadAttachments(); });

        // A null list becomes empty so the native call always gets an array and a count, 0 meaning
        // no download-only layers.
        downloadedLayers = downloadedLayers == null ? new List<int>() : downloadedLayers;
        // The callbacks passed here receive base64 attribute data, UTC dates, each attachment,
        // replica metadata updates and progress or error reports from the native import.
        result = NativeMethods.MobileCache_ImportFromJson(MobileCache.NativeHandle,//handle to the cache
                                            importFile,//path to the json file
                                            downloadedLayers.ToArray(), //which data we downloaded
                                            downloadedLayers.Count, // how many are downloaded
                                            OnFromBase64DecoderCallBack, //converts base64 values
                                            OnUTCtoDateTimeCallback, //converts UTC values
                                            OnAttachmentAddedCallback, //invoked for each attachment when its brought in
                                            _replicaInfo.OnReplicaInfoChanged, //for replica information updates (it's invoked)
                                            OnImportProgressChanged); //invoked anytime something goes wrong

        if (result)
        {
          // Listeners are told the whole cache extent changed, since the import may touch any
          // feature.
          MobileCache.OnDataChanged(this, new DataChangedEventArgs(MobileCache.FullExtent));

          if (includeAttachments)
          {
            // The exit flag is set, then the event signaled, so the worker drains what is queued
            // and signals completion, which this thread waits for before fetching attachments that
            // still lack files.
            lock (_attachmentdownloadQueueLock)
            {
              _exitDownloadThread = true;
            }

            _attachmentDownloadResetEvent.Set();
            _attachmentDownloadCompletedEvent.WaitOne();

            //go download any not active ones
            DownloadMissingAttachments();
          }
        }

        // Checked even when the import returned true, so an error report still becomes an
        // exception with the mapped message.
        if (_lastNativeErrorCode != int.MinValue)
          throw new InvalidOperationException(GetErrorString(_lastNativeErrorCode));
      }
      finally
      {
        // The finally block repeats the shutdown for failed or throwing imports: exit flag, wake
        // the worker, wait for it when it was started, then close both events.
        _exitDownloadThread = true;
        _lastNativeErrorCode = int.MinValue;
        // IsBusy is cleared here, before the calling operation's own finally; RegisterReplica
        // relies on this to call UnregisterReplica after a failed import.
        IsBusy = false;

        if (_attachmentDownloadResetEvent != null)
        {
          _attachmentDownloadResetEvent.Set();
          // A running worker is waited for so the events are not closed while it still uses them.
          if (includeAttachments && _attachmentDownloadCompletedEvent != null)
            _attachmentDownloadCompletedEvent.WaitOne();
          _attachmentDownloadResetEvent.Close();
          _attachmentDownloadResetEvent = null;
        }

        if (_attachmentDownloadCompletedEvent != null)
        {
          _attachmentDownloadCompletedEvent.Close();
          _attachmentDownloadCompletedEvent = null;
        }

        //clean up
        if (File.Exists(importFile))
          File.Delete(importFile);
      }

      return result;
    }

    /// <summary>
    /// Requests the service description with a GET of Url plus f=json and any token, and parses
    /// sync flags, spatial reference, units, extents and layer ids into a new ServiceCapabilities
    /// that is assigned only at the end, so a failure part-way leaves _capabilities empty.
    /// </summary>
    private void GetServerCapabilities()
    {
      if (_capabilities.HasValue)
        return;

      Dictionary<string, object> jsonData;
      int retryCount = 0;
      // If a previous token attempt resulted in token expiration, retry the operation once and then generate a new token.
      while (true)
      {
        using (WebResponse request = CreateWebRequest(Url, null, false, null))
        {
          // No response or a cancel returns with _capabilities still empty, which
          // ValidateCapabilities turns into an error.
          if (request == null)
            return;

          using (Stream wrStream = request.GetResponseStream())
          using (StreamReader readStream = new StreamReader(wrStream))
          {
            JavaScriptSerializer serializer = new JavaScriptSerializer();

            if (IsCancelled)
              return;

            jsonData = serializer.Deserialize<Dictionary<string, object>>(readStream.ReadToEnd());
          }
        }
        // A token error clears _token, and the single retry requests the description again with a
        // fresh token; a second token error propagates.
        try
        {
            TryThrowJsonException(jsonData);
        }
        catch (TokenCredentialException ex)
        {
            // Retry the operation one time if the first attempt fails because of an expired token.
            if (retryCount == 0)
            {
                retryCount++;
                continue;
            }
            throw ex;
        }
        break;
      }
      ServiceCapabilities capabilities = new ServiceCapabilities();

      // Missing sync flags stay false; a service without supportsPerLayerSync is later rejected by
      // ValidateCapabilities.
      if (jsonData.ContainsKey("syncCapabilities"))
      {
        Dictionary<string, object> syncCapabilities = jsonData["syncCapabilities"] as Dictionary<string, object>;

        if (syncCapabilities.ContainsKey("supportsASync"))
          capabilities.SupportsAsync = Convert.ToBoolean(syncCapabilities["supportsASync"]);

        if (syncCapabilities.ContainsKey("supportsRegisteringExistingData"))
          capabilities.SupportsRegisteringExistingCache = Convert.ToBoolean(syncCapabilities["supportsRegisteringExistingData"]);

        if (syncCapabilities.ContainsKey("supportsSyncDirectionControl"))
          capabilities.SupportsSyncDirection = Convert.ToBoolean(syncCapabilities["supportsSyncDirectionControl"]);

        if (syncCapabilities.ContainsKey("supportsPerLayerSync"))
          capabilities.SupportsLayerSync = Convert.ToBoolean(syncCapabilities["supportsPerLayerSync"]);
      }

      if (jsonData.ContainsKey("spatialReference"))
      {
        Dictionary<string, object> spatialRef = jsonData["spatialReference"] as Dictionary<string, object>;
        // A wkid becomes a coordinate system string when SpatialReference.Create accepts it; a wkt
        // entry, when present, replaces that result.
        if (spatialRef.ContainsKey("wkid"))
        {
          try
          {
            using (SpatialReference sr = SpatialReference.Create(Convert.ToInt32(spatialRef["wkid"])))
              capabilities.SpatialReference = sr.CoordinateSystemString;
          }
          catch { } // Fall through to see if "wkt" key exists.
        }

        if (spatialRef.ContainsKey("wkt"))
          capabilities.SpatialReference = spatialRef["wkt"].ToString();
      }

      // Unknown unit names map to null, which ValidateCapabilities rejects.
      if (jsonData.ContainsKey("units"))
        capabilities.Unit = GetUnitSystem(jsonData["units"].ToString());

      // InitialExtent may stay null; schema creation then falls back to FullExtent.
      if (jsonData.ContainsKey("initialExtent"))
        capabilities.InitialExtent = GetEnvelope(jsonData["initialExtent"] as Dictionary<string, object>);

      if (jsonData.ContainsKey("fullExtent"))
        capabilities.FullExtent = GetEnvelope(jsonData["fullExtent"] as Dictionary<string, object>);

      // Only layer ids are kept, in server order: layers [{id:0},{id:3}] give [0,3].
      if (jsonData.ContainsKey("layers"))
      {
        ArrayList layers = jsonData["layers"] as ArrayList;

        if (layers != null)
        {
          capabilities.Layers = new int[layers.Count];

          for (int i = 0; i < layers.Count; i++)
          {
            Dictionary<string, object> layer = layers[i] as Dictionary<string, object>;
            capabilities.Layers[i] = Convert.ToInt32(layer["id"]);
          }
        }
      }

      _capabilities = capabilities;
    }

    /// <summary>
    /// Runs at the start of each server operation; fetches capabilities once and throws an
    /// InvalidOperationException naming the first missing requirement, in the order checked below.
    /// </summary>
    private void ValidateCapabilities()
    {
      if (!_capabilities.HasValue)
        GetServerCapabilities();

      if (!_capabilities.HasValue)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_CapabiltiesError);

      if (!_capabilities.Value.SupportsLayerSync)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_SyncLayerNotSupported);

      if (string.IsNullOrEmpty( _capabilities.Value.SpatialReference))
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.InvalidOperationException_InvalidCoordinateSystem);

      if (_capabilities.Value.Unit == null)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.InvalidOperationException_InvalidUnit);

      if (_capabilities.Value.FullExtent == null)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_InvalidFullExtent);

      if (_capabilities.Value.Layers == null || _capabilities.Value.Layers.Length < 1)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_NoLayers);
    }

    /// <summary>
    /// Fetches one layer's JSON description with a GET to Url/&lt;layerId&gt;; a null response
    /// writes nothing, so the native schema call then finds no file for that layer.
    /// </summary>
    private void DownloadLayerSchema(string url, string tempFilePath)
    {
      using (WebResponse resp = CreateWebRequest(url, null, false, null))
      {
        if (resp == null)
          return;

        WriteToFile(tempFilePath, resp.GetResponseStream());
      }
    }

    /// <summary>
    /// Turns a server error reply into an exception: codes 499, 498 and 403 clear the cached token
    /// and raise TokenCredentialException, which the callers' loops catch to retry once; other
    /// codes raise InvalidOperationException with the server message. A reply without an error
    /// object, or an error object without a code, returns normally.
    /// </summary>
    private void TryThrowJsonException(Dictionary<string, object> jsonData)
    {
      if (jsonData == null)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_InvalidResponse);

      if (jsonData.ContainsKey("error"))
      {
        jsonData = jsonData["error"] as Dictionary<string, object>;
        if (jsonData.ContainsKey("code"))
        {
          int errorCode = Convert.ToInt32(jsonData["code"]);
          if (errorCode == 499 || errorCode == 498 || errorCode == 403)
          {
            _token = null;
            throw new TokenCredentialException(jsonData["message"].ToString(), errorCode);
          }
          else
            throw new InvalidOperationException(jsonData["message"].ToString());
        }
      }
    }

    /// <summary>
    /// Backed by _cancel through Interlocked so the worker thread sees a Cancel issued from the
    /// calling thread.
    /// </summary>
    private bool IsCancelled
    {
      get
      {
        // Exchanging 1 for 1 never changes the value; the call serves only as an atomic read of
        // the current flag.
        return Interlocked.CompareExchange(ref _cancel, 1, 1) == 1;
      }
      set
      {
        // Setting true turns 0 into 1 and leaves an existing 1; setting false always stores 0.
        if (value)
          Interlocked.CompareExchange(ref _cancel, 1, 0);
        else
          Interlocked.Exchange(ref _cancel, 0);
      }
    }

    /// <summary>
    /// Cancellation is cooperative: the flag is polled between steps and stream blocks, while
    /// aborting the request makes a blocked request or read fail with a WebException.
    /// </summary>
    private void Cancel()
    {
      IsCancelled = true;

      if (webRequest != null)
      {
        try
        {
          webRequest.Abort();
        }
        catch{}

        webRequest = null;
      }
    }

    /// <summary>
    /// Maps the service's unit name to a Unit; esriFoot and esriFeet both give Unit.Foot, and any
    /// unlisted name yields null.
    /// </summary>
    private Unit GetUnitSystem(string jsonUnitName)
    {
      switch (jsonUnitName)
      {
        case "esriCentimeters":
          return Unit.Centimeter;
        case "esriMeters":
          return Unit.Meter;
        case "esriDegree":
          return Unit.Degree;
        case "esriDecimalDegrees":
          // Decimal degrees use a Unit built from a factory code rather than a predefined member.
          return new Unit(109005);
        case "esriFoot":
          return Unit.Foot;
        case "esriKilometers":
          return Unit.Kilometer;
        case "esriFeet":
          return Unit.Foot;
        case "esriInches":
          return Unit.Inch;
        case "esriMiles":
          return Unit.Mile;
        case "esriYards":
          return Unit.Yard;
        case "esriNauticalMiles":
          return Unit.NauticalMile;
        case "esriMillimeters":
          return Unit.Millimeter;
        case "esriUnknownUnits":
          return Unit.Unknown;
        default:
          return null;
      }
    }

    /// <summary>
    /// Absent keys leave that coordinate at the Envelope default; null input returns null so
    /// ValidateCapabilities can detect a missing full extent.
    /// </summary>
    private Envelope GetEnvelope(IDictionary<string, object> value)
    {
      if (value == null)
        return null;

      Envelope env = new Envelope();
      if (value.ContainsKey("xmin"))
        env.XMin = Convert.ToDouble(value["xmin"].ToString());
      if (value.ContainsKey("ymin"))
        env.YMin = Convert.ToDouble(value["ymin"].ToString());

      if (value.ContainsKey("xmax"))
        env.XMax = Convert.ToDouble(value["xmax"].ToString());
      if (value.ContainsKey("ymax"))
        env.YMax = Convert.ToDouble(value["ymax"].ToString());

      return env;
    }

    /// <summary>
    /// Runs on the captured context; state must be the three-element array built by the Async
    /// methods: handler, result, error.
    /// </summary>
    private void UpdateOnCallingThread<T>(object state)
    {
      object[] args = state as object[];
      RaiseAsyncCompleted<T>(args[0] as EventHandler<AsyncRequestCompletedEventArgs<T>>, (T)args[1], args[2] as Exception);
    }

    /// <summary>
    /// Raise the supplied async request completed event.
    /// </summary>
    private void RaiseAsyncCompleted<T>(EventHandler<AsyncRequestCompletedEventArgs<T>> handler, object value, Exception ex)
    {
      // The cancelled flag is read at raise time, so a Cancel issued after the work finished still
      // marks the event args as cancelled.
      if (handler != null)
        handler(this, new AsyncRequestCompletedEventArgs<T>((T)value, ex, IsCancelled, null));
    }

    /// <summary>
    /// Check to see if any tasks are running, if so throw an exception.
    /// </summary>
    private void ThrowIfBusy()
    {
      // Results are cleared before the busy check, so even a rejected call empties
      // _lastSyncResult.
      _lastSyncResult.Clear();

      if (IsBusy)
        throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_InProgress);
    }

    /// <summary>
    /// Builds the query as f=json, then token when one is cached, then each parameter as key=value
    /// in insertion order, e.g. f=json&amp;token=T&amp;replicaID=R. POST sends it as a form body,
    /// GET appends it after '?'. The request is kept in webRequest for Cancel, and null is returned
    /// only when a cancel interrupts streaming the file.
    /// </summary>
    private WebResponse CreateWebRequest(string url, NameValueCollection queryParams, bool isPost, string filePath)
    {
      // Runs before every request, but only contacts the server when no token is cached.
      GenerateToken();
      StringBuilder query = new StringBuilder();
      query.Append("f=json");

      if (!string.IsNullOrEmpty(_token))
        query.Append(string.Format("&token={0}", _token));

      if (queryParams != null)
      {
        foreach (string key in queryParams.Keys)
          query.Append(string.Format("&{0}={1}", key, queryParams[key]));
      }

      if (isPost)
      {
        webRequest = (HttpWebRequest)WebRequest.Create(url);
        webRequest.KeepAlive = true;
        webRequest.Method = "POST";
        System.Net.ServicePointManager.Expect100Continue = false;
        webRequest.Referer = REFERER;
        webRequest.UserAgent = USER_AGENT;
        webRequest.Credentials = Credentials;
        webRequest.ContentType = "application/x-www-form-urlencoded";

        // The query text is escaped with EscapeUriString and encoded as UTF-8; that byte count is
        // the whole ContentLength when no file follows.
        byte[] queryBytes = System.Text.Encoding.UTF8.GetBytes(Uri.EscapeUriString(query.ToString()));

        if (string.IsNullOrEmpty(filePath))
        {
          webRequest.ContentLength = queryBytes.Length;
          using (Stream stream = webRequest.GetRequestStream())
            stream.Write(queryBytes, 0, queryBytes.Length);
        }
        else
        { 
          //no need to buffer using chunking and it will cause unnecessary memory to be used by the device
          webRequest.AllowWriteStreamBuffering = false;
          webRequest.SendChunked = true;

          FileInfo fInfo = new FileInfo(filePath);
          //prefix the query bytes with the file size so the post doesn't needlessly reset and take twice as long
          webRequest.ContentLength = fInfo.Length + queryBytes.Length;

          using (Stream writer = webRequest.GetRequestStream())
          {
            // The query goes first and the file bytes follow directly, so they continue the value
            // of the last query parameter.
            writer.Write(queryBytes, 0, queryBytes.Length);
            writer.Flush();

            using (FileStream digsStream = new FileStream(fInfo.FullName, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
              byte[] buffer = new byte[4096];
              int bytesRead;

                while ((bytesRead = digsStream.Read(buffer, 0, buffer.Length)) > 0)
                {
                // A cancel mid-upload returns null without reading a response; callers treat that
                // as no response.
                if (IsCancelled)
                  return null;

                writer.Write(buffer, 0, bytesRead);
                writer.Flush();
              }
            }
          }
        }
      }
      else
      {
        // GET requests carry the query in the URL, e.g. Url?f=json&token=T.
        string fullUri = string.Format("{0}?{1}", url, query);
        webRequest = (HttpWebRequest)WebRequest.Create(fullUri);
        webRequest.Credentials = Credentials;
        webRequest.KeepAlive = true;
        webRequest.Method = "GET";
      }

      // GetResponse throws WebException on HTTP errors and after Abort, so callers see those as
      // exceptions rather than null.
      return webRequest.GetResponse();
    }

    /// <summary>
    /// Maps native import error codes to resource messages; codes outside the listed ones get the
    /// unknown-error message.
    /// </summary>
    private string GetErrorString(int code)
    {
      switch (code)
      {
        case 1000:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_1000;
        case 1001:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_1001;
        case 1002:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_1002;
        case 1003:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_1003;
        case 1004:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_1004;
        case 1005:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_1005;
        case 1006:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_1006;
        case 2001:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2001;
        case 2002:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2002;
        case 2003:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2003;
        case 2004:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2004;
        case 2005:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2005;
        case 2006:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2006;
        case 2007:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2007;
        case 2008:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2008;
        case 2009:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2009;
        case 2010:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2010;
        case 2011:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2011;
        case 2012:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2012;
        case 2013:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2013;
        case 2014:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2014;
        case 2015:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2015;
        case 2016:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2016;
        case 2017:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2017;
        case 2018:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_2018;
        default:
          return ESRI.ArcGIS.Mobile.Properties.Resources.FeatureServiceReplicaManager_UnknowError;
      }
    }
    #endregion

    #region Native Callbacks
    /// <summary>
    /// Decodes a base64 attribute value from the import and hands the bytes to native code, which
    /// updates attributeKey through the ref parameter.
    /// </summary>
    void OnFromBase64DecoderCallBack(IntPtr featureSourceSyncHanlde, string base64Data, ref long attributeKey)
    {
      byte[] data = Convert.FromBase64String(base64Data);
      NativeMethods.MobileCache_SetAttributeData(featureSourceSyncHanlde, data, data.Length, ref attributeKey);
    }

    /// <summary>
    /// Converts epoch milliseconds from the JSON into an OLE Automation date; values below 1 leave
    /// convertedValue untouched. For example 86400000 is 1970-01-02 UTC, which ToOADate gives as
    /// 25570.
    /// </summary>
    void OnUTCtoDateTimeCallback(long utcValue, ref double convertedValue)
    {
      if (utcValue < 1)
        return;

      DateTime oaDateTime = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
      DateTime convertedDate = oaDateTime.AddMilliseconds(utcValue);

      convertedValue = convertedDate.ToOADate();
    }

    /// <summary>
    /// Queues an attachment reported by the import only when its layer name, upper-cased, is in
    /// _downloadAttachments, then wakes the worker; the feature source id is looked up by name in
    /// the cache.
    /// </summary>
    void OnAttachmentAddedCallback(string attachmentUrl, string attachmentglobalId, int attachmentId, string fsName, int featureId, string name)
    {
      string key = fsName.ToUpper();
      if (_downloadAttachments == null || !_downloadAttachments.ContainsKey(key))
        return;

      AttachmentData adata = new AttachmentData {  Url = attachmentUrl,
                                                   FeatureId = featureId,
                                                   FeatureSourceName = fsName, 
                                                   Name = name, 
                                                   GlobalId = attachmentglobalId,
                                                   Id = attachmentId,
                                                   FeatureSourceId = MobileCache.FeatureSources[fsName].Id };
      lock (_attachmentdownloadQueueLock)
      {
        _attachmentsToDownload.Enqueue(adata);
      }
      // Signaled outside the lock; the worker re-checks the queue under the lock after waking, so
      // the item is found either way.
      _attachmentDownloadResetEvent.Set();
    }

    /// <summary>
    /// Decodes a base64 image from the schema, locks its pixels as 24-bit RGB and passes buffer,
    /// size, stride and a fixed transparency colour to native code for a picture marker symbol;
    /// UnlockBits runs even if the native call throws.
    /// </summary>
    void OnBitmapDecoderCallBack(IntPtr paintopSchemaHanlde, string base64Data)
    { 
      byte[] dataBytes = Convert.FromBase64String(base64Data);
      using (Bitmap bitmap = new Bitmap(new MemoryStream(dataBytes)))
      {
        Rectangle lockBounds = new Rectangle(0, 0, bitmap.Width, bitmap.Height);
        BitmapData bmpData = bitmap.LockBits(lockBounds, ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
        try
        {
          int transColor = unchecked((int)0xFF000102);
          NativeMethods.MobileCache_SetImageMarkerBitmap(paintopSchemaHanlde, bmpData.Scan0, bitmap.Size, bmpData.Stride, transColor);
        }
        finally
        {
          bitmap.UnlockBits(bmpData);
        }
      }
    }

    /// <summary>
    /// An error-type report only stores its code for the caller to throw. Other reports go to a
    /// results entry per feature source id, created on first report: a non-zero error code adds an
    /// upload or download error, anything else is filed by operation, direction and whether it
    /// concerns an attachment; updates are not split by attachment.
    /// </summary>
    void OnImportProgressChanged(int featureSourceId, int featureId, int operationType, int syncDirection, int errorCode, string error, bool isAttachment)
    {
      if (operationType == (int)esriOperationType.esriOperationTypeError)
      {
        _lastNativeErrorCode = errorCode;
        return;
      }

      FeatureServiceReplicaResults lastSyncResult;
      if (!_lastSyncResult.ContainsKey(featureSourceId))
      {
          lastSyncResult = FeatureServiceReplicaResults.Create();
        _lastSyncResult.Add(featureSourceId, lastSyncResult);
      }
      else
      {
        lastSyncResult = _lastSyncResult[featureSourceId];
      }

      if (errorCode != (int)esriImportError.esriImportErrorNone) //report error codes
      {
        if (string.IsNullOrEmpty(error))
        {
          error = GetErrorString(errorCode);
          // Messages for 1005 and 1006 contain a placeholder that is filled with the feature id.
          if ((errorCode == 1005) || (errorCode == 1006))
            error = string.Format(error, featureId);
        }

        // Only uploads count as upload errors; every other direction is filed as a download error.
        if (syncDirection == (int)esriImportSync.esriImportSyncUploaded)
          lastSyncResult.UploadErrors.Add(new ErrorDetail { Code = errorCode, Message = error });
        else
          lastSyncResult.DownloadErrors.Add(new ErrorDetail { Code = errorCode, Message = error });

        return;
      }

      switch (operationType)
      {
        case (int)esriOperationType.esriOperationTypeAdd:
          if (syncDirection == (int)esriImportSync.esriImportSyncUploaded)
          {
            if (!isAttachment)
              lastSyncResult.NewFeaturesUploaded.Add(featureId);
            else
              lastSyncResult.NewAttachmentsUploaded.Add(featureId);
          }
          else
          {
            if (!isAttachment)
              lastSyncResult.NewFeaturesDownloaded.Add(featureId);
            else
              lastSyncResult.NewAttachmentsDownloaded.Add(featureId);
          }
          break;
        case (int)esriOperationType.esriOperationTypeUpdate:
          if (syncDirection == (int)esriImportSync.esriImportSyncUploaded)
            lastSyncResult.ModifiedFeaturesUploaded.Add(featureId);
          else
            lastSyncResult.ModifiedFeaturesDownloaded.Add(featureId);
          break;
        case (int)esriOperationType.esriOperationTypeDelete:
          if (syncDirection == (int)esriImportSync.esriImportSyncUploaded)
          {
            if (!isAttachment)
              lastSyncResult.DeletedFeaturesUploaded.Add(featureId);
            else
              lastSyncResult.DeletedAttachmentsUploaded.Add(featureId);
          }
          else
          {
            if (!isAttachment)
              lastSyncResult.DeletedFeaturesDownloaded.Add(featureId);
            else
              lastSyncResult.DeletedAttachmentsDownloaded.Add(featureId);
          }
          break;
      }
    }
    #endregion

    #region Data Replica Operations

    /// <summary>
    /// Linear search by id; null when no local feature source has it.
    /// </summary>
    private FeatureSource GetFeatureSource(int id)
    {
      foreach (FeatureSource featureSource in MobileCache.FeatureSources)
      {
        if (featureSource.Id == id)
          return featureSource;
      }

      return null;
    }

    /// <summary>
    /// Returns added and deleted attachments as a two-element array, or null when
    /// AttachmentManager.HasAttachments is false.
    /// </summary>
    private object[] GetFeatureAttachmentEdits(FeatureSource featureSource)
    {
      if (featureSource.AttachmentManager.HasAttachments)
      {
        IList<Attachment> addedAttachmnets = featureSource.AttachmentManager.GetAttachments(null, EditState.Added);

        IList<Attachment> deletedAttachments = featureSource.AttachmentManager.GetAttachments(null, EditState.Deleted);

        return new object[] { addedAttachmnets, deletedAttachments };
      }

      return null;
    }

    /// <summary>
    /// Writes pending local edits of the chosen layers to a temp JSON file and returns its path, or
    /// null on cancel. Each exported layer adds an id, a features object with adds, updates and
    /// deleteIds, and an attachments object when requested, all inside one outer object in an
    /// array. Text is percent-encoded because the file becomes the value of the edits form
    /// parameter.
    /// </summary>
    private string ExportChanges(IDictionary<int, SyncOption> featureSources, IList<string> uploadedAttachmentItemIds)
    {
      int index = 0;
      int count = 0;
      string syncPath = Path.Combine(MobileCache.StoragePath, Path.GetFileNameWithoutExtension(Path.GetTempFileName())) + ".json";
      using (JsonWriter writer = new JsonWriter(syncPath))
      {
        writer.EscapeDataString = true;
        writer.WriteStartArray();
        writer.WriteStartElement();

        int exportedCount = 0;
        foreach (KeyValuePair<int, SyncOption> sourceInfo in featureSources)
        {
          FeatureSource fsource = GetFeatureSource(sourceInfo.Key);
          // Ids with no local source are skipped without error.
          if (fsource == null)
            continue;

          object[] attachmentEdits = GetFeatureAttachmentEdits(fsource);

          bool hasEdits = fsource.HasEdits;
          IList<Attachment> addedAttachments = null;
          IList<Attachment> deletedAttachments = null;
          if (attachmentEdits != null)
          {
            addedAttachments = attachmentEdits[0] as IList<Attachment>;
            deletedAttachments = attachmentEdits[1] as IList<Attachment>;
            // Attachment adds or deletes alone make a layer count as edited, so it is exported
            // even without feature edits.
            hasEdits = hasEdits || addedAttachments.Count > 0 || deletedAttachments.Count > 0;
          }

          if (fsource == null || !hasEdits)
              continue;

          // Download-only layers are left out of the file.
          if (sourceInfo.Value.SyncDirection != SyncDirection.DownloadOnly)
          {
            // A separator goes before every exported layer except the first.
            if (exportedCount > 0)
              writer.WriteSeperator();

            exportedCount++;

            writer.WriteElementValue<int>("id", fsource.Id);
            writer.WriteSeperator();
            writer.WriteStartElement("features");

            using (FeatureDataReader reader = fsource.GetDataReader(new QueryFilter(), EditState.Added))
            {
              index = 0;
              count = 0;
              writer.WriteStartArray("adds");
              writer.Flush();

              while (reader.Read())
              {
                if (IsCancelled)
                  return null;

                // The writer is flushed every fifth row here and in updates, every tenth row for
                // deletes, to bound the buffered output.
                if (index % 5 == 0)
                  writer.Flush();

                index++;
                if (count > 0)
                  writer.WriteSeperator();

                count++;

                writer.WriteStartElement();
                //geometry
                ExportGeometry(writer, reader);
                writer.WriteSeperator();

                //attributes
                ExportAttributes(writer, reader, fsource.Columns.ToArray());

                writer.WriteEndElement();
              }

              writer.WriteEndArray();
            }//read

            using (FeatureDataReader reader = fsource.GetDataReader(new QueryFilter(), EditState.Modified))
            {
              writer.WriteSeperator();

              index = 0;
              count = 0;
              writer.WriteStartArray("updates");

              while (reader.Read())
              {
                if (IsCancelled)
                  return null;

                if (index % 5 == 0)
                  writer.Flush();

                index++;
                if (count > 0)
                  writer.WriteSeperator();

                count++;

                writer.WriteStartElement();
                //geometry
                ExportGeometry(writer, reader);
                writer.WriteSeperator();

                //attributes
                ExportAttributes(writer, reader, fsource.Columns.ToArray());

                writer.WriteEndElement();
              }

              writer.WriteEndArray();
            }//read

            using (FeatureDataReader reader = fsource.GetDataReader(new QueryFilter(), EditState.Deleted))
            {
              writer.WriteSeperator();

              index = 0;
              count = 0;
              writer.WriteStartArray("deleteIds");

              while (reader.Read())
              {
                if (IsCancelled)
                  return null;

                if (index % 10 == 0)
                  writer.Flush();

                index++;
                if (count > 0)
                  writer.WriteSeperator();

                count++;

                // Deleted features are sent by GlobalId, not by local object id.
                writer.WriteValue(Convert.ToString(reader[reader.GlobalIdColumnIndex]));
              }
              writer.WriteEndArray();
            }

            writer.WriteEndElement();
            writer.Flush();

            // Attachment edits are written only when the layer's option asks for attachments.
            if (featureSources.ContainsKey(fsource.Id))
            {
              if (!featureSources[fsource.Id].IncludeAttachments)
                continue;
            }

            if (attachmentEdits != null)
              ExportAttachments(writer, fsource, addedAttachments, deletedAttachments, uploadedAttachmentItemIds);
          }
        }

        writer.WriteEndElement();
        writer.WriteEndArray();
        writer.Flush();
      }

      return syncPath;
    }

    /// <summary>
    /// Uploads each added attachment file first and writes an entry only when the upload returned
    /// an item id; a missing id records an upload error for that attachment and skips it, while
    /// attachments whose files are absent are skipped without an error. Deletes are listed by
    /// GlobalId.
    /// </summary>
    private void ExportAttachments(JsonWriter writer, FeatureSource fsource, IList<Attachment> addedAttachments, IList<Attachment> deletedAttachments, IList<string> uploadedAttachmentItemIds)
    {
      writer.WriteSeperator();
      writer.WriteStartElement("attachments");
      if (addedAttachments.Count > 0)
      {
        writer.WriteStartArray("adds");
          int written = 0;
          for (int i = 0; i < addedAttachments.Count; i++)
          {
              Attachment att = addedAttachments[i];
              if (att.FileExist)
              {
                  string uploadId = null;
                  string ex = "Unable to upload attachment";
                  try
                  {
                      uploadId = UploadAttachment(att);
                  }
                  catch (Exception e)
                  {
                      ex = e.Message;
                  }

                  if (string.IsNullOrEmpty(uploadId))
                  {
                      OnImportProgressChanged(fsource.Id, att.Id, (int)esriOperationType.esriOperationTypeAdd, (int)esriImportSync.esriImportSyncUploaded, (int)esriImportError.esriImportError_Attachment_UploadError, ex, true);
                      continue;
                  }

                  if (written > 0)
                      writer.WriteSeperator();
                  written++;
                  writer.WriteStartElement();
                  writer.WriteElementString("attachmentId", Convert.ToString(att.Id));
                  writer.WriteSeperator();
                  writer.WriteElementString("globalId", Convert.ToString(att.GlobalId));
                  writer.WriteSeperator();
                  // parentGlobalId is read from the attachment's feature, and a separator follows
                  // it so the name can come next.
                  using (FeatureDataReader reader = fsource.GetDataReader(new QueryFilter(new List<int>() { att.FeatureId }), new string[] { fsource.GlobalIdColumnName }))
                  {
                      while (reader.Read())
                      {
                          writer.WriteElementString("parentGlobalId", Convert.ToString(reader[reader.GlobalIdColumnIndex]));
                          writer.WriteSeperator();
                      }
                  }
                  writer.WriteElementString("name", att.Name);
                  writer.WriteSeperator();
                  writer.WriteElementString("uploadId", uploadId);
                  uploadedAttachmentItemIds.Add(uploadId);
                  writer.WriteEndElement();
              }
          }
          writer.WriteEndArray();
      }

      if (deletedAttachments.Count > 0)
      {
          // The adds array is opened whenever added attachments exist, even if every upload fails,
          // so a separator is needed whenever that list was non-empty.
          if (addedAttachments.Count > 0)
              writer.WriteSeperator();
        writer.WriteStartArray("deleteIds");
        for (int i = 0; i < deletedAttachments.Count; i++)
        {
          if (i > 0)
            writer.WriteSeperator();

            Attachment att = deletedAttachments[i];
            writer.WriteValue(Convert.ToString(att.GlobalId));
        }
        writer.WriteEndArray();
      }

      writer.WriteEndElement();
    }

    /// <summary>
    /// Writes the feature geometry in the service JSON shape: x and y for points, points for
    /// multipoints, xmin to ymax for envelopes, rings for polygons and paths for polylines; other
    /// geometry types give an empty geometry object.
    /// </summary>
    private void ExportGeometry(JsonWriter writer, FeatureDataReader reader)
    {
      writer.WriteStartElement("geometry");

      IGeometry geometry = reader.GetValue(reader.GeometryColumnIndex) as IGeometry;
      switch (geometry.GeometryType)
      {
          case GeometryType.Point:
              ESRI.ArcGIS.Mobile.Geometries.Point point = geometry as ESRI.ArcGIS.Mobile.Geometries.Point;
              // Only the first two values of the XY array are written, e.g. [5.5, 7.25] gives
              // "x":5.5,"y":7.25.
              double[] xyArray = point.GetXYArray();
              writer.WriteElementValue<double>("x", xyArray[0]);
              writer.WriteSeperator();
              writer.WriteElementValue<double>("y", xyArray[1]);
        break;
          case GeometryType.Multipoint:
              Multipoint mPoint = geometry as Multipoint;
        //{"points":[[10.25, 99.5],[99.99, 1.11]]}
        writer.WriteStartArray("points");
        // Multipoint parts are flattened into one points array, with separators between parts and
        // between coordinates.
        for (int i = 0; i < mPoint.Parts.Count; i++)
        {
          if (i > 0)
            writer.WriteSeperator();

          CoordinateCollection coordinates = mPoint.Parts[i];
          for (int c = 0; c < coordinates.Count; c++)
          {
            if (c > 0)
              writer.WriteSeperator();

            Coordinate coord = coordinates[c];
            writer.WriteStartArray();
            writer.WriteElementValue<double>(null, coord.X);
            writer.WriteSeperator();
            writer.WriteElementValue<double>(null, coord.Y);
            writer.WriteEndArray();
          }
        }
        writer.WriteEndArray();
        break;
          case GeometryType.Envelope:
              Envelope env = geometry as Envelope;
              writer.WriteElementValue<double>("xmin", env.XMin);
              writer.WriteSeperator();
              writer.WriteElementValue<double>("ymin", env.YMin);
              writer.WriteSeperator();
              writer.WriteElementValue<double>("xmax", env.XMax);
              writer.WriteSeperator();
              writer.WriteElementValue<double>("ymax", env.YMax);
        break;
          case GeometryType.Polygon:
              Polygon polygon = geometry as Polygon;
        //{"rings":[[[0,0],[10,10],[13,14]],[[19,11],[12,11],[14,12]]]}
        writer.WriteStartArray("rings");
        // Each part becomes its own ring array, so two parts give [[...],[...]], and each
        // coordinate is written as [x,y].
        for (int i = 0; i < polygon.Parts.Count; i++)
        {
          if (i > 0)
            writer.WriteSeperator();

          CoordinateCollection coordinates = polygon.Parts[i];
          writer.WriteStartArray();

          for (int c = 0; c < coordinates.Count; c++)
          {
            if (c > 0)
              writer.WriteSeperator();

            Coordinate coord = coordinates[c];
            writer.WriteStartArray();
            writer.WriteElementValue<double>(null, coord.X);
            writer.WriteSeperator();
            writer.WriteElementValue<double>(null, coord.Y);
            writer.WriteEndArray();
          }
          writer.WriteEndArray();
          writer.Flush();

        }
        writer.WriteEndArray();
        break;
          case GeometryType.Polyline:
              Polyline polyline = geometry as Polyline;
        //{"paths":[[[0,0],[10,10],[13,14]],[[19,11],[12,11],[14,12]]]}
        writer.WriteStartArray("paths");
        for (int i = 0; i < polyline.Parts.Count; i++)
        {
          if (i > 0)
            writer.WriteSeperator();

          CoordinateCollection coordinates = polyline.Parts[i];
          writer.WriteStartArray();

          for (int c = 0; c < coordinates.Count; c++)
          {
            if (c > 0)
              writer.WriteSeperator();

            Coordinate coord = coordinates[c];
            writer.WriteStartArray();
            writer.WriteElementValue<double>(null, coord.X);
            writer.WriteSeperator();
            writer.WriteElementValue<double>(null, coord.Y);
            writer.WriteEndArray();
          }
          writer.WriteEndArray();
          writer.Flush();

        }
        writer.WriteEndArray();
        break;
      }

      writer.WriteEndElement();
      writer.Flush();
    }

    /// <summary>
    /// Writes each non-null column except shape as name:value, choosing the writer overload by
    /// column type; dates become epoch milliseconds and bitmaps base64 JPEG bytes.
    /// </summary>
    private void ExportAttributes(JsonWriter writer, FeatureDataReader reader, SourceDataColumn[] columns)
    {
      writer.WriteStartElement("attributes");

      int index = 0;
      //write out the attributes
      int count = 0;
      foreach (SourceDataColumn col in columns)
      {
        if (IsCancelled)
          return;

        // The shape column is matched case-insensitively and left out, since ExportGeometry writes
        // the geometry.
        if (string.Compare(col.ColumnName, "shape", true) == 0)
          continue;

        object value = reader[col.ColumnName];
        // Null values are omitted entirely rather than written as null.
        if (value == System.DBNull.Value) continue;

        if (count > 0)
          writer.WriteSeperator();

        count++;

        if (index % 5 == 0)
          writer.Flush();

        index++;

        if (col.DataType == typeof(int))
          writer.WriteElementValue<int>(col.ColumnName, (int)value);
        else if (col.DataType == typeof(System.Int16))
          writer.WriteElementValue<System.Int16>(col.ColumnName, (System.Int16)value);
        else if (col.DataType == typeof(System.Single))
          writer.WriteElementValue<System.Single>(col.ColumnName, (System.Single)value);
        else if (col.DataType == typeof(System.Double))
          writer.WriteElementValue<System.Double>(col.ColumnName, (System.Double)value);
        else if (col.DataType == typeof(string) || col.DataType == typeof(System.Guid) || col.DataType == typeof(GlobalId))
          writer.WriteElementString(col.ColumnName, Convert.ToString(value));
        else if (col.DataType == typeof(bool))
          writer.WriteElementValue<bool>(col.ColumnName, (bool)value);
        else if (col.DataType == typeof(DateTime))
          writer.WriteElementValue<DateTime>(col.ColumnName, Convert.ToDateTime(value));
        else if (col.DataType == typeof(Bitmap))
        {
          // Bitmaps are re-encoded as JPEG whatever their stored format.
          Bitmap bmp = value as Bitmap;
          using (MemoryStream mStream = new MemoryStream())
          {
            // Save the bitmap to the memory stream
            bmp.Save(mStream, System.Drawing.Imaging.ImageFormat.Jpeg);
            byte[] data = mStream.ToArray();

            string base64 = Convert.ToBase64String(data);
            writer.WriteElementString(col.ColumnName, base64);
          }
        }
      }

      writer.WriteEndElement();
    }

    /// <summary>
    /// After the import, fetches files for original attachments in the selected layers that still
    /// have none, one at a time on the calling thread, and records each success or failure as an
    /// attachment download.
    /// </summary>
    private void DownloadMissingAttachments()
    {
      if (_downloadAttachments == null)
        return;

      foreach (KeyValuePair<string, bool> donwloadFlag in _downloadAttachments)
      {
        if (donwloadFlag.Value)
        {
          FeatureSource fsource = MobileCache.FeatureSources[donwloadFlag.Key];

          if (!fsource.AttachmentManager.HasAttachments) continue;

          IList<Attachment> attachments = fsource.AttachmentManager.GetAttachments(null, EditState.Original);
          foreach (Attachment att in attachments)
          {
            if (!att.FileExist)
            {
              AttachmentData adata = new AttachmentData();
              adata.Url = string.Format("{0}/{1}/{2}/attachments/{3}", Url.TrimEnd(new char[] { '/' }), fsource.Id, att.FeatureId, att.Id);
              adata.FeatureId = att.FeatureId;
              adata.FeatureSourceName = fsource.Name;
              adata.Name = att.Name;
              adata.GlobalId = att.GlobalId.ToString();
              adata.Id = att.Id;
              adata.FeatureSourceId = fsource.Id;

              try
              {
                // Failures are caught per attachment so the remaining downloads still run.
                DownloadAttachment(adata);
                OnImportProgressChanged(adata.FeatureSourceId, adata.Id, (int)esriOperationType.esriOperationTypeAdd, (int)esriImportSync.esriImportSyncDownloaded, (int)esriImportError.esriImportErrorNone, null, true);
              }
              catch
              {
                OnImportProgressChanged(adata.FeatureSourceId, adata.Id, (int)esriOperationType.esriOperationTypeAdd, (int)esriImportSync.esriImportSyncDownloaded, (int)esriImportError.esriImportError_Attachment_DownloadError, null, true);
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// Worker loop: takes one item under the lock, downloads it and records the result; with an
    /// empty queue it waits on the reset event and leaves, signaling completion, once the exit flag
    /// is set. Nothing resets the event, so after its first signal later waits return at once and
    /// the loop keeps checking the queue.
    /// </summary>
    private void DownloadAttachments()
    {
        while (true)
        {
            AttachmentData? data = null;
            try
            {
            lock (_attachmentdownloadQueueLock)
            {
              if (_attachmentsToDownload.Count > 0)
                data = _attachmentsToDownload.Dequeue();
            }

            if (data == null)
            {
              if (_attachmentDownloadResetEvent != null)
                _attachmentDownloadResetEvent.WaitOne();

              if (_exitDownloadThread)
              {
                _attachmentDownloadCompletedEvent.Set();
                break;
              }

              continue;
            }

            // A failed download is caught and recorded as a download error for that attachment, so
            // the worker keeps going.
            this.DownloadAttachment(data.Value);
            this.OnImportProgressChanged(data.Value.FeatureSourceId, data.Value.Id, (int)esriOperationType.esriOperationTypeAdd, (int)esriImportSync.esriImportSyncDownloaded, (int)esriImportError.esriImportErrorNone, null, true);
            }
            catch
            {
                if (data != null)
                    OnImportProgressChanged(data.Value.FeatureSourceId, data.Value.Id, (int)esriOperationType.esriOperationTypeAdd, (int)esriImportSync.esriImportSyncDownloaded, (int)esriImportError.esriImportError_Attachment_DownloadError, null, true);
            }
        }
    }

    /// <summary>
    /// Fetches one attachment with a GET carrying the cached token as a query parameter and writes
    /// it to the path from GetAttachmentFilePath; a null token still yields token= in the URL.
    /// </summary>
    private void DownloadAttachment(AttachmentData attachmentData)
    {
      string url = string.Format("{0}?token={1}", attachmentData.Url, _token);
      if (Url.ToLower().Contains("https://"))
      {
        Uri uri = new Uri(url);
        url = string.Format("https://{0}{1}", uri.Host, uri.PathAndQuery);
      }

      // Stored in webRequest so Cancel can abort an attachment download too.
      webRequest = (HttpWebRequest)WebRequest.Create(url);
      webRequest.Credentials = Credentials;
      webRequest.KeepAlive = true;
      webRequest.Method = "GET";

      using (WebResponse resp = webRequest.GetResponse())
      {
        if (resp == null)
          throw new InvalidOperationException();

        WriteToFile(GetAttachmentFilePath(attachmentData), resp.GetResponseStream());
      }
    }

    /// <summary>
    /// Posts one attachment file as multipart/form-data to Url/uploads/upload with f and token
    /// fields before the file part, and returns the item id from the reply, or null when the reply
    /// reports no success or lacks an id. A token error retries once with a regenerated token.
    /// </summary>
    private string UploadAttachment(Attachment attachment)
    {
      string uploadUrl = this.Url.TrimEnd(new char[] { '/' }) + "/uploads/upload";

      // The boundary is a new GUID's 32 hex digits with the hyphens removed.
      string boundary = System.Guid.NewGuid().ToString().Replace("-", "");

      string newLine = "\r\n";

      string fileName = System.IO.Path.GetFileName(attachment.FilePath);

      int retryCount = 0;
      // If a previous attempt resulted in token expiration, retry the operation once and then generate a new token.
      while (true)
      {
        GenerateToken();
        HttpWebRequest httpWebRequest = WebRequest.Create(uploadUrl) as System.Net.HttpWebRequest;
        httpWebRequest.Credentials = Credentials;
        httpWebRequest.ContentType = "multipart/form-data; boundary=" + boundary;
        httpWebRequest.Method = "POST";
        System.Net.ServicePointManager.Expect100Continue = false;
        httpWebRequest.Referer = REFERER;
        httpWebRequest.UserAgent = USER_AGENT;

        NameValueCollection queryParams = new NameValueCollection();
        queryParams.Add("f", "json");
        queryParams.Add("token", _token);

        StringBuilder sb = new StringBuilder();
        foreach (string key in queryParams.Keys)
        {
          sb.Append("--" + boundary + newLine);
          // Each field part is --boundary, a Content-Disposition line, a blank line and the value,
          // every line ending in CRLF.
          sb.AppendFormat("Content-Disposition: form-data; name=\"{0}\"{1}{1}{2}{1}", key, newLine, queryParams[key]);
        }

        sb.Append("--" + boundary + newLine);
        sb.AppendFormat("Content-Disposition: form-data; name=\"{0}\"; filename=\"{1}\"{2}", "file", fileName, newLine);
        sb.Append("Content-Type: application/octet-stream" + newLine + newLine);
        byte[] preFileByteArray = System.Text.Encoding.UTF8.GetBytes(sb.ToString());
        byte[] postFileBytesArray = System.Text.Encoding.UTF8.GetBytes(string.Format("{0}--{1}--{2}", newLine, boundary, newLine));

        FileInfo fInfo = new FileInfo(attachment.FilePath);
        // ContentLength is the exact sum of the header part, the file and the closing boundary,
        // and must match the bytes written below.
        httpWebRequest.ContentLength = preFileByteArray.Length + postFileBytesArray.Length + fInfo.Length;
        using (Stream requestStream = httpWebRequest.GetRequestStream())
        {
          requestStream.Write(preFileByteArray, 0, preFileByteArray.Length);
          requestStream.Flush();

          using (FileStream fs = new FileStream(attachment.FilePath, FileMode.Open, FileAccess.Read, FileShare.Read))
          {
            byte[] buffer = new byte[4096];
            int bytesRead;

            while ((bytesRead = fs.Read(buffer, 0, buffer.Length)) > 0)
            {
              requestStream.Write(buffer, 0, bytesRead);
              requestStream.Flush();
            }
          }

          requestStream.Write(postFileBytesArray, 0, postFileBytesArray.Length);
          requestStream.Flush();
        }

        using (WebResponse wResponse = httpWebRequest.GetResponse())
        {
          using (StreamReader readStream = new StreamReader(wResponse.GetResponseStream()))
          {
            JavaScriptSerializer serializer = new JavaScriptSerializer();

            Dictionary<string, object> jsonData = serializer.Deserialize<Dictionary<string, object>>(readStream.ReadToEnd());
            try
            {
                TryThrowJsonException(jsonData);
            }
            catch (TokenCredentialException ex)
            {
                // Retry the operation one time if the first attempt fails because of an expired token.
                if (retryCount == 0)
                {
                    retryCount++;
                    continue;
                }
                throw ex;
            }
            // A reply without a success key, or with success but no item id, falls through to
            // return null.
            if (jsonData.ContainsKey("success"))
            {
              if (!Convert.ToBoolean(jsonData["success"]))
                return null;

              if (jsonData.ContainsKey("item"))
              {
                Dictionary<string, object> itemInfo = jsonData["item"] as Dictionary<string, object>;
                if (itemInfo != null && itemInfo.ContainsKey("itemID"))
                  return Convert.ToString(itemInfo["itemID"]);
              }
            }
          }
        }

        break;
      }

      return null;
    }

    /// <summary>
    /// With a GlobalId column the file is named by GlobalId without braces plus the original
    /// extension, e.g. {AB-12} and photo.jpg give AB-12.jpg; otherwise by the name before its first
    /// dot, the feature id and the attachment id, e.g. photo.jpg, feature 12, attachment 3 give
    /// photo_12_3.jpg.
    /// </summary>
    private string GetAttachmentFilePath(AttachmentData attData)
    {
      FeatureSource fsource = MobileCache.FeatureSources[attData.FeatureSourceName];

      if (fsource.AttachmentManager.GlobalIdColumnIndex > -1)
      {
        string storagePath = fsource.AttachmentManager.AttachmentsStoragePath;
        string globalId = attData.GlobalId.TrimStart(new char[] { '{' });
        return Path.Combine(storagePath, Path.ChangeExtension(globalId.TrimEnd(new char[] { '}' }), Path.GetExtension(attData.Name)));
      }

      return Path.Combine(fsource.AttachmentManager.AttachmentsStoragePath, Path.ChangeExtension(attData.Name.Split('.')[0] + "_" + attData.FeatureId + "_" + attData.Id.ToString(), Path.GetExtension(attData.Name)));
    }

    /// <summary>
    /// Returns the stored server generation for the layer, or -1 when none is stored.
    /// </summary>
    private int GetLayerServerGen(int fSourceId)
    {
      foreach (FeatureSourceReplicaInfo ri in _replicaInfo.FeatureSourceReplicaInfo)
      {
        if (ri.ID == fSourceId)
          return ri.ServerGeneration;
      }

      return -1;
    }
    #endregion

    #region Security
    /// <summary>
    /// Does nothing without TokenCredential or when a token is cached; otherwise builds the server
    /// catalog once from Url cut just after /rest/, and requests a token only when the catalog
    /// reports token security.
    /// </summary>
    private void GenerateToken()
    {
      if (TokenCredential == null || _token != null)
        return;

      try
      {
        if (_serverCatalog == null)
        {
          _serverCatalog = ServerCatalog.Create(Url.Substring(0, Url.IndexOf("/rest/") + 6),
                                                TokenCredential,
                                                Credentials);
        }

        if (_serverCatalog.IsTokenBasedSecurity)
          _token = TokenGenerator.GenerateToken(_serverCatalog.TokenServicesUrl, TokenCredential);
      }
      catch (WebException ex)
      {
        // Any WebException clears the token; only a 403 response is rethrown, as
        // TokenCredentialException, and other web errors let the request go on without a token.
        _token = null;
        if (ex.Response != null && ((HttpWebResponse)ex.Response).StatusCode == HttpStatusCode.Forbidden)
          throw new TokenCredentialException(ex.Message, (int)((HttpWebResponse)ex.Response).StatusCode);
      }
    }
    #endregion

    #region Helper Methods and Classes

    /// <summary>
    /// Server generation stored per layer id in the replica metadata.
    /// </summary>
    private struct FeatureSourceReplicaInfo
    {
      public int ID { get; set; }
      public int ServerGeneration { get; set; }
  
      public string ToJsonString()
      {
        // For example ID 2 and generation 15 give {"id":2,"serverGen":15}.
        return "{" + string.Format("\"id\":{0},\"serverGen\":{1}", ID.ToString(), ServerGeneration.ToString()) + "}";
      }
    }

    /// <summary>
    /// Plain copy of attachment fields used by the worker and DownloadMissingAttachments to build
    /// the download URL and file path.
    /// </summary>
    private struct AttachmentData {
      public string Name {get;set;}
      public int Id { get; set; }
      public string GlobalId { get; set; }
      public string Url { get; set; }
      public string FeatureSourceName { get; set; }
      public int FeatureId { get; set; }
      public int FeatureSourceId { get; set; }
    }

    /// <summary>
    /// Parsed service description, held in a nullable field so HasValue tells whether it was
    /// loaded.
    /// </summary>
    private struct ServiceCapabilities
    {

      public bool SupportsAsync { get; set; }
      public bool SupportsLayerSync { get; set; }
      public bool SupportsRegisteringExistingCache { get; set; }
      public bool SupportsSyncDirection { get; set; }
      public string SpatialReference { get; set; }
      public Envelope InitialExtent { get; set; }
      public Envelope FullExtent { get; set; }
      public Unit Unit { get; set; }
      public int[] Layers { get; set; }
    }

    /// <summary>
    /// Holds the replica identity of one cache and persists it as JSON in the metadata of the
    /// cache's first feature source. Registration is detected by comparing the checksum stored
    /// there with one computed from the device id and the cache storage path, so the stored
    /// checksum has to match this device and path.
    /// </summary>
    class ReplicaMetaData
    {
      private MobileCache _mobileCache;
      private bool _isDirty;
      private string _deviceId;
      /// <summary>
      /// -1 marks that no checksum has been computed for the current cache.
      /// </summary>
      private long _checksum = -1;

      public ReplicaMetaData()
      {
        // The device id is the first part of the checksum input computed when a cache is assigned.
        _deviceId = WindowsApi.GetDeviceID();
      }

      public MobileCache MobileCache { 
        get { return _mobileCache; }
        set
        {
          if (_mobileCache != null)
          {
            SaveReplicaData();
            _mobileCache.Opened -= new EventHandler(OnMobileCacheOpened);
            _checksum = -1;
          }

          _mobileCache = value;

          if (_mobileCache != null)
          {
            _mobileCache.Opened += new EventHandler(OnMobileCacheOpened);
            // A checksum of -1 means none has been computed yet. It is reset to -1 whenever the
            // cache is replaced, so it is computed for each cache.
            if (_checksum < 0)
            {
              // The input is the device id followed by the storage path without trailing
              // backslashes, lower-cased, so paths differing only in case or a trailing backslash
              // give the same checksum.
              string csInput = _deviceId + MobileCache.StoragePath.TrimEnd(new char[] { '\\' });
              _checksum = NativeMethods.ComputeChecksum(csInput.ToLower());
            }
          }
          else
            _checksum = -1;

          // Loads the new cache's stored data, or resets the ids when the cache is closed or null.
          LoadReplicaData();
        }
      }

      /// <summary>
      /// A master replica has a non-empty parent id equal to its own id, compared
      /// case-insensitively; LoadReplicaData copies the replica id into an empty parent id, so data
      /// stored without a parent loads as master.
      /// </summary>
      public bool IsMasterReplica { get { return string.Compare(this.ParentReplicaId, this.ReplicaId, true) == 0 && !string.IsNullOrEmpty(this.ParentReplicaId); } }
      /// <summary>
      /// Registered means the checksum loaded from metadata equals the one computed for this device
      /// and storage path.
      /// </summary>
      public bool IsRegistered { get { return CheckSum == _checksum; } }

      public long CheckSum { get; private set; }
      public string ParentReplicaId { get; private set; }
      public string ReplicaId { get; private set; }
      public string Envelope { get; internal set; }
      public IList<FeatureSourceReplicaInfo> FeatureSourceReplicaInfo { get; private set; }

      /// <summary>
      /// Builds the registerExistingData options: reference id R with generations (0,5) and (1,7)
      /// gives
      /// {"registerExistingData":{"refReplicaId":"R","refLayerServerGens":[{"id":0,"serverGen":5},{"id":1,"serverGen":7}]}};
      /// no generations give an empty string.
      /// </summary>
      public string GetReplicaOptionsJson(string referenceReplicaId)
      {
        string layerServerGens = string.Empty;
        if (this.FeatureSourceReplicaInfo == null || this.FeatureSourceReplicaInfo.Count < 1)
          return layerServerGens;

        foreach (FeatureSourceReplicaInfo ri in FeatureSourceReplicaInfo)
          layerServerGens += ri.ToJsonString() + ",";

        return "{\"registerExistingData\":{\"refReplicaId\":\"" + referenceReplicaId + "\",\"refLayerServerGens\":[" + layerServerGens.TrimEnd(new char[] { ',' }) + "]}}";
      }

      /// <summary>
      /// Reads metadata only from an open cache whose first feature source has a native handle;
      /// otherwise it loads with no data, which sets CheckSum to 0 and ReplicaId to null.
      /// </summary>
      public void LoadReplicaData()
      {
        if (this.MobileCache != null && this.MobileCache.IsOpen && this.MobileCache.FeatureSources.Count > 0 && this.MobileCache.FeatureSources[0].NativeHandle != IntPtr.Zero)
        {
          JavaScriptSerializer serializer = new JavaScriptSerializer();
          byte[] metadata = NativeMethods.LoadFeatureSourceMetaDataData(this.MobileCache.FeatureSources[0].NativeHandle);
          if (metadata != null)
            LoadReplicaData(Encoding.UTF8.GetString(metadata, 0, metadata.Length));
        }
        else
          LoadReplicaData(null);
      }

      /// <summary>
      /// Writes only when something changed since the last load or save and the first feature
      /// source is available; with no parent id, null metadata of length 0 is written, erasing the
      /// stored replica data.
      /// </summary>
      public void SaveReplicaData()
      {
        if (this.MobileCache != null && this.MobileCache.IsOpen && this.MobileCache.FeatureSources.Count > 0 && this.MobileCache.FeatureSources[0].NativeHandle != IntPtr.Zero && _isDirty)
        {
          byte[] metadata = null;
          if (!string.IsNullOrEmpty(this.ParentReplicaId))
          {
            JavaScriptSerializer serializer = new JavaScriptSerializer();
            Dictionary<string, object> jsonReplica = new Dictionary<string, object>();
            jsonReplica.Add("checksum", CheckSum);
            jsonReplica.Add("parentReplicaID", this.ParentReplicaId);
            jsonReplica.Add("replicaID", this.ReplicaId);
            jsonReplica.Add("geometry", this.Envelope);

            List<Dictionary<string, object>> layerServerGens = new List<Dictionary<string, object>>();
            Dictionary<string, object> layerInfo;
            foreach (FeatureSourceReplicaInfo ri in FeatureSourceReplicaInfo)
            {
              layerInfo = new Dictionary<string, object>();
              layerInfo.Add("id", ri.ID);
              layerInfo.Add("serverGen", ri.ServerGeneration);

              layerServerGens.Add(layerInfo);
            }

            jsonReplica.Add("layerServerGens", layerServerGens);
            metadata = Encoding.UTF8.GetBytes(serializer.Serialize(jsonReplica));
          }

          NativeMethods.FeatureSource_SetMetaData(this.MobileCache.FeatureSources[0].NativeHandle, metadata, metadata == null ? 0 : metadata.Length);
          _isDirty = false;
        }
      }

      public void ClearReplicaInfo()
      {
        //verify master replica (do not null out the parent replica id if we're not a master replica id
        if (IsMasterReplica)
          this.ParentReplicaId = null;

        this.ReplicaId = null;
        // With CheckSum at 0 the stored and computed checksums differ whenever the computed one is
        // non-zero, which is what ends the registration.
        this.CheckSum = 0;
        _isDirty = true;
      }

      /// <summary>
      /// Not a field copy: the clone binds to the same cache and reloads the persisted metadata,
      /// and it also subscribes to that cache's Opened event.
      /// </summary>
      public ReplicaMetaData Clone()
      {
        ReplicaMetaData clone = new ReplicaMetaData();
        clone.MobileCache = this.MobileCache;
        return clone;
      }

      /// <summary>
      /// Marks data dirty, then fills fields from the JSON, keeping current values for missing
      /// keys; layer generations merge into the existing list, each id replacing its earlier entry.
      /// Empty input resets only CheckSum and ReplicaId.
      /// </summary>
      private void LoadReplicaData(string replicaData)
      {
        _isDirty = true;
        if (!string.IsNullOrEmpty(replicaData))
        {
          JavaScriptSerializer serializer = new JavaScriptSerializer();
          Dictionary<string, object> jsonReplica = serializer.Deserialize<Dictionary<string, object>>(replicaData);
          // Convert.ToInt64 accepts a number or a quoted number, which matters for the quoted
          // checksum that OnReplicaInfoChanged inserts.
          if (jsonReplica.ContainsKey("checksum"))
            CheckSum = Convert.ToInt64(jsonReplica["checksum"]);

          if (jsonReplica.ContainsKey("parentReplicaID"))
            this.ParentReplicaId = Convert.ToString(jsonReplica["parentReplicaID"]);

          if (jsonReplica.ContainsKey("replicaID"))
            this.ReplicaId = Convert.ToString(jsonReplica["replicaID"]);

          //if no parent replica id is defined, and we're a master replica, use replica id.
          if (string.IsNullOrEmpty(this.ParentReplicaId))
            this.ParentReplicaId = this.ReplicaId;

          if (jsonReplica.ContainsKey("geometry"))
            this.Envelope = Convert.ToString(jsonReplica["geometry"]);

          if (jsonReplica.ContainsKey("layerServerGens"))
          {
            ArrayList layerServerGens = jsonReplica["layerServerGens"] as ArrayList;
            if (layerServerGens != null)
            {
              if (this.FeatureSourceReplicaInfo == null)
                this.FeatureSourceReplicaInfo = new List<FeatureSourceReplicaInfo>();

              FeatureSourceReplicaInfo ri;

              foreach (Dictionary<string, object> layerInfo in layerServerGens)
              {
                ri = new FeatureSourceReplicaInfo();
                if (layerInfo.ContainsKey("id"))
                  ri.ID = Convert.ToInt32(layerInfo["id"]);
                if (layerInfo.ContainsKey("serverGen"))
                  ri.ServerGeneration = Convert.ToInt32(layerInfo["serverGen"]);

                foreach (FeatureSourceReplicaInfo fesr in this.FeatureSourceReplicaInfo)
                {
                  if (fesr.ID == ri.ID)
                  {
                    // The removal inside the foreach is followed at once by break, so enumeration
                    // does not continue after the list changes.
                    this.FeatureSourceReplicaInfo.Remove(fesr);
                    break;
                  }
                }

                this.FeatureSourceReplicaInfo.Add(ri);
              }
            }
          }
        }
        else
        {
          this.CheckSum = 0;
          this.ReplicaId = null;
        }
      }

      /// <summary>
      /// When mobile cache is opened, pull in any replica info that has been cached.
      /// </summary>
      void OnMobileCacheOpened(object sender, EventArgs e)
      {
        // Loading marks the data dirty; clearing the flag afterwards keeps a freshly opened cache
        // from being written back unchanged.
        LoadReplicaData();
        _isDirty = false;
      }

      /// <summary>
      /// The replica JSON from the native import carries {0} and {1} placeholders, replaced here by
      /// this cache's checksum and the stored envelope, both quoted, before parsing; a checksum of
      /// 12345 turns {0} into "12345".
      /// </summary>
      internal void OnReplicaInfoChanged(string replicaData)
      {
        if (!string.IsNullOrEmpty(replicaData))
        {
          replicaData = replicaData.Replace("{0}", "\"" + _checksum + "\"");
          replicaData = replicaData.Replace("{1}", "\"" + Envelope + "\"");
        }

        LoadReplicaData(replicaData);
      }
    }

    /// <summary>
    /// Formats numbers with the invariant culture, so Write(1.5) produces 1.5 even on a device
    /// whose culture uses a decimal comma.
    /// </summary>
    private class InvariantStreamWriter : StreamWriter
    {
      public InvariantStreamWriter(string path) : base(path) { }
      public InvariantStreamWriter(Stream stream) : base(stream) { }
      public override IFormatProvider FormatProvider
      {
        get { return CultureInfo.InvariantCulture; }
      }
    }

    /// <summary>
    /// Forward-only JSON emitter that tracks no nesting, so callers write every separator, start
    /// and end token themselves. With EscapeDataString on, each text fragment is percent-encoded as
    /// it is written, while numbers, booleans and dates go to the stream unescaped.
    /// </summary>
    private class JsonWriter : IDisposable
    {
        private const string OBJECT_START = "{";
        private const string OBJECT_END = "}";
        private const string ARRAY_START = "[";
        private const string ARRAY_END = "]";
        private const string SEPERATOR = ",";

        private StreamWriter _writer;

        /// <summary>
        /// Applies to structural tokens and strings, which pass through WriteString, not to the
        /// number, boolean and date overloads of WriteValue.
        /// </summary>
        public bool EscapeDataString { get; set; }

        public JsonWriter(Stream stream)
        {
          _writer = new InvariantStreamWriter(stream);
        }

        public JsonWriter(string filePath)
        {
            Open(filePath);
        }

        void Open(string filePath)
        {
            _writer = new InvariantStreamWriter(filePath);
        }

        void Close()
        {
            if (_writer != null)
            {
                _writer.Flush();
                _writer.Close();
                _writer.Dispose();
                _writer = null;
            }
        }

        public void WriteSeperator()
        {
            this.WriteString(SEPERATOR);
        }

        public void WriteStartElement()
        {
            this.WriteString(string.Format("{0}", OBJECT_START));
        }

        public void WriteStartElement(string elementName)
        {
            if (string.IsNullOrEmpty(elementName))
            {
                this.WriteStartElement();
                return;
            }

            // A named object start such as attributes is written as "attributes":{ with the name
            // quoted.
            this.WriteString(string.Format("\"{0}\":{1}", elementName, OBJECT_START));
        }

        public void WriteEndElement()
        {
            this.WriteString(OBJECT_END);
        }

        public void WriteStartArray()
        {
          this.WriteString(string.Format("{0}", ARRAY_START));
        }

        public void WriteStartArray(string elementName)
        {
            if (string.IsNullOrEmpty(elementName))
            {
              this.WriteStartArray();
              return;
            }

            this.WriteString(string.Format("\"{0}\":{1}", elementName, ARRAY_START));
        }

        public void WriteEndArray()
        {
           this.WriteString(ARRAY_END);
        }

        public void WriteElementString(string elementName, string value)
        {
            if (!string.IsNullOrEmpty(elementName))
                this.WriteString(string.Format("\"{0}\":", elementName));

            this.WriteValue(value);
        }

        /// <summary>
        /// Dispatches on T to the typed WriteValue overloads; unlisted types fall back to the
        /// object overload. A null or empty name writes the bare value, as used for coordinates
        /// inside arrays.
        /// </summary>
        public void WriteElementValue<T>(string elementName, T value)
        {
            if (!string.IsNullOrEmpty(elementName))
                this.WriteString(string.Format("\"{0}\":", elementName));

            if (typeof(T) == typeof(string))
                this.WriteValue(Convert.ToString(value));
            else if (typeof(T) == typeof(int))
                this.WriteValue(Convert.ToInt32(value));
            else if (typeof(T) == typeof(double))
                this.WriteValue(Convert.ToDouble(value));
            else if (typeof(T) == typeof(Int16))
                this.WriteValue(Convert.ToInt16(value));
            else if (typeof(T) == typeof(Int64))
                this.WriteValue(Convert.ToInt64(value));
            else if (typeof(T) == typeof(decimal))
                this.WriteValue(Convert.ToDecimal(value));
            else if (typeof(T) == typeof(float))
                this.WriteValue(Convert.ToSingle(value));
            else if (typeof(T) == typeof(bool))
                this.WriteValue(Convert.ToBoolean(value));
            else if (typeof(T) == typeof(DateTime))
                this.WriteValue(Convert.ToDateTime(value));
            else
                this.WriteValue((object)value);
        }

        public void WriteValue(bool value)
        {
          _writer.Write(value);
        }

        public void WriteValue(DateTime value)
        {
          DateTime oaDT = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
          TimeSpan ts = value.Subtract(oaDT);

          // Dates become milliseconds since the Unix epoch, e.g. 1970-01-01 00:00:01 gives 1000;
          // the cast drops fractional milliseconds.
          _writer.Write((long)ts.TotalMilliseconds);
        }

        public void WriteValue(decimal value)
        {
          _writer.Write(value);
        }

        public void WriteValue(double value)
        {
          _writer.Write(value);
        }

        public void WriteValue(float value)
        {
          _writer.Write(value);
        }

        public void WriteValue(int value)
        {
          _writer.Write(value);
        }

        public void WriteValue(long value)
        {
          _writer.Write(value);
        }

        public void WriteValue(object value)
        {
          _writer.Write(value);
        }

        public void WriteValue(string value)
        {
          // Backslashes and quotes are escaped before quoting, so a"b is written as "a\"b"; null
          // is written as an empty quoted string.
          this.WriteString(string.Format("\"{0}\"", value == null ? value : value.Replace("\\", "\\\\").Replace("\"", "\\\"")));
        }

        public void Flush()
        {
          _writer.Flush();
        }

        private void WriteString(string value)
        {
            if (this.EscapeDataString)
              _writer.Write(Uri.EscapeDataString(value));
            else
              _writer.Write(value);
        }

      /// <summary>
      /// Rewinds the underlying stream and reads it from the start; meaningful only for the stream
      /// constructor after Flush, and null once the writer is closed.
      /// </summary>
      public string GetString()
      {
        if (_writer == null) return null;

        _writer.BaseStream.Position = 0;

        StreamReader reader = new StreamReader(_writer.BaseStream);
        return reader.ReadToEnd();
      }

        #region IDisposable Members

        /// <summary>
        /// Flushes and closes the writer, which also closes the file or stream beneath it.
        /// </summary>
        public void Dispose()
        {
            this.Close();
        }

        #endregion
    }
    #endregion
  }
}
