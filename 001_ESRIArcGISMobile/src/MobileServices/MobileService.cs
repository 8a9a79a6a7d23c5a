using System;
using System.Collections.Generic;

using System.ComponentModel;

using System.IO;

using System.Threading;

using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.CatalogServices;
using ESRI.ArcGIS.Mobile.MobileServices.Transactions;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  ///   Use this class to define a mobile service for an ArcGIS mobile service (a data service that contains cached
  ///   data and also supports submission of edits), and work with the service in your mobile map.
  /// </summary>
  [DesignerCategory("code")]
  [Obsolete]
  [EditorBrowsable(EditorBrowsableState.Never)]
  public class MobileService : MobileCache
  {
    #region Events

    /// <summary>
    /// Occurs when synchronization of the mobile data between the ArcGIS server and the local device begins.
    /// </summary>
    [Obsolete]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public event EventHandler SynchronizationStarted;

    /// <summary>
    /// Occurs when synchronization of the mobile data between the ArcGIS server and the local device ends.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public event EventHandler SynchronizationFinished;

    /// <summary>
    /// Event that gets raised if the request progress has changed 
    /// </summary>
    [Obsolete]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public event EventHandler<RequestProgressChangedEventArgs> RequestProgressChanged;

    /// <summary>
    /// Event gets raised when a <see cref="Request"/> gets completed.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public event EventHandler<RequestCompletedEventArgs> RequestCompleted;

    #endregion

    #region members

    #region privates

    /// <summary>
    /// Set to 1 while an Open is running and back to 0 when it ends. It is an int so Interlocked
    /// can change it atomically.
    /// </summary>
    private int m_isOpening = 0;

    /// <summary>
    /// Makes Dispose idempotent. Set on the first call, so later calls do nothing but reach the
    /// base class.
    /// </summary>
    private bool m_disposed;

    #endregion

    /// <summary>
    /// Used by the parameterless Open() and by BeginOpen. Open(mode) overwrites it, so the last
    /// mode passed in is reused on later calls.
    /// </summary>
    private CacheOpenMode m_openMode = CacheOpenMode.OpenOrCreate;

    private RequestManager m_requestManager;
    private MobileServiceConnection m_serverConnectionManager;

    /// <summary>
    /// Guards the lazy creation in ServiceConnection so that threads racing on first access all get
    /// one shared connection instance.
    /// </summary>
    private Mutex m_serverConnectionManagerMutex = new Mutex();

    #endregion

    #region constructor

    /// <overloads>
    ///  Initializes a new instance of the <see cref="MobileService"/> class.
    /// </overloads>
    /// <summary>
    /// Initializes a new instance of the <see cref="MobileService"/> class.
    /// </summary>
    public MobileService()
    {
      // Every constructor chains to this one, so a request manager always exists before Open,
      // OnOpened or Close can use it.
      m_requestManager = new RequestManager(this);
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="MobileService"/> class with the local storage path, mobile service URL, cache open mode and protocol type. 
    /// </summary>
    /// <param name="storagePath">The path where the mobile application’s local storage is created or opened.</param>
    /// <param name="webServiceUrl">The URL of the mobile service on the ArcGIS server.</param>
    /// <param name="initializationMode">The <see cref="T:CacheOpenMode"/> that governs the behavior when opening the mobile application's local storage. This can be create, create new, open, or open or create.</param>
    /// <param name="protocolType">The <see cref="T:WebClientProtocolType"/> enumeration that defines the type of communications protocol between the mobile application and the ArcGIS server. See <see cref="P:Url"/>
    /// </param>
    public MobileService(string storagePath, string webServiceUrl, CacheOpenMode initializationMode, WebClientProtocolType protocolType)
      : this()
    {
      // These setters write through to properties. Url and ConnectionType go to ServiceConnection,
      // which is created here on first access.
      CacheOpenMode = initializationMode;
      CacheStoragePath = storagePath;
      ConnectionType = protocolType;
      Url = webServiceUrl;
    }
    /// <summary>
    /// Initializes a new instance of the <see cref="MobileService"/> class.
    /// </summary>
    /// <param name="container"></param>
    public MobileService(IContainer container)
      : this()
    {
      // The component is handed to the container, so the container decides when it is disposed.
      if (container == null)
        throw new ArgumentNullException("container");

      container.Add(this);
    }

    /// <summary>
    /// Converts the object to string format
    /// </summary>
    /// <returns>Returns the object as string</returns>
    public override string ToString()
    {
      return "MobileService";
    }

    #endregion

    #region properties

    #region properties
    /// <summary>
    /// Gets the <see cref="T:RequestManager"/> that manages all async requests to the server.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public RequestManager RequestManager
    {
      get
      {
        return m_requestManager;
      }
    }

    /// <summary>
    /// Gets or sets how the <see cref="T:CacheOpenMode"/> is used to open the mobile application's local storage.
    /// </summary>
    /// <remarks>The <see cref="CacheOpenMode"/> must be set before calling <see cref="P:Open()"/>. The default value is <see cref="CacheOpenMode.OpenOrCreate">open or create</see>.</remarks>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public CacheOpenMode CacheOpenMode
    {
      get
      {
        return m_openMode;
      }
      set
      {
        m_openMode = value;
      }
    }
    /// <summary>
    /// Designer hook that resets CacheOpenMode to the same default as the field initializer.
    /// </summary>
    private void ResetCacheOpenMode()
    {
      m_openMode = CacheOpenMode.OpenOrCreate;
    }
    /// <summary>
    /// Designer hook: the mode is written to designer code only when it differs from OpenOrCreate.
    /// </summary>
    private bool ShouldSerializeCacheOpenMode()
    {
      return m_openMode != CacheOpenMode.OpenOrCreate;
    }

    /// <summary>
    /// Gets or sets the path to the mobile application's local storage.
    /// </summary>
    /// <remarks>The <see cref="P:CacheStoragePath"/> must be set before calling <see cref="P:Open()"/>. The default value is an empty string.</remarks>
    [DefaultValue("")]
    public string CacheStoragePath
    {
      get
      {
        return this.StoragePath;
      }
      set
      {
        StoragePath = value;
      }
    }

    #endregion

    #endregion

    /// <summary>
    /// Keeps only the RasterLayer instances from Layers. The result is empty if there are none,
    /// never null.
    /// </summary>
    internal List<MobileServiceLayer> GetRasterLayers()
    {
      List<MobileServiceLayer> list = new List<MobileServiceLayer>();

      foreach (MobileServiceLayer mobileServiceLayer in Layers)
      {
        RasterLayer rasterLayer = mobileServiceLayer as RasterLayer;
        if (rasterLayer != null)
          list.Add(rasterLayer);
      }

      return list;
    }

    internal List<MobileServiceLayer> GetFeatureLayers()
    {
      List<MobileServiceLayer> list = new List<MobileServiceLayer>();

      foreach (MobileServiceLayer serviceLayer in Layers)
      {
        FeatureLayer layer = serviceLayer as FeatureLayer;
        if(layer != null)
          list.Add(layer);
      }

      return list;
    }

    internal List<MobileServiceLayer> GetAnnotationLayers()
    {
      List<MobileServiceLayer> list = new List<MobileServiceLayer>();
      
      foreach (MobileServiceLayer serviceLayer in Layers)
      {
        AnnotationLayer layer = serviceLayer as AnnotationLayer;
        if (layer != null)
          list.Add(layer);
      }

      return list;
    }

    /// <summary>
    /// Preconditions, in this order: a valid cache path, a valid service connection, and no
    /// existing cache. Open(Create) deletes any existing cache first so that the last check passes.
    /// </summary>
    internal virtual void CreateCache()
    {
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);

      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);

      if (CacheExists)
        throw new IOException(Properties.Resources.InvalidOperationException_MobileCacheAlreadyExists);

      // The service connection builds the store at CacheStoragePath.
      ServiceConnection.CreateCache(CacheStoragePath);
    }

    #region Open Methods
    /// <summary>
    /// Starts the asynchronous open using the <see cref="P:CacheOpenMode"/>
    /// </summary>
    /// <param name="callback">The callback.</param>
    /// <param name="userState">State of the user.</param>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public IAsyncResult BeginOpen(AsyncCallback callback, object userState)
    {
      // Open runs on a thread-pool thread. The returned object is the one to pass to EndOpen.
      ExceptionAsyncResult asyncResult = new ExceptionAsyncResult(userState, callback);

      ThreadPool.QueueUserWorkItem(OpenAsync, asyncResult);

      return asyncResult;
    }

    /// <summary>
    /// Never lets an exception escape the worker thread. Any failure from Open is stored on the
    /// result.
    /// </summary>
    private void OpenAsync(object state)
    {
      ExceptionAsyncResult result = state as ExceptionAsyncResult;
      try
      {
        Open();
      }
      catch (Exception ex)
      {
        result.Result = ex;
      }
      // Runs on success and on failure, so a caller waiting in EndOpen is always released.
      result.Complete();
    }

    /// <summary>
    /// Handles a completed asynchronous open operation.
    /// </summary>
    /// <param name="asyncResult">An object of type <see cref="IAsyncResult"/> holding the results of the asynchronous operation.</param>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public void EndOpen(IAsyncResult asyncResult)
    {
      if (asyncResult == null)
      {
        throw new ArgumentNullException("asyncResult");
      }
      // The async result is disposed once the wait finishes, so each IAsyncResult can be passed to
      // EndOpen only once. Any other IAsyncResult type is rejected.
      using (ExceptionAsyncResult ar = asyncResult as ExceptionAsyncResult)
      {
        if (ar == null)
        {
          throw new ArgumentException();
        }
        // Blocks until OpenAsync calls Complete and validates the stored Result, which holds any
        // exception Open threw.
        ar.WaitAndValidateCompletion();
      }
    }

    /// <summary>
    /// Opens the service based on the <see cref="P:CacheOpenMode"/>.
    /// </summary>
    /// <remarks>The <see cref="T:CacheOpenMode"/> should be set before calling <see cref="P:Open()"/>.</remarks>
    public override void Open()
    {
      Open(m_openMode);
    }


    /// <summary>
    /// Opens the mobile application's local storage.
    /// </summary>
    /// <remarks>The <see cref="T:CacheOpenMode"/> parameter provides a convenient way to specify the behavior when opening the cache.</remarks>
    /// <param name="mode">The CacheOpenMode.</param>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public void Open(CacheOpenMode mode)
    {
      // A second Open while one is running throws instead of waiting. This includes one started
      // through BeginOpen. The finally below clears the flag on every exit.
      if (Interlocked.CompareExchange(ref m_isOpening, 1, 0) == 1)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_MobileCacheAlreadyOpening);

      try
      {
        // Opening an already open cache returns quietly. The finally still clears the flag.
        if (IsOpen)
          return;

        if (!IsValid)
          throw new InvalidOperationException(Properties.Resources.InvalidOperationException_UndefinedCachePath);

        // Stored before the switch, so the mode stays recorded even if creating or opening fails.
        m_openMode = mode;
        switch (m_openMode)
        {
          case CacheOpenMode.Create:
            // Create replaces any existing store. Without the delete, CreateCache would throw
            // because the cache already exists.
            if (CacheExists)
              DeleteCache();
            CreateCache();
            break;
          case CacheOpenMode.CreateNew:
            // CreateNew never overwrites: an existing store is an error.
            if (CacheExists)
              throw new IOException(Properties.Resources.InvalidOperationException_MobileCacheAlreadyExists);
            CreateCache();
            break;
          case CacheOpenMode.Open:
            // Open never creates a store, so a missing one is an error.
            if (!CacheExists)
              throw new FileNotFoundException();
            break;
          case CacheOpenMode.OpenOrCreate:
            if (!CacheExists)
              CreateCache();
            break;
        }

        // Reached only after the store is known to exist. Any error from the switch skips it.
        base.Open();
      }
      finally
      {
        Interlocked.Exchange(ref m_isOpening, 0);
      }
    }

    /// <summary>
    /// Raises the <see cref="E:ESRI.ArcGIS.MobileServices.MobileService.Opened">Opened</see> event.
    /// </summary>
    /// <param name="e">An <see cref="T:EventArg"/> that contains the event data.</param>
    protected override void OnOpened(EventArgs e)
    {
      // Dispatching starts before the base class raises Opened, so requests queued by Opened
      // handlers are processed.
      m_requestManager.StartDispatching();
      base.OnOpened(e);
    }

    /// <summary>
    /// Opens the mobile application's local storage.
    /// </summary>
    /// <param name="crypto">A mobile service's crypto definition.</param>
    /// <param name="mode">The behavior when opening the mobile application's local storage.</param>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public void Open(Crypto crypto, CacheOpenMode mode)
    {
      // The crypto argument is ignored. This behaves exactly like Open(mode).
      Open(mode);
    }
    #endregion

    #region RemoveData
    /// <summary>
    /// Deletes features (data) within the specified extent for the specified layers from the mobile application's local storage.
    /// </summary>
    /// <param name="extent">The extent within which features are deleted.</param>
    /// <param name="mobileServiceLayers">An array of mobile service layers to start the data deletion. All features within the extent are removed if this parameter is null or the array is empty.</param>
    public void RemoveData(Geometries.Envelope extent, params MobileServiceLayer[] mobileServiceLayers)
    {
      // A null or empty array becomes a null list, which the called overload treats as "all
      // layers".
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);

      IList<MobileCacheLayer> layers = null;
      if (mobileServiceLayers != null && mobileServiceLayers.Length > 0)
      {
        layers = new List<MobileCacheLayer>();
        foreach (MobileServiceLayer layer in mobileServiceLayers)
          layers.Add(layer);
      }

      // Calls the overload that takes IList<MobileCacheLayer>, which is declared outside this
      // class, not the MobileServiceLayer list overload below.
      RemoveData(extent, layers);
    }

    /// <summary>
    /// Deletes features (data) within the specified extent for the specified layers from the mobile application's local storage.
    /// </summary>
    /// <param name="extent">The extent within which features are deleted.</param>
    /// <param name="mobileServiceLayers">The mobile services layers to start the data deletion. All features within the extent are removed if this parameter is null or the array is empty.</param>
    public void RemoveData(ESRI.ArcGIS.Mobile.Geometries.Envelope extent, IList<MobileServiceLayer> mobileServiceLayers)
    {
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);

      IList<MobileCacheLayer> layers = null;
      // The same null-or-empty rule as the params overload. The layers are copied into a
      // MobileCacheLayer list for the base call.
      if (mobileServiceLayers != null && mobileServiceLayers.Count > 0)
      {
        layers = new List<MobileCacheLayer>();
        foreach (MobileServiceLayer layer in mobileServiceLayers)
          layers.Add(layer);
      }

      RemoveData(extent, layers);
    }

    /// <summary>
    /// Removes features (data) from within the specified extent for the specified layer from the mobile application’s local storage.
    /// </summary>
    /// <param name="extent">The extent within which features are deleted.</param>
    /// <param name="expression">The where clause used to filter the data removal. If null or empty, all features of the layer will be removed.</param>
    /// <param name="featureLayer">The layer to remove features from.</param>
    public void RemoveFeatureData(Geometries.Envelope extent, string expression, FeatureLayer featureLayer)
    {
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);

      if (featureLayer == null)
        throw new ArgumentNullException("featureLayer");

      // A null extent means the full extent of the cache.
      if (extent == null)
        extent = GetExtent();

      // RemoveFeatures returns its failure instead of throwing, and the failure is thrown here.
      // The expression is passed through unchanged.
      Exception ex = featureLayer.RemoveFeatures(extent, expression);
      if (ex != null)
        throw ex;
    }
    /// <summary>
    /// Removes all annotation features that intersect the specified extent from the mobile application's local storage.
    /// </summary>
    /// <param name="extent">The extent of the data that should be deleted. If null, the full extent of the cache is used.</param>
    /// <param name="annotationLayer">The annotation layer containing the features that should be deleted.</param>
    /// <exception cref="T:System.InvalidOperationException">Thrown when the mobile service has not been initialized yet.</exception>
    public void RemoveAnnotationData(Geometries.Envelope extent, AnnotationLayer annotationLayer)
    {
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);

      if (annotationLayer == null)
        throw new ArgumentNullException("annotationlayer");

      // A null extent means the full extent of the cache.
      if (extent == null)
        extent = GetExtent();

      // RemoveData reports failure as a return value, which is thrown here.
      Exception ex = annotationLayer.RemoveData(extent);
      if (ex != null)
        throw ex;
    }

    /// <summary>
    /// Remove all raster tiles intersecting an extent that are within a scale range.
    /// </summary>
    /// <param name="extent">The extent that will be used to remove raster tiles.</param>
    /// <param name="minScale">The minscale (in corresponding raster layer unit) that will be used to remove raster tiles.</param>
    /// <param name="maxScale">The maxscale (in corresponding raster layer unit) that will be used to remove raster tiles.</param>
    /// <param name="mobileServiceLayers">An array of mobile service layers to remove data from.</param>
    public void RemoveRasterData(Envelope extent, double minScale, double maxScale, params MobileServiceLayer[] mobileServiceLayers)
    {
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);
      // A null or empty array means every raster layer in the service. Entries that are not
      // RasterLayer are skipped.
      IList<MobileServiceLayer> layers = mobileServiceLayers;
      if (mobileServiceLayers == null || mobileServiceLayers.Length == 0)
        layers = GetRasterLayers();

      if (extent==null)
        extent = GetExtent();
      // Removal stops at the first layer that fails. Layers already processed keep their removals.
      foreach (MobileServiceLayer serviceLayer in layers)
      {
        RasterLayer layer = serviceLayer as RasterLayer;
        if(layer != null)
        {
          // The scale range is passed through unchanged. This method does not check the order of
          // minScale and maxScale.
          Exception ex = layer.RemoveRasterTiles(extent, minScale, maxScale);
          if (ex != null)
            throw ex;
        }
      }
    }

    #endregion

    #region Close
    /// <summary>
    /// Closes the mobile application's local storage, stopping any current requests.
    /// </summary>
    public override void Close()
    {
      // Closing a cache that is not open does nothing, so Close is safe to call more than once and
      // from Dispose.
      if (!IsOpen)
        return;

      // Dispatching stops first, so no queued request starts while the queue is being cancelled.
      m_requestManager.StopDispatching();
      m_requestManager.CancelAsyncRequests();

      // The base close runs only after the request work has been stopped.
      base.Close();
    }

    #endregion

    #region Dispose Members

    /// <summary>
    /// Releases unmanaged and - optionally - managed resources.
    /// </summary>
    /// <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
    protected override void Dispose(bool disposing)
    {
      try
      {
        // The flag is set before any cleanup, so a second call cannot run the cleanup again even
        // if the first call fails part way.
        if (m_disposed)
          return;
        m_disposed = true;

        if (disposing)
        {
          // Close uses the request manager, so it must run before the request manager is disposed
          // and set to null.
          Close();

          if (m_requestManager != null)
            m_requestManager.Dispose();
          m_requestManager = null;

          if (m_serverConnectionManager != null)
            m_serverConnectionManager.Dispose();
          m_serverConnectionManager = null;

          // After this the mutex is null. ServiceConnection must not be used once the object is
          // disposed.
          if (m_serverConnectionManagerMutex != null)
            m_serverConnectionManagerMutex.Close();
          m_serverConnectionManagerMutex = null;

          // Clears any opening flag left set, so the state reads as not opening.
          Interlocked.Exchange(ref m_isOpening, 0);
        }
      }
      finally
      {
        // Runs even if the cleanup above throws, so the base class always gets its dispose call.
        base.Dispose(disposing);
      }
    }
    #endregion

    #region Network

    /// <summary>
    /// A convenient property which handles the request manager <see cref="P:ESRI.ArcGIS.Mobile.MobileServices.RequestManager.NumberOfSimultaneousRequest">NumberOfSimultaneousRequest</see>
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [DefaultValue(1)]
    [Obsolete]
    public int NumberOfSimultaneousRequest
    {
      get
      {
        // Forwards to the request manager. The field initializer has no value of its own, and the
        // default of 1 is declared for the designer only.
        return this.RequestManager.NumberOfSimultaneousRequest;
      }
      set
      {
        this.RequestManager.NumberOfSimultaneousRequest = value;
      }
    }

    /// <summary>
    /// Gets or sets the URL to the server's mobile service.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public string Url
    {
      get
      {
        // Reads and writes go through ServiceConnection, which is created on first access.
        return ServiceConnection.Url;
      }
      set
      {
        ServiceConnection.Url = value;
      }
    }
    /// <summary>
    /// Gets or sets <see cref="T:TokenCredential"/> used to connect to the mobile service.
    /// </summary>
    [Obsolete]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public TokenCredential TokenCredential
    {
      get
      {
        return ServiceConnection.TokenCredential;
      }
      set
      {
        ServiceConnection.TokenCredential = value;
      }
    }
    /// <summary>
    /// Gets or sets the <see cref="T:WebClientProtocolType"/> enumeration that defines the type of communications protocol between the mobile application and the ArcGIS server.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public WebClientProtocolType ConnectionType
    {
      get
      {
        return ServiceConnection.WebClientProtocolType;
      }
      set
      {
        ServiceConnection.WebClientProtocolType = value;
      }
    }
    /// <summary>
    /// Resets the <see cref="P:ESRI.ArcGIS.Mobile.MobileServices.MobileService.ConnectionType"/> to <see cref="F:ESRI.ArcGIS.Mobile.WebClientProtocolType.SoapWebService"/>
    /// </summary>
    private void ResetConnectionType()
    {
      // The designer default for ConnectionType is SoapWebService. This must match
      // ShouldSerializeConnectionType below.
      ConnectionType = WebClientProtocolType.SoapWebService;
    }
    /// <summary>
    /// Determines whether the persistence mechanism should serialize the <see cref="P:ESRI.ArcGIS.Mobile.MobileServices.MobileService.ConnectionType"/>
    /// </summary>
    /// <returns><c>true</c> if the property is different from the default;otherwise <c>false</c></returns>
    private bool ShouldSerializeConnectionType()
    {
      return ConnectionType != WebClientProtocolType.SoapWebService;
    }

    /// <summary>
    /// Gets a <see cref="T:MobileServiceConnection"/> which provides the basic connections to the mobile service for the mobile application.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public MobileServiceConnection ServiceConnection
    {
      get
      {
        // The connection is created lazily under the mutex so that every caller shares one
        // instance. The mutex is released in finally even if construction throws.
        m_serverConnectionManagerMutex.WaitOne();
        try
        {
          if (m_serverConnectionManager == null)
            m_serverConnectionManager = new MobileServiceConnection();

          return m_serverConnectionManager;
        }
        finally
        {
          m_serverConnectionManagerMutex.ReleaseMutex();
        }
      }
    }

    /// <summary>
    /// Gets the pending <see cref="T:Request"/> objects.
    /// </summary>
    /// <returns>The list of pending requests</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public IList<Request> GetPendingRequests()
    {
      return RequestManager.GetPendingRequests();
    }

    #endregion

    #region data
    /// <summary>
    /// Retrieves features that are visible in the specified map object and submits the query to the queue of requests to be processed.    
    /// </summary>
    /// <param name="map">The Map object for which data should be retrieved.</param>
    /// <param name="forceRefreshData">Determines whether the request to the server is always executed. If this parameter is false, no request will be sent to the server if feature data is already available.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <returns>A list of new asynchronous <see cref="T:Request"/>s.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public IList<Request> GetDataAsync(Map map, bool forceRefreshData, object userState)
    {
      // Every data request method checks the server connection first and then the cache, so a
      // missing URL is reported before a missing cache path.
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);
      // An invalid map returns null, not an empty list, so callers must check for null. The map
      // itself must not be null.
      if (!map.IsValid)
        return null;

      double scaleInMapUnits = map.Scale;
      List<MobileServiceLayer> layers = new List<MobileServiceLayer>(map.MapLayers.Count);

      foreach (MapLayer mapLayer in map.MapLayers)
      {
        // Only map layers that are visible at the current map scale and backed by a layer of this
        // service are requested.
        if (mapLayer.Visible && mapLayer.InScaleRange(scaleInMapUnits))
        {
          IDataSourceMapLayer dataSourceMapLayer = mapLayer as IDataSourceMapLayer;
          if (dataSourceMapLayer != null)
          {
            MobileServiceLayer dynamicDataLayer = dataSourceMapLayer.Layer as MobileServiceLayer;
            if (dynamicDataLayer != null && dynamicDataLayer.MobileService == this)
              layers.Add(dynamicDataLayer);
          }
        }
      }
      // Requests are queued in the reverse of the MapLayers order.
      layers.Reverse();

      // Uses the rotated extent, so a rotated map fetches everything its view covers.
      return GetDataAsync(map.GetRotatedExtent(), map.Scale, forceRefreshData, userState, layers.ToArray());
    }

    /// <summary>
    ///  Retrieves features that are visible in the specified extent and submits the query to the queue of requests to be processed.
    /// </summary>
    /// <param name="envelope">The extent from which the features should be retrieved.</param>
    /// <param name="scale">The visible scale.</param>
    /// <param name="forceRefreshData">Determines whether the request to the server is always executed. If this parameter is false, no request will be sent to the server if feature data is already available.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <returns>A list of new asynchronous <see cref="T:Request"/>s.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public IList<Request> GetDataAsync(Geometries.Envelope envelope, double scale, bool forceRefreshData, object userState)
    {
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);

      // Queues raster requests first, then annotation, then feature requests. Each overload adds
      // its own requests to the manager.
      List<Request> requests = new List<Request>(Layers.Count);
      requests.AddRange(GetRasterDataAsync(envelope, scale, forceRefreshData, userState));
      requests.AddRange(GetAnnotationDataAsync(envelope, scale, forceRefreshData, userState));
      requests.AddRange(GetFeatureDataAsync(envelope, scale, forceRefreshData, userState));
      return requests;
    }

    /// <summary>
    /// Retrieves all features on the specified layers that are visible for the specified extent from a mobile service and adds the requests to the queue to be processed.
    /// </summary>
    /// <param name="envelope">The extent from which the features should be retrieved.</param>
    /// <param name="scale">The visible scale.</param>
    /// <param name="forceRefreshData">Determines whether the request to the server is always executed. If this parameter is false, no request will be sent to the server if feature data is already available.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <param name="mobileServiceLayers">An array of dynamic data layers to start the data retrieval. All available layers are used if this parameter is null or the array is empty.</param>
    /// <returns>A list of new asynchronous <see cref="T:Request"/>s.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public IList<Request> GetDataAsync(Geometries.Envelope envelope, double scale, bool forceRefreshData, object userState, params MobileServiceLayer[] mobileServiceLayers)
    {
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);

      // A null or empty array means every layer of the service.
      IList<Layer> layers = mobileServiceLayers;
      if (mobileServiceLayers == null || mobileServiceLayers.Length == 0)
        layers = Layers;

      List<MobileServiceLayer> featureLayers = new List<MobileServiceLayer>(10);
      List<MobileServiceLayer> annotationLayers = new List<MobileServiceLayer>(10);
      List<MobileServiceLayer> rasterLayers = new List<MobileServiceLayer>(10);

      foreach (MobileServiceLayer layer in layers)
      {
        // A layer of another service, or one outside the scale, is ignored. A layer matching
        // several type tests goes into each list.
        if (layer.MobileService == this && layer.InScaleRange(scale))
        {
          if (layer is FeatureLayer)
            featureLayers.Add(layer);
          if (layer is AnnotationLayer)
            annotationLayers.Add(layer);
          if (layer is RasterLayer)
            rasterLayers.Add(layer);
        }
      }
      List<Request> requests = new List<Request>(layers.Count);

      requests.AddRange(CreateFeatureRequests(featureLayers, envelope, forceRefreshData, userState));
      requests.AddRange(CreateAnnotationRequests(annotationLayers, envelope, forceRefreshData, userState));
      // The single scale is passed as both minScale and maxScale, so tiles are requested for that
      // one scale only.
      requests.AddRange(CreateRasterRequests(rasterLayers, envelope, scale, scale, forceRefreshData, userState));

      // All three kinds of request are added to the queue in one call.
      return RequestManager.AddRequestRange(requests);
    }

    #endregion

    #region anno
    /// <summary>
    /// Retrieves all annotation features that intersect the specified map from the mobile service.
    /// </summary>
    /// <param name="map">The Map object for which data should be retrieved.</param>
    /// <param name="forceRefreshData">Determines whether the request to the server is always executed. If this parameter is false, no request will be sent to the server if feature data is already available.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <returns>A list of new asynchronous <see cref="T:Request"/>s.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public IList<Request> GetAnnotationDataAsync(Map map, bool forceRefreshData, object userState)
    {
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);

      // As for the other map overloads, an invalid map returns null. Only annotation layers of
      // this service pass the filter.
      if (!map.IsValid)
        return null;

      double scaleInMapUnits = map.Scale;
      List<MobileServiceLayer> layers = new List<MobileServiceLayer>(map.MapLayers.Count);

      foreach (MapLayer mapLayer in map.MapLayers)
      {
        if (mapLayer.Visible && mapLayer.InScaleRange(scaleInMapUnits))
        {
          IDataSourceMapLayer dataSourceMapLayer = mapLayer as IDataSourceMapLayer;
          if (dataSourceMapLayer != null)
          {
            MobileServiceLayer dynamicDataLayer = dataSourceMapLayer.Layer as MobileServiceLayer;
            if (dynamicDataLayer != null && dynamicDataLayer.MobileService == this)
            {
              AnnotationLayer annoLayer = dataSourceMapLayer.Layer as AnnotationLayer;
              if (annoLayer != null)
                layers.Add(dynamicDataLayer);
            }
          }
        }
      }
      // Keeps the reverse map-layer order used by the other map overloads.
      layers.Reverse();
      return GetAnnotationDataAsync(map.GetRotatedExtent(), forceRefreshData, userState, layers.ToArray());
    }
    /// <summary>
    /// Retrieves all annotation features that intersect the specified extent from the mobile service.
    /// </summary>
    /// <param name="envelope">The extent from which the features should be retrieved.</param>
    /// <param name="scale">The visible scale.</param>
    /// <param name="forceRefreshData">Determines whether the request to the server is always executed. If this parameter is false, no request will be sent to the server if feature data is already available.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <returns>A list of new asynchronous <see cref="T:Request"/>s.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public IList<Request> GetAnnotationDataAsync(Geometries.Envelope envelope, double scale, bool forceRefreshData, object userState)
    {
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);

      List<MobileServiceLayer> layers = new List<MobileServiceLayer>(Layers.Count);

      foreach (MobileServiceLayer layer in Layers)
      {
        AnnotationLayer annoLayer = layer as AnnotationLayer;
        // A scale of 0 turns off the scale filter, so every annotation layer is requested.
        if (annoLayer != null)
          if (scale == 0 || annoLayer.InScaleRange(scale))
            layers.Add(annoLayer);
      }
      return GetAnnotationDataAsync(envelope, forceRefreshData, userState, layers.ToArray());
    }

    /// <summary>
    /// Retrieves all annotation features that intersect the specified extent from the mobile service.
    /// </summary>
    /// <param name="envelope">The extent (in the spatial reference of the layer) used to filter which features are requested.</param>
    /// <param name="forceRefreshData">Determines whether the request to the server is always executed. If this parameter is false, no request will be sent to the server if feature data is already available.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <param name="mobileServiceLayers">An array of annotation layers to query features from.</param>
    /// <returns>A list of new asynchronous <see cref="T:Request"/>s.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public IList<Request> GetAnnotationDataAsync(Geometries.Envelope envelope, bool forceRefreshData, object userState, params MobileServiceLayer[] mobileServiceLayers)
    {
      // A null or empty array means all annotation layers. Here the service connection and cache
      // checks are left to the callers.
      IList<MobileServiceLayer> layers = mobileServiceLayers;
      if (mobileServiceLayers == null || mobileServiceLayers.Length == 0)
        layers = GetAnnotationLayers();

      List<Request> requests = CreateAnnotationRequests(layers, envelope, forceRefreshData, userState);

      return RequestManager.AddRequestRange(requests);
    }

    /// <summary>
    /// Creates a list of <see cref="T:GetFeaturesRequest">GetFeaturesRequests</see> for annotation layers.
    /// </summary>
    /// <param name="mobileServiceLayers">An array of annotation layers to query features from.</param>
    /// <param name="envelope">The extent (in the spatial reference of the layer) used to filter which features are requested.</param>
    /// <param name="forceRefreshData">Determines whether the request to the server is always executed. If this parameter is false, no request will be sent to the server if feature data is already available.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <returns>A list of <see cref="T:GetFeaturesRequest">GetFeaturesRequests</see>.</returns>
    private List<Request> CreateAnnotationRequests(IList<MobileServiceLayer> mobileServiceLayers, Geometries.Envelope envelope, bool forceRefreshData, object userState)
    {
      // An empty layer list gives an empty request list, never null.
      List<Request> requests = new List<Request>(mobileServiceLayers.Count);
      if (mobileServiceLayers.Count == 0)
        return requests;

      // Unlike the feature and raster paths, a null extent does not fall back to the cache extent.
      // Annotation returns no requests instead.
      if (envelope == null || envelope.IsEmpty)
        return requests;

      foreach (MobileServiceLayer layer in mobileServiceLayers)
      {
        if (layer.MobileService == this)
        {
          AnnotationLayer annoLayer = layer as AnnotationLayer;
          if (annoLayer != null)
          {
            // A layer whose data for this extent is already cached is skipped unless a refresh is
            // forced.
            if (forceRefreshData || !annoLayer.IsDataCached(envelope))
              requests.Add(new GetFeaturesRequest(annoLayer, envelope, forceRefreshData, userState));
          }
        }
      }
      return requests;
    }

    #endregion

    #region features
    /// <summary>
    /// Retrieves all features that are visible in the specified map from a mobile service and adds the requests to the queue to be processed.
    /// </summary>
    /// <param name="map">The Map object for which data should be retrieved.</param>
    /// <param name="forceRefreshData">Determines whether the request to the server is always executed. If this parameter is false, no request will be sent to the server if feature data is already available.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <returns>A list of new asynchronous <see cref="T:Request"/>s.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public IList<Request> GetFeatureDataAsync(Map map, bool forceRefreshData, object userState)
    {
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);

      // As for the other map overloads, an invalid map returns null. Only feature layers of this
      // service pass the filter.
      if (!map.IsValid)
        return null;

      double scaleInMapUnits = map.Scale;
      List<MobileServiceLayer> layers = new List<MobileServiceLayer>(map.MapLayers.Count);

      foreach (MapLayer mapLayer in map.MapLayers)
      {
        if (mapLayer.Visible && mapLayer.InScaleRange(scaleInMapUnits))
        {
          IDataSourceMapLayer dataSourceMapLayer = mapLayer as IDataSourceMapLayer;
          if (dataSourceMapLayer != null)
          {
            MobileServiceLayer dynamicDataLayer = dataSourceMapLayer.Layer as MobileServiceLayer;
            if (dynamicDataLayer != null && dynamicDataLayer.MobileService == this)
            {
              FeatureLayer featureLayer = dataSourceMapLayer.Layer as FeatureLayer;
              if(featureLayer != null)
                layers.Add(dynamicDataLayer);
            }
          }
        }
      }
      layers.Reverse();

      return GetFeatureDataAsync(map.GetRotatedExtent(), forceRefreshData, userState, layers.ToArray());
    }

    /// <summary>
    /// Retrieves all features that are visible for the specified extent from a mobile service and adds the requests to the queue to be processed.
    /// </summary>
    /// <param name="envelope">The extent from which the features should be retrieved.</param>
    /// <param name="scale">The visible scale.</param>
    /// <param name="forceRefreshData">Determines whether the request to the server is always executed. If this parameter is false, no request will be sent to the server if feature data is already available.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <returns>A list of new asynchronous <see cref="T:Request"/>s.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public IList<Request> GetFeatureDataAsync(Geometries.Envelope envelope, double scale, bool forceRefreshData, object userState)
    {
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);

      List<MobileServiceLayer> layers = new List<MobileServiceLayer>(Layers.Count);

      foreach (MobileServiceLayer layer in Layers)
      {
        FeatureLayer featureLayer = layer as FeatureLayer;
        // A scale of 0 turns off the scale filter, so every feature layer is requested.
        if (featureLayer != null)
          if (scale == 0 || featureLayer.InScaleRange(scale))
            layers.Add(featureLayer);
      }
      return GetFeatureDataAsync(envelope, forceRefreshData, userState, layers.ToArray());
    }

    /// <summary>
    /// Retrieves all features on the specified layers that are visible for the specified extent from a mobile service and adds the requests to the queue to be processed.
    /// </summary>
    /// <param name="envelope">The extent from which the features should be retrieved.</param>
    /// <param name="forceRefreshData">Determines whether the request to the server is always executed. If this parameter is false, no request will be sent to the server if feature data is already available.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <param name="mobileServiceLayers">An array of dynamic data layers to start the data retrieval. All available layers are used if this parameter is null or the array is empty.</param>
    /// <returns>A list of new asynchronous <see cref="T:Request"/>s.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public IList<Request> GetFeatureDataAsync(Geometries.Envelope envelope, bool forceRefreshData, object userState, params MobileServiceLayer[] mobileServiceLayers)
    {
      // A null or empty array means all feature layers. Validation is left to the callers.
      IList<MobileServiceLayer> layers = mobileServiceLayers;
      if (mobileServiceLayers == null || mobileServiceLayers.Length == 0)
        layers = GetFeatureLayers();

      List<Request> requests = CreateFeatureRequests(layers, envelope, forceRefreshData, userState);

      return RequestManager.AddRequestRange(requests);
    }

    /// <summary>
    /// Creates a list of <see cref="T:GetFeaturesRequest">GetFeaturesRequests</see>.
    /// </summary>
    /// <param name="mobileServiceLayers">An array of feature layers to start the data retrieval.</param>
    /// <param name="envelope">The extent from which the features should be retrieved.</param>
    /// <param name="forceRefreshData">Determines whether the request to the server is always executed. If this parameter is false, no request will be sent to the server if feature data is already available.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <returns>A list of <see cref="T:GetFeaturesRequest">GetFeaturesRequests</see>.</returns>
    private List<Request> CreateFeatureRequests(IList<MobileServiceLayer> mobileServiceLayers, Geometries.Envelope envelope, bool forceRefreshData, object userState)
    {
      List<Request> requests = new List<Request>(mobileServiceLayers.Count);
      if (mobileServiceLayers.Count == 0)
        return requests;

      // A null extent falls back to the full cache extent. An empty extent, given or derived,
      // produces no requests.
      if (envelope == null)
        envelope = GetExtent();

      if (envelope.IsEmpty)
        return requests;

      foreach (MobileServiceLayer layer in mobileServiceLayers)
      {
        // Layers of another service are silently skipped here, not rejected.
        if (layer.MobileService == this)
        {
          FeatureLayer featureLayer = layer as FeatureLayer;
          if (featureLayer != null)
          {
            // A layer whose data for this extent is already cached is skipped unless a refresh is
            // forced.
            if (forceRefreshData || !featureLayer.IsDataCached(envelope))
              requests.Add(new GetFeaturesRequest(featureLayer, envelope, forceRefreshData, userState));
          }
        }
      }
      return requests;
    }
    /// <summary>
    /// Retrieves features within the specified extent of a feature layer on the mobile service from the server that has a where clause applied to it, and returns the work in progress.
    /// </summary>
    /// <param name="featureLayer">The feature layer to retrieve features from.</param>
    /// <param name="extent">The extent from which the features should be retrieved. If this parameter is null, the mobile application uses the full extent of the layer.</param>
    /// <param name="whereClause">An SQL where clause. If this parameter is null or empty, all features are included in the query.</param>
    /// <param name="fidList">A collection of feature IDs to be used in the query. If this parameter is null or empty, all features are included in the query.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <returns>A <see cref="T:GetFeaturesRequest"/> that is responsible for the asynchronous retrieval.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public GetFeaturesRequest GetFeatureDataAsync(FeatureLayer featureLayer, Envelope extent, string whereClause, ICollection<Int32> fidList, object userState)
    {
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);
      if (featureLayer == null)
        throw new ArgumentNullException("featureLayer");
      // Unlike the list overloads, a layer of another service is rejected with an exception here.
      if (featureLayer.MobileService != this)
        throw new ArgumentException(Properties.Resources.InvalidOperationException_LayerMismatch, "featureLayer");

      // A null extent here means the layer's own extent, not the cache extent.
      if (extent == null)
        extent = featureLayer.GetExtent();

      // Always sent without a forced refresh and without checking the cache, so this request is
      // always queued.
      return RequestManager.AddRequest(new GetFeaturesRequest(featureLayer, extent, whereClause, fidList, false, userState)) as GetFeaturesRequest;
    }

    /// <summary>
    /// Returns a count of features using the specified query filter.
    /// </summary>
    /// <param name="featureLayer">The feature layer to retrieve features from.</param>
    /// <param name="filter">The query filter.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <returns>A <see cref="T:GetFeatureCountRequest"/> that is responsible for the asynchronous request.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public GetFeatureCountRequest GetFeatureCountAsync(FeatureLayer featureLayer, QueryFilter filter, object userState)
    {
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);
      if (featureLayer == null)
        throw new ArgumentNullException("featureLayer");
      // The filter is passed through unchecked. A null filter is handed to the request as it is.
      if (featureLayer.MobileService != this)
        throw new ArgumentException(Properties.Resources.InvalidOperationException_LayerMismatch, "featureLayer");

      GetFeatureCountRequest request = new GetFeatureCountRequest(featureLayer, filter, userState);

      return RequestManager.AddRequest(request) as GetFeatureCountRequest;
    }
    #endregion

    #region raster
    /// <summary>
    /// Retrieves all raster tiles that are visible in the specified Map object from the mobile service and adds the requests to the queue to be processed.
    /// </summary>
    /// <param name="map">The Map object for which data should be retrieved.</param>
    /// <param name="forceRefreshData">Determines whether the request to the server is always executed. If this parameter is false, no request will be sent to the server if feature data is already available.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <returns>A list of new asynchronous <see cref="T:Request"/>s.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public IList<Request> GetRasterDataAsync(Map map, bool forceRefreshData, object userState)
    {
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);

      // As for the other map overloads, an invalid map returns null. Only raster layers of this
      // service pass the filter.
      if (!map.IsValid)
        return null;

      double scaleInMapUnits = map.Scale;
      List<MobileServiceLayer> layers = new List<MobileServiceLayer>(map.MapLayers.Count);

      foreach (MapLayer mapLayer in map.MapLayers)
      {
        if (mapLayer.Visible && mapLayer.InScaleRange(scaleInMapUnits))
        {
          IDataSourceMapLayer dataSourceMapLayer = mapLayer as IDataSourceMapLayer;
          if (dataSourceMapLayer != null)
          {
            MobileServiceLayer dynamicDataLayer = dataSourceMapLayer.Layer as MobileServiceLayer;
            if (dynamicDataLayer != null && dynamicDataLayer.MobileService == this)
            {
              RasterLayer rasterLayer = dataSourceMapLayer.Layer as RasterLayer;
              if (rasterLayer != null)
                layers.Add(dynamicDataLayer);
            }
          }
        }
      }
      layers.Reverse();

      // The current map scale is used as both ends of the range, so only tiles for that scale are
      // fetched.
      return GetRasterDataAsync(map.GetRotatedExtent(), scaleInMapUnits, scaleInMapUnits, forceRefreshData, userState, layers.ToArray());
    }

    /// <summary>
    /// Retrieves all raster tiles that intersect the specified extent and are within the specified scale range on the mobile service and adds the requests to the queue to be processed.
    /// </summary>
    /// <param name="envelope">Defines the extent from which features should be retrieved.</param>
    /// <param name="scale">The visible scale.</param>
    /// <param name="forceRefreshData">Determines whether the request to the server is always executed. If this parameter is false, no request will be sent to the server if feature data is already available.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <returns>A list of new asynchronous <see cref="T:Request"/>s.</returns>
    private IList<Request> GetRasterDataAsync(Geometries.Envelope envelope, double scale, bool forceRefreshData, object userState)
    {
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);
      // Private. GetDataAsync uses it to fetch tiles for all raster layers at a single scale.
      return GetRasterDataAsync(envelope, scale, scale, forceRefreshData, userState, GetRasterLayers().ToArray());
    }

    /// <summary>
    /// Retrieves all raster tiles that intersect the specified extent and are within the specified scale range on the mobile service and adds the requests to the queue to be processed.
    /// </summary>
    /// <param name="envelope">Defines the extent from which raster tiles should be retrieved.</param>
    /// <param name="minScale">The minimum scale in current map units.</param>
    /// <param name="maxScale">The maximum scale in current map units.</param>
    /// <param name="forceRefreshData">Determines whether the request to the server is always executed. If this parameter is false, no request will be sent to the server if feature data is already available.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <param name="mobileServiceLayers">An array of raster layers to start the data retrieval. All available layers are used if this parameter is null or the array is empty.</param>
    /// <returns>A list of new asynchronous <see cref="T:Request"/>s.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public IList<Request> GetRasterDataAsync(Envelope envelope, double minScale, double maxScale, bool forceRefreshData, object userState, params MobileServiceLayer[] mobileServiceLayers)
    {
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);

      // minScale must be the larger number, meaning the smaller-scale end. For example, min 50000
      // and max 10000 is accepted, while min 10000 and max 50000 throws. A minScale of 0 skips the
      // check.
      if (minScale != 0 && maxScale > minScale)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidScale);

      IList<MobileServiceLayer> layers = mobileServiceLayers;
      if (mobileServiceLayers == null || mobileServiceLayers.Length == 0)
        layers = GetRasterLayers();

      List<Request> requests = CreateRasterRequests(layers, envelope, minScale, maxScale, forceRefreshData, userState);

      return RequestManager.AddRequestRange(requests);
    }
    /// <summary>
    /// Raster tiles are always requested. Unlike features and annotation, there is no cache check
    /// that could skip a layer.
    /// </summary>
    private List<Request> CreateRasterRequests(IList<MobileServiceLayer> mobileServiceLayers, Geometries.Envelope envelope, double minScale, double maxScale, bool forceRefreshData, object userState)
    {
      List<Request> requests = new List<Request>(mobileServiceLayers.Count);
      if (mobileServiceLayers.Count == 0)
        return requests;

      // A null extent falls back to the full cache extent. An empty extent produces no requests.
      if (envelope == null)
        envelope = GetExtent();

      if (envelope.IsEmpty)
        return requests;

      foreach (MobileServiceLayer layer in mobileServiceLayers)
      {
        if (layer.MobileService == this)
        {
          RasterLayer rasterLayer = layer as RasterLayer;
          if (rasterLayer != null)
            requests.Add(new GetRasterTilesRequest(rasterLayer, envelope, minScale, maxScale, forceRefreshData, userState));
        }
      }
      return requests;
    }
    #endregion

    /// <summary>
    /// Cancel all pending asynchronous requests.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public void CancelAsyncRequests()
    {
      // Cancels the queue without stopping dispatching. Close stops dispatching as well.
      this.RequestManager.CancelAsyncRequests();
    }

    /// <summary>
    /// Cancels the specified request, if it is in the queue.
    /// </summary>
    /// <param name="request">The object representing the request to cancel.</param>
    public static void CancelAsyncRequest(Request request)
    {
      // Static and tolerant of null: a null request is ignored.
      if (request == null)
        return;
      request.OnCancel();
    }

    #region protected Request notification methods

    /// <summary>
    /// The event is raised only when the state passed in is EventArgs. Anything else is dropped
    /// without notice.
    /// </summary>
    internal void OnRequestsProcessingStarted(object userState)
    {
      EventArgs args = userState as EventArgs;
      if (args == null)
        return;

      if (SynchronizationStarted != null)
        SynchronizationStarted(this, args);
    }

    internal void OnRequestsProcessingFinished(object userState)
    {
      EventArgs args = userState as EventArgs;
      if (args == null)
        return;

      if (SynchronizationFinished != null)
        SynchronizationFinished(this, args);
    }

    internal void OnRequestProgressChanged(object userState)
    {
      // The event is raised only when the state is RequestProgressChangedEventArgs. Other state is
      // ignored.
      RequestProgressChangedEventArgs args = userState as RequestProgressChangedEventArgs;
      if (args == null)
        return;
      
      if (RequestProgressChanged != null)
        RequestProgressChanged(this, args);
    }

    internal void OnRequestCompleted(object userState)
    {
      // The event is raised only when the state is RequestCompletedEventArgs. Other state is
      // ignored.
      RequestCompletedEventArgs args = userState as RequestCompletedEventArgs;
      if (args == null)
        return;

      if (RequestCompleted != null)
        RequestCompleted(this, args);
    }

    #endregion

    #region versioning methods

    /// <summary>
    /// Creates a dedicated version on ArcGIS server 10.
    /// </summary>
    /// <param name="workspace">A workspace.</param>
    /// <param name="versionName">Dedicated version name.</param>
    /// <param name="userState">User state to identify the asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <returns>A <see cref="T:CreateVersionRequest"/> object that is returned for the asynchronous request.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public CreateVersionRequest CreateDedicatedVersionAsync(Workspace workspace, string versionName, object userState)
    {
      // The workspace is checked first, so a null workspace throws before the connection or cache
      // state is looked at.
      if (workspace == null)
        throw new ArgumentNullException("workspace");
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);
      // A null or an empty version name both throw ArgumentNullException.
      if (String.IsNullOrEmpty(versionName))
        throw new ArgumentNullException("versionName");
      // Versions apply only to versioned workspaces. Otherwise the call throws instead of queuing
      // a request.
      if (!workspace.Versioned)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_WorkSpaceIsNotVersioned);

      CreateVersionRequest request = new CreateVersionRequest(this, workspace, versionName, userState);
      return RequestManager.AddRequest(request) as CreateVersionRequest;
    }

    /// <summary>
    /// Closes a dedicated version on ArcGIS server 10.
    /// </summary>
    /// <param name="workspace">A workspace.</param>
    /// <param name="versionName">Dedicated version name.</param>
    /// <param name="closeAction">The action taken when the dedicated version is closed.</param>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <returns>A <see cref="T:CloseVersionRequest"/> that is returned for the asynchronous request.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public CloseVersionRequest CloseDedicatedVersionAsync(Workspace workspace, string versionName, CloseVersionActions closeAction, object userState)
    {
      if (workspace == null)
        throw new ArgumentNullException("workspace");
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);
      // Unlike CreateDedicatedVersionAsync, the version name is not checked here. It is passed to
      // the request unchanged.
      if (!workspace.Versioned)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_WorkSpaceIsNotVersioned);
      
      CloseVersionRequest request = new CloseVersionRequest(this, workspace, versionName, closeAction, userState);
      return RequestManager.AddRequest(request) as CloseVersionRequest;
    }

    #endregion

    #region editing methods

    /// <summary>
    /// Posts feature changes of this mobile service's editable feature layers to the server.
    /// </summary>
    /// <remarks>This method is obsolete.</remarks>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <returns>A <see cref="T:PostFeaturesRequest"/> that is returned for the asynchronous request.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public PostFeaturesRequest PostFeaturesAsync(object userState)
    {
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);

      // Passes a null params array, which the overload treats as "all editable feature layers".
      return PostFeaturesAsync(userState, null);
    }

    /// <summary>
    /// Posts feature changes of this mobile service's editable feature layers to the server.
    /// </summary>
    /// <remarks>This method is obsolete.</remarks>
    /// <param name="userState">User state to identify an asynchronous operation. If userState is null, a new request instance will be created.</param>
    /// <param name="featureLayers">The layers for which all data should be posted.</param>
    /// <returns>A <see cref="T:PostFeaturesRequest"/> that is returned for the asynchronous request.</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Obsolete]
    public PostFeaturesRequest PostFeaturesAsync(object userState, params MobileServiceLayer[] featureLayers)
    {
      if (!ServiceConnection.IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
      if (!IsValid)
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMobileCacheState);

      List<FeatureLayer> layersToPost;
      // With no layers given, every editable feature layer of this service is posted.
      if (featureLayers == null || featureLayers.Length == 0)
      {
        layersToPost = new List<FeatureLayer>(Layers.Count);
        foreach (MobileServiceLayer serviceLayer in Layers)
        {
          FeatureLayer layer = serviceLayer as FeatureLayer;
          if (layer != null && layer.Editable)
            layersToPost.Add(layer);
        }
        // Returns null instead of a request when there is nothing editable to post.
        if (layersToPost.Count <= 0)
          return null;
      }
      else
      {
        layersToPost = new List<FeatureLayer>(featureLayers.Length);
        foreach (MobileServiceLayer serviceLayer in featureLayers)
        {
          FeatureLayer layer = serviceLayer as FeatureLayer;
          // Explicit layers are filtered: layers of another service, and layers that are not
          // editable, are silently dropped.
          if (layer != null && layer.MobileService == this && layer.Editable)
            layersToPost.Add(layer);
        }
      }
      // If every explicit layer was filtered out, returns null instead of a request, as the
      // default path does.
      if (layersToPost.Count <= 0)
        return null;

      PostFeaturesRequest request = new PostFeaturesRequest(this, layersToPost, userState);
      // One request carries all the selected layers.
      return RequestManager.AddRequest(request) as PostFeaturesRequest;
    }

    #endregion
  }
}
