using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Data;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices.Transactions;
using ESRI.ArcGIS.Mobile.Native;
using ESRI.ArcGIS.Mobile.Properties;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// A MobileCache is a local data container for an ArcGIS mobile application. The data is stored as local files and supports single or
    /// multiple layers. The MobileCache can support vector, raster or mixed data. The raster data is limited in the way that it doesn't
    /// support edits, only display is supported. Editing is only supported for feature data. Both non-versioned and versioned edits in
    /// ArcGIS workgroup geodatabases are supported. A read only mode is also supported which doesn't support any feature edits, but caches
    /// are more compact and can be used by several users at the same time.
    /// </summary>
    public class MobileCache : DataSource
    {
        /// <summary>
        /// Cached from the native coordinate system on first read while open; Close clears it so a
        /// reopened cache reads it again.
        /// </summary>
        private SpatialReference _spatialReference;
        private List<Layer> _layers = new List<Layer>();
        private List<Workspace> _workspaces;
        private ReadOnlyLayerCollection _outsideLayers;
        private ReadOnlyFeatureLayerCollection _outsideFeatureLayers;
        private string _storagePath = "";
        private bool _isClosing;
        private int _isOpening;
        private bool _disposed;
        private PrecisionSystem _precisionSystem;
        /// <summary>
        /// Guards the lazy creation of the transaction manager so two threads cannot each build one
        /// for the same handle.
        /// </summary>
        private Mutex _transactionManagerMutex = new Mutex();
        private TransactionManager _transactionManager;
        /// <summary>
        /// Backing delegate for FeaturesChanged; the synchronized add and remove keep concurrent
        /// subscriptions from losing each other.
        /// </summary>
        private event EventHandler<FeaturesChangedEventArgs> _featuresChanged;

        /// <summary>
        /// Event that occurs when the features are originally downloaded or a change event occurs
        /// </summary>
        public event EventHandler<FeaturesChangedEventArgs> FeaturesChanged
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _featuresChanged += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _featuresChanged -= value;
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MobileCache"/> class.
        /// </summary>
        public MobileCache()
        {
            // Obsolete setting, still given its default here so existing callers keep reading the
            // same value.
            RasterQuality = 35;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MobileCache"/> class.
        /// </summary>
        /// <param name="cacheStoragePath">Location of the MobileCache on disk.</param>
        public MobileCache(string cacheStoragePath)
            : this()
        {
            StoragePath = cacheStoragePath;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MobileCache"/> class.
        /// </summary>
        /// <param name="container">An <see cref="IContainer"/> that represents the container for the component.</param>
        public MobileCache(IContainer container)
            : this()
        {
            if (container == null)
            {
                throw new ArgumentNullException("container");
            }

            container.Add(this);
        }

        /// <summary>
        /// Returns a String that represents the current MobileCache.
        /// </summary>
        /// <returns>A String that represents the current MobileCache.</returns>
        public override string ToString()
        {
            return string.Format("MobileCache:{0}", ServerMapName);
        }

        /// <summary>
        /// Gets a value indicating whether current cache is using Sqlite storage or not.
        /// </summary>
        internal bool SqliteStorage { get; private set; }

        /// <summary>
        /// Gets the <see cref="PrecisionSystem"/> which is used for coordinate conversions between
        /// cache and spatial reference coordinate systems.
        /// </summary>
        /// <value>The <see cref="PrecisionSystem"/> which is used for coordinate conversions between
        /// cache and spatial reference coordinate systems.</value>
        public PrecisionSystem PrecisionSystem
        {
            get
            {
                if (!IsOpen)
                {
                    return null;
                }
                if (_precisionSystem == null)
                {
                    // Built lazily from the native handle and dropped in Close, so it never
                    // outlives the handle it wraps.
                    _precisionSystem = new PrecisionSystem(NativeHandle);
                }
                return _precisionSystem;
            }
        }

        internal void OnFeaturesChanged(Object userState)
        {
            if (userState == null)
            {
                return;
            }
            // Any state object that is not FeaturesChangedEventArgs is ignored rather than raised
            // with the wrong payload.
            var args = userState as FeaturesChangedEventArgs;
            if (args == null)
            {
                return;
            }

            if (_featuresChanged != null)
            {
                // The field is read twice, so a handler removed between the null test and this
                // call can still leave it null here.
                _featuresChanged(this, args);
            }
        }

        internal void EnqueueTransaction(TransactionCallbackDelegate transactionCallback)
        {
            // When the cache is closed, TransactionManager returns null and this call throws
            // rather than queueing the work.
            TransactionManager.EnqueueTransaction(transactionCallback);
        }

        private TransactionManager TransactionManager
        {
            get
            {
                // With no native handle there is nothing to manage, and no manager is created that
                // Close would then have to release.
                if (NativeHandle == IntPtr.Zero)
                {
                    return null;
                }
                _transactionManagerMutex.WaitOne();
                try
                {
                    if (_transactionManager == null)
                    {
                        _transactionManager = new TransactionManager(NativeHandle);
                    }
                    return _transactionManager;
                }
                finally
                {
                    _transactionManagerMutex.ReleaseMutex();
                }
            }
        }

        /// <summary>
        /// Gets the map name defined in the server cache.
        /// </summary>
        /// <value>The map name defined in the server cache.</value>
        public string ServerMapName
        {
            get
            {
                if (NativeHandle == IntPtr.Zero)
                {
                    return String.Empty;
                }
                return NativeMethods.MobileCache_GetMapName(NativeHandle);
            }
        }

        /// <summary>
        /// Gets the cache background color.
        /// </summary>
        /// <value>The <see cref="Color"/> of the background or <see cref="Color.Empty"/> if it is not defined.</value>
        public Color BackColor
        {
            get
            {
                if (NativeHandle == IntPtr.Zero)
                {
                    return Color.Empty;
                }
                var color = new NativeMethods.CoreColor();
                NativeMethods.MobileCache_QueryDefaultBkColor(NativeHandle, color);
                return color.ToColor();
            }
        }

        /// <summary>
        /// Gets the cache checksum.
        /// </summary>
        /// <value>The checksum.</value>
        public long Checksum
        {
            get
            {
                // Unlike the properties around it, this does not check for a zero handle, so it
                // should only be read while open.
                return NativeMethods.MobileCache_GetChecksum(NativeHandle);
            }
        }

        /// <summary>
        /// Gets a value indicating whether the corresponding MobileCache object is valid and can be opened.
        /// </summary>
        /// <value><c>true</c> if this instance is valid; otherwise, <c>false</c>.</value>
        public bool IsValid
        {
            get
            {
                // Returns false in the designer so that design-time use never touches the disk or
                // the native library.
                if (Site != null && Site.DesignMode)
                {
                    return false;
                }

                if (IsOpen)
                {
                    return true;
                }

                // Close zeroes the handle before it releases the layers, so this keeps a cache
                // that is closing from counting as valid.
                if (_isClosing)
                {
                    return false;
                }

                return !String.IsNullOrEmpty(StoragePath);
            }
        }

        /// <summary>
        /// Gets a value indicating whether the mobile cache is empty or not.
        /// </summary>
        /// <value><c>true</c> if this instance is empty; otherwise, <c>false</c>.</value>
        public bool IsEmpty
        {
            get
            {
                if (Site != null && Site.DesignMode)
                {
                    return true;
                }

                if (!IsOpen)
                {
                    return true;
                }

                return NativeMethods.MobileCache_IsEmpty(NativeHandle);
            }
        }

        /// <summary>
        /// Gets a value indicating whether the cache exists or not.
        /// </summary>
        /// <value><c>true</c> if [cache exists]; otherwise, <c>false</c>.</value>
        public bool CacheExists
        {
            get
            {
                try
                {
                    // MapSchema.bin marks a cache on disk. Any exception from the path, such as a
                    // malformed StoragePath, counts as not existing.
                    return Directory.Exists(StoragePath) &&
                           File.Exists(Path.Combine(StoragePath, "MapSchema.bin"));
                }
                catch 
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Opens this instance.
        /// </summary>
        public override void Open()
        {
            // A file named sqlite.no next to the executing assembly turns SQLite storage off;
            // without it, SQLite is used.
            string fullPath =
                Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().ManifestModule.FullyQualifiedName),
                             "sqlite.no");
            bool useSqliteStorage = !File.Exists(fullPath);
            Open(useSqliteStorage);
        }

        /// <summary>
        /// Opens this instance.
        /// </summary>
        /// <param name="useSqliteStorage">true if Sqlite storage should be used, false otherwise</param>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void Open(bool useSqliteStorage)
        {
            // Atomic flag: a second Open that starts while one is still running throws instead of
            // creating a second native cache.
            if (Interlocked.CompareExchange(ref _isOpening, 1, 0) == 1)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_MobileCacheAlreadyOpening);
            }

            try
            {
                if (IsOpen)
                {
                    return;
                }

                if (!IsValid)
                {
                    throw new InvalidOperationException(Resources.InvalidOperationException_UndefinedCachePath);
                }

                if (!CacheExists)
                {
                    throw new FileNotFoundException();
                }

                try
                {
                    // The handle is set before Open returns a result, so each failure path below
                    // has to delete it again and leave IsOpen false.
                    NativeHandle = NativeMethods.MobileCache_Create(null);
                    switch (NativeMethods.MobileCache_Open(NativeHandle, StoragePath, useSqliteStorage))
                    {
                        case OpenResult.FileNotFound:
                            throw new FileNotFoundException();

                        case OpenResult.InvalidVersion:
                            throw new IOException(Resources.IOException_InvalidFileVersion);

                        case OpenResult.Failure:
                            throw new IOException(Resources.IOException_CorruptedFile);

                        // Any unlisted result is reported as a general file error; only Success
                        // falls through to the code after the switch.
                        default:
                            throw new IOException(Resources.IOException_GeneralFileException);

                        case OpenResult.Success:
                            // Success
                            break;
                    }
                }
                catch (TypeLoadException e)
                {
                    if (NativeHandle != IntPtr.Zero)
                    {
                        NativeMethods.MobileCache_Delete(NativeHandle);
                        NativeHandle = IntPtr.Zero;
                    }

                    throw new InvalidOperationException(String.Format(
                        Resources.Culture, Resources.InvalidOperationException_CantLoadNativeDll,
                        "ESRIMobileCore.dll"), e);
                }
                catch (Exception)
                {
                    if (NativeHandle != IntPtr.Zero)
                    {
                        NativeMethods.MobileCache_Delete(NativeHandle);
                        NativeHandle = IntPtr.Zero;
                    }
                    throw;
                }

                // Set only after a successful native open, so a failed open leaves the storage
                // flag as it was.
                SqliteStorage = useSqliteStorage;
                OnOpened(EventArgs.Empty);
            }
            finally
            {
                // Cleared in finally so that a thrown open, or the early return when already open,
                // still allows later Open calls.
                Interlocked.Exchange(ref _isOpening, 0);
            }
        }

        /// <summary>
        /// Deletes the cache.
        /// </summary>
        public void DeleteCache()
        {
            // Returns quietly when nothing is on disk, before the state checks, so deleting twice
            // is harmless.
            if (!CacheExists)
            {
                return;
            }
            if (!IsValid)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidMobileCacheState);
            }
            if (IsOpen)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_CannotDeleteMobileCache);
            }

            string[] fileNames = Directory.GetFiles(StoragePath);
            foreach (string fileName in fileNames)
            {
                // Only cache file types are removed. Other files in the folder are kept, and their
                // presence stops the folder from being deleted.
                if (Path.GetExtension(fileName) == ".bin" ||
                    Path.GetExtension(fileName) == ".idx" ||
                    Path.GetExtension(fileName) == ".db-journal" ||
                    Path.GetExtension(fileName) == ".db")
                {
                    File.Delete(fileName);
                }
            }

            // Delete the dir if empty
            fileNames = Directory.GetFiles(StoragePath);
            if (fileNames.Length == 0)
            {
                // The recursive delete only happens when no files are left, so it can still remove
                // subfolders.
                Directory.Delete(StoragePath, true);
            }
        }

        /// <summary>
        /// Close this instance.
        /// </summary>
        public override void Close()
        {
            // _isClosing stops re-entry from handlers of the Closing event, which is raised before
            // anything is torn down.
            if (!IsOpen || _isClosing)
            {
                return;
            }
            _isClosing = true;
            OnClosing(EventArgs.Empty);
            if (_transactionManager != null)
            {
                _transactionManager.Close();
            }
            _transactionManager = null;

            // The handle is zeroed before teardown so IsOpen reads false while layers close, and
            // it is freed only after they are done.
            IntPtr temp = NativeHandle;
            NativeHandle = IntPtr.Zero;
            _precisionSystem = null;
            // Need to free these first in case image storage is referenced in each layer
            foreach (MobileCacheLayer layer in _layers)
            {
                // Assumes every entry is a MobileCacheLayer. An entry of another type would throw
                // an InvalidCastException here.
                layer.Close();
            }
            _layers.Clear();

            // Cleared so the collections are rebuilt on the next open. Until then, the Layers and
            // FeatureLayers getters return null while the cache is closed.
            _outsideLayers = null;
            _outsideFeatureLayers = null;
            _spatialReference = null;
            _workspaces = null;
            NativeMethods.MobileCache_Delete(temp);

            SqliteStorage = false;
            _isClosing = false;
            OnClosed(EventArgs.Empty);
        }

        /// <summary>
        /// Removes the data from the cache for the specified extent.
        /// </summary>
        /// <param name="extent">The extent.</param>
        public void RemoveData(Envelope extent)
        {
            RemoveData(extent, null);
        }

        /// <summary>
        /// Removes the data from the cache for the specified extent, layers and query filter.
        /// </summary>
        /// <param name="extent">The extent.</param>
        /// <param name="mobileCacheLayers">The layers. If <c>null</c> or empty, all layers will be used.</param>
        public void RemoveData(Envelope extent, params MobileCacheLayer[] mobileCacheLayers)
        {
            if (!IsValid)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidMobileCacheState);
            }

            // A null or empty argument means all layers, and the work is handed to the IList
            // overload.
            IList<MobileCacheLayer> actualLayers = mobileCacheLayers;
            if (mobileCacheLayers == null || mobileCacheLayers.Length == 0)
            {
                actualLayers = new List<MobileCacheLayer>();
                foreach (var layer in Layers)
                {
                    actualLayers.Add(layer as MobileCacheLayer);
                }
            }
            RemoveData(extent, actualLayers);
        }

        /// <summary>
        /// Removes the data from the cache for the specified extent, layers and query filter.
        /// </summary>
        /// <param name="extent">The extent.</param>
        /// <param name="mobileCacheLayers">The layers. If <c>null</c> or empty, all layers will be used.</param>
        public void RemoveData(Envelope extent, IList<MobileCacheLayer> mobileCacheLayers)
        {
            if (!IsValid)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidMobileCacheState);
            }

            IList<MobileCacheLayer> actualLayers = mobileCacheLayers;
            if (mobileCacheLayers == null || mobileCacheLayers.Count == 0)
            {
                actualLayers = new List<MobileCacheLayer>();
                foreach (var layer in Layers)
                {
                    actualLayers.Add(layer as MobileCacheLayer);
                }
            }

            // A null extent means the whole cache extent.
            if (extent == null)
            {
                extent = GetExtent();
            }
            foreach (MobileCacheLayer mobileCacheLayer in actualLayers)
            {
                // Layers report failure by returning an exception. The first one is thrown, and
                // layers already processed keep their removals.
                Exception exception = mobileCacheLayer.RemoveData(extent);
                if (exception != null)
                {
                    throw exception;
                }
            }
        }

        /// <summary>
        /// Gets the spatial reference.
        /// </summary>
        /// <value>The spatial reference.</value>
        public override SpatialReference SpatialReference
        {
            get
            {
                if (!IsOpen)
                {
                    return null;
                }

                if (_spatialReference != null)
                {
                    return _spatialReference;
                }

                string coordinateSystem = NativeMethods.MobileCache_GetCoordinateSystem(NativeHandle);

                _spatialReference = SpatialReference.Create(coordinateSystem);

                GeoTransformation wgs84GeoTransformation = null;

                // With no geotransformation stored, the datum is taken to be WGS84 and a direct
                // transformation is used.
                int count = NativeMethods.MobileCache_GetGeoTransformationCount(NativeHandle);
                if (count == 0)
                {
                    // Assume the cache geographic coordinate system uses WGS84 as datum
                    wgs84GeoTransformation = new GeoTransformation(_spatialReference);
                    _spatialReference.Wgs84SpatialReferenceConverter =
                        new SpatialReferenceConverter(_spatialReference, wgs84GeoTransformation);
                    return _spatialReference;
                }

                // Only the first geotransformation is used.
                IntPtr geoTransformation = NativeMethods.MobileCache_GetGeoTransformation(NativeHandle, 0);
                string name = NativeMethods.GeoTransformation_GetName(geoTransformation);

                // Default value for older caches, where it is assumed to be geotransformed
                bool isGeotransformed = true;

                int paramCount = 0;
                GeoTransformationType type = GeoTransformationType.NotSupported;
                // Fills in type, flag and parameter count. The count then sizes the array that
                // QueryParameters fills.
                NativeMethods.GeoTransformation_QueryInfo(geoTransformation, ref type, ref isGeotransformed,
                                                          ref paramCount);

                var paramArray = new double[paramCount];
                NativeMethods.GeoTransformation_QueryParameters(geoTransformation, paramArray);

                // Direct needs no parameters. NotSupported leaves the transformation null, and the
                // converter still gets created below.
                if (type == GeoTransformationType.Direct)
                {
                    wgs84GeoTransformation = new GeoTransformation(_spatialReference);
                }
                else if (type != GeoTransformationType.NotSupported)
                {
                    // Create .NET WGS84 geotransformation based on SDC Mobile geotransformation settings.
                    wgs84GeoTransformation = new GeoTransformation(_spatialReference, name, type, isGeotransformed, 
                                                                   paramArray);
                }

                _spatialReference.Wgs84SpatialReferenceConverter =
                    new SpatialReferenceConverter(_spatialReference, wgs84GeoTransformation);

                return _spatialReference;
            }
        }

        internal IntPtr NativeHandle { get; private set; }

        /// <summary>
        /// Gets the workspaces.
        /// </summary>
        /// <value>The workspaces.</value>
        public IList<Workspace> Workspaces
        {
            get
            {
                if (!IsOpen)
                {
                    return null;
                }
                if (_workspaces == null)
                {
                    var workspaceCount = NativeMethods.MobileCache_GetWorkspaceCount(NativeHandle);
                    // Built once per open and indexed by native position. Like the layer
                    // collections, Close clears it.
                    _workspaces = new List<Workspace>(workspaceCount);
                    for (int index = 0; index < workspaceCount; index++)
                    {
                        _workspaces.Add(new Workspace(this, index));
                    }
                }
                return _workspaces;
            }
        }

        /// <summary>
        /// Gets the cache version.
        /// </summary>
        /// <value>The cache version.</value>
        public CacheVersion CacheVersion
        {
            get
            {
                if (IsOpen)
                {
                    // The native schema number is cast straight to the enum, so the enum values
                    // have to match the native numbering.
                    return (CacheVersion)NativeMethods.MobileCache_GetSchemaVersion(NativeHandle);
                }
                return Mobile.MobileServices.CacheVersion.None;
            }
        }

        /// <summary>
        /// Gets the extent of the cache
        /// </summary>
        /// <value>The extent.</value>
        public override Envelope GetExtent()
        {
            if (!IsOpen)
            {
                return null;
            }
            var extent = new Envelope();
            NativeMethods.MobileCache_QueryFullExtent(NativeHandle, extent);
            return extent;
        }

        /// <summary>
        /// Gets the initial extent of the cache
        /// </summary>
        /// <returns>The initial extent.</returns>
        public override Envelope GetInitialExtent()
        {
            if (!IsOpen)
            {
                return null;
            }
            var extent = new Envelope();
            NativeMethods.MobileCache_QueryInitialExtent(NativeHandle, extent);
            return extent;
        }

        /// <summary>
        /// Gets or sets the holding place for the MobileCache object.
        /// </summary>
        /// <value>The storage path.</value>
        [DefaultValue("")]
        public string StoragePath
        {
            get
            {
                return _storagePath;
            }
            set
            {
                if (IsOpen)
                {
                    throw new InvalidOperationException(Resources.InvalidOperationException_CantChangePropertiesWhenOpened);
                }
                _storagePath = value;
                if (Site != null && Site.DesignMode)
                {
                    return;
                }
                // Runs even for a null or empty value, so the raw value stays stored whenever no
                // keyword matches.
                ReplaceSpecialFolderInStoragePath(value);
            }
        }

        // Replace special folders in path with actual keywords.
        // Use "%storagecard%, %temporary%, %temp%, %applicationdata%, %personal% or %application%"
        // as a prefix in StoragePath to use them.
        private void ReplaceSpecialFolderInStoragePath(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return;
            }

            string specialFolder;
            const string storageCard = "%storagecard%";
            // The keyword checks above compare after lower-casing, but the %personal% and
            // %application% checks below are case-sensitive. Order matters because %temp% is a
            // prefix of %temporary%, so %temporary% must be tested first.
            if (value.ToLower().StartsWith(storageCard))
            {
                // Get first storage card or use root.
                var storageCards = WindowsApi.GetStorageCardNames();
                if (storageCards == null || storageCards.Count == 0)
                {
                    // Falls back to the root of the current drive when no storage card is found.
                    specialFolder = Path.DirectorySeparatorChar.ToString();
                }
                else
                {
                    specialFolder = Path.Combine(Path.DirectorySeparatorChar.ToString(), storageCards[0]);
                }
                _storagePath = ReplaceKeywordByPath(value, storageCard, specialFolder);
                return;
            }

            const string temporary = "%temporary%";
            if (value.ToLower().StartsWith(temporary))
            {
                _storagePath = ReplaceKeywordByPath(value, temporary, Path.GetTempPath());
                return;
            }

            const string temp = "%temp%";
            if (value.ToLower().StartsWith(temp))
            {
                _storagePath = ReplaceKeywordByPath(value, temp, Path.GetTempPath());
                return;
            }

            const string applicationData = "%applicationdata%";
            if (value.ToLower().StartsWith(applicationData))
            {
                _storagePath = ReplaceKeywordByPath(value, applicationData,
                                                    Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));
                return;
            }

            const string personal = "%personal%";
            if (value.StartsWith(personal))
            {
                _storagePath = ReplaceKeywordByPath(value, personal,
                                                    Environment.GetFolderPath(Environment.SpecialFolder.Personal));
                return;
            }

            const string application = "%application%";
            if (value.StartsWith(application))
            {
                _storagePath = ReplaceKeywordByPath(value, application,
                                                    Path.GetDirectoryName(
                                                        Assembly.GetExecutingAssembly().ManifestModule.
                                                            FullyQualifiedName));
            }
        }

        private string ReplaceKeywordByPath(string value, string keyword, string path)
        {
            string remainedPath = string.Empty;
            // Keeps only the text after the keyword, without leading separators. For example,
            // "%temp%\\data" becomes Path.Combine(tempPath, "data").
            if (keyword.Length + 1 <= value.Length)
            {
                remainedPath = value.Substring(keyword.Length).TrimStart(Path.DirectorySeparatorChar);
            }
            return Path.Combine(path, remainedPath);
        }

        /// <summary>
        /// Determines whether this instance is opened.
        /// </summary>
        /// <returns>
        /// 	<c>true</c> if this instance is open; otherwise, <c>false</c>.
        /// </returns>
        public override bool IsOpen
        {
            get
            {
                return NativeHandle != IntPtr.Zero;
            }
        }

        /// <summary>
        /// Gets the layers.
        /// </summary>
        /// <value>The layers.</value>
        /// <remarks>
        /// See the Layers Programming Topics in the Mobile SDK Help for performance considerations.
        /// </remarks>
        public override ReadOnlyLayerCollection Layers
        {
            get
            {
                if (!IsOpen)
                {
                    return _outsideLayers;
                }
                if (_outsideLayers == null)
                {
                    // Layers are built only once. InitializeLayerCollection skips the work when
                    // _layers is already filled, and Close empties it.
                    InitializeLayerCollection();
                    _outsideLayers = new ReadOnlyLayerCollection(_layers);
                }
                return _outsideLayers;
            }
        }

        /// <summary>
        /// Gets the feature layers.
        /// </summary>
        /// <value>The feature layers.</value>
        public ReadOnlyFeatureLayerCollection FeatureLayers
        {
            get
            {
                if (!IsOpen)
                {
                    return _outsideFeatureLayers;
                }
                if (_outsideFeatureLayers == null)
                {
                    InitializeLayerCollection();
                    var featureLayers = new List<FeatureLayer>();
                    foreach (Layer layer in _layers)
                    {
                        var featureLayer = layer as FeatureLayer;
                        if (featureLayer != null)
                        {
                            featureLayers.Add(featureLayer);
                        }
                    }
                    _outsideFeatureLayers = new ReadOnlyFeatureLayerCollection(featureLayers);
                }
                return _outsideFeatureLayers;
            }
        }

        private void InitializeLayerCollection()
        {
            // A non-empty list means the layers were already loaded for this open, so the native
            // layers are not wrapped twice.
            if (_layers.Count != 0)
            {
                return;
            }

            var layerCount = NativeMethods.MobileCache_GetLayerCount(NativeHandle);
            for (var i = 0; i < layerCount; i++)
            {
                var layerHandle = NativeMethods.MobileCache_GetLayer(NativeHandle, i);
                var layerType = NativeMethods.Layer_GetLayerType(layerHandle);
                // Layer types other than these three are skipped, so list indexes can differ from
                // native layer indexes.
                switch (layerType)
                {
                    case LayerType.Feature:
                        _layers.Add(new FeatureLayer(this, layerHandle));
                        break;

                    case LayerType.Annotation:
                        _layers.Add(new AnnotationLayer(this, layerHandle));
                        break;

                    case LayerType.Raster:
                        _layers.Add(new RasterLayer(this, layerHandle));
                        break;
                }
            }
        }

        private DataTable CreateVersionTable()
        {
            var versionTable = new DataTable("Versions", Namespace);
            var primaryKey = versionTable.Columns.Add("FeatureLayerName", typeof (string));
            versionTable.Columns.Add("VersionName", typeof (string));
            // Keyed on layer name, so each layer can have at most one version row.
            versionTable.PrimaryKey = new[] {primaryKey};
            return versionTable;
        }

        /// <summary>
        /// Reads the DiffGram
        /// </summary>
        /// <param name="stream">The stream.</param>
        /// <exception cref="InvalidOperationException">Edits were performed while current version was different from the version in the DiffGram.</exception>
        public void ReadDiffGram(Stream stream)
        {
            ReadDiffGram(stream, false);
        }

        /// <summary>
        /// Reads the DiffGram with ability to ignore change of version in Diffgram.
        /// </summary>
        /// <param name="stream">The stream.</param>
        /// <param name="ignoreVersionChange">true to ignore the version change in Diffgram; otherwise, false. If <paramref name="ignoreVersionChange"/>
        /// is <c>false</c>, an exception will be thrown if the versions being committed are different from what the local data is edited against.</param>
        /// <exception cref="InvalidOperationException"><paramref name="ignoreVersionChange"/> is  <c>false</c> and <c>EditState</c> is not
        /// <c>EditState.Unmodified</c>.</exception>
        public void ReadDiffGram(Stream stream, bool ignoreVersionChange)
        {
            // Only editable feature layers get a table. DiffGram rows for other layers find no
            // table to match.
            var diffGramDataSet = new DataSet();
            foreach (Layer layer in Layers)
            {
                var featureLayer = layer as FeatureLayer;
                if (featureLayer == null)
                {
                    continue;
                }
                if (featureLayer.AllowNew || featureLayer.AllowModify)
                {
                    diffGramDataSet.Tables.Add(featureLayer.GetDataTable());
                }
            }

            DataTable layerVersionTable = CreateVersionTable();
            diffGramDataSet.Tables.Add(layerVersionTable);
            // Read in DiffGram mode, which keeps original and current values in the tables added
            // above.
            diffGramDataSet.ReadXml(stream, XmlReadMode.DiffGram);
            if (!diffGramDataSet.HasChanges())
            {
                return;
            }

            if (!ignoreVersionChange)
            {
                // Check all layers first
                foreach (DataRow row in layerVersionTable.Rows)
                {
                    var layerName = row[0] as string;
                    var versionName = row[1] as string;

                    var layer = Layers[layerName] as FeatureLayer;
                    if (layer == null)
                    {
                        continue;
                    }

                    if (String.Compare(layer.VersionName, versionName, true, CultureInfo.InvariantCulture) != 0)
                    {
                        if (layer.HasEdits)
                        {
                            throw new InvalidOperationException(Resources.InvalidOperationException_CannotChangeVersion);
                        }
                    }
                }

                // Change versions if no exception has been thrown
                foreach (DataRow row in layerVersionTable.Rows)
                {
                    var layerName = row[0] as string;
                    var versionName = row[1] as string;
                    
                    var layer = Layers[layerName] as FeatureLayer;

                    if (layer != null && String.Compare(layer.VersionName, versionName, true, CultureInfo.InvariantCulture) != 0)
                    {
                        layer.ChangeVersionName(versionName);
                    }
                }
            }

            // Add changes
            foreach (DataTable layerDataTable in diffGramDataSet.Tables)
            {
                var featureDataTable = layerDataTable as FeatureDataTable;
                if (featureDataTable == null)
                {
                    continue;
                }
                var diffGramTransaction = new DiffGramTransaction(featureDataTable);
                diffGramTransaction.Execute();
            }
        }

        /// <summary>
        /// Writes all the edits to a DiffGram with filtering by feature layers
        /// </summary>
        /// <param name="stream">The stream.</param>
        /// <param name="featureLayers">The feature layers.</param>
        public bool WriteDiffGram(Stream stream, params FeatureLayer[] featureLayers)
        {
            // The DataSet is named after the server map, so the XML root depends on ServerMapName.
            var diffGramDataSet = new DataSet(ServerMapName);
            diffGramDataSet.Namespace = Namespace;

            IList<FeatureLayer> actualLayers = featureLayers;
            if (featureLayers == null || featureLayers.Length == 0)
            {
                actualLayers = new List<FeatureLayer>();
                foreach (var layer in Layers)
                {
                    var featureLayer = layer as FeatureLayer;
                    if (featureLayer != null)
                    {
                        actualLayers.Add(featureLayer);
                    }
                }
            }

            var layerVersionInfoTable = CreateVersionTable();
            foreach (FeatureLayer featureLayer in actualLayers)
            {
                if (!featureLayer.HasEdits)
                {
                    continue;
                }
                // A version row is written only for versioned layers that have edits.
                if (featureLayer.IsVersioned)
                {
                    DataRow versionInfoRow = layerVersionInfoTable.NewRow();
                    versionInfoRow[0] = featureLayer.Name;
                    versionInfoRow[1] = featureLayer.VersionName;
                    layerVersionInfoTable.Rows.Add(versionInfoRow);
                }

                // The rows are built in a fixed order. Deleted features are loaded and then marked
                // deleted. Modified features are loaded as originals and then upserted with
                // current values, so they show as modified. Added features are upserted last, so
                // they show as new.
                FeatureDataTable featureLayerDataTable = featureLayer.GetDataTable();
                featureLayerDataTable.BeginLoadData();
                using (FeatureDataReader reader = featureLayer.GetDataReader(null, EditState.Deleted, null))
                {
                    featureLayerDataTable.Load(reader);
                }
                featureLayerDataTable.EndLoadData();
                foreach (DataRow row in featureLayerDataTable.Rows)
                {
                    row.Delete();
                }

                // Load modified original
                var fids = new List<int>();
                using (FeatureDataReader reader = featureLayer.GetDataReader(null, EditState.Modified,
                                                                             featureLayer.FidColumnName))
                {
                    while (reader.Read())
                    {
                        fids.Add(reader.GetFid());
                    }
                }
                featureLayerDataTable.BeginLoadData();
                using (FeatureDataReader reader = featureLayer.GetDataReader(new QueryFilter(fids), EditState.Original
                                                                             , null))
                {
                    featureLayerDataTable.Load(reader);
                }

                using (FeatureDataReader reader = featureLayer.GetDataReader(new QueryFilter(fids), EditState.Modified,
                                                                             null))
                {
                    featureLayerDataTable.Load(reader, LoadOption.Upsert);
                }
                featureLayerDataTable.EndLoadData();

                // Any row errors left by the loads are cleared so the DiffGram is written without
                // row error information.
                foreach (DataRow row in featureLayerDataTable.Rows)
                {
                    row.ClearErrors();
                }

                featureLayerDataTable.BeginLoadData();
                using (FeatureDataReader reader = featureLayer.GetDataReader(null, EditState.Added, null))
                {
                    featureLayerDataTable.Load(reader, LoadOption.Upsert);
                }
                featureLayerDataTable.EndLoadData();

                diffGramDataSet.Tables.Add(featureLayerDataTable);
            }

            // Reports whether any layer had edits. It is taken before the version table is added,
            // so that table does not count.
            bool success = diffGramDataSet.Tables.Count != 0;
            diffGramDataSet.Tables.Add(layerVersionInfoTable);
            diffGramDataSet.WriteXml(stream, XmlWriteMode.DiffGram);
            return success;
        }

        /// <summary>
        /// Gets or sets quality of a snapshot provided by <see cref="DataSource.GetSnapshot"/> function.
        /// </summary>
        /// <value>The quality of raster datasets.</value>
        /// <remarks>When set to <see cref="DataSource.ImageQuality.System"/>, the quality is determined by levels of details of the rasters within the cache.</remarks>
        [Obsolete]
        public int RasterQuality { get; set; }

        /// <summary>
        /// Get recommended swatch size for the symbol.
        /// </summary>
        /// <returns>The recommended swatch size</returns>
        public override Size GetRecommendedSwatchSize()
        {
            var recommendedSize = Size.Empty;
            int count = Layers.Count;
            for (int i = 0; i < count; i++)
            {
                var featureLayer = Layers[i] as FeatureLayer;
                if (featureLayer == null)
                {
                    continue;
                }
                Size symbolSize = featureLayer.Renderer.GetRecommendedSwatchSize();
                if (symbolSize.Width > recommendedSize.Width)
                {
                    recommendedSize.Width = symbolSize.Width;
                }
                if (symbolSize.Height > recommendedSize.Height)
                {
                    recommendedSize.Height = symbolSize.Height;
                }
            }
            return recommendedSize;
        }

        internal byte GetCorrectedRequestCode(ServerRequestCode requestCode)
        {
            // For 9.3.0 caches only these requests are allowed, and each code is shifted down by
            // 8. Any other request throws.
            if (CacheVersion == CacheVersion.Version930)
            {
                switch (requestCode)
                {
                    case ServerRequestCode.DownloadFeatures:
                    case ServerRequestCode.GetRasterTiles:
                    case ServerRequestCode.CreateVersion:
                    case ServerRequestCode.CloseVersion:
                    case ServerRequestCode.UploadFeatures:
                    case ServerRequestCode.GetFeatureCount:
                        return (byte)(requestCode - 8); // Version 9.3
                    default:
                        // Unsupported 2.x request.
                        throw new InvalidOperationException("Unsupported request.");
                }
            }
            // Not supported in v9.2
            if (CacheVersion < CacheVersion.Version931 && requestCode == ServerRequestCode.DownloadFeatures)
            {
                // Caches older than 9.3.1 use a DownloadFeatures code 2 higher.
                return (byte)(requestCode + 2); // Version 9.2
            }
            return (byte)requestCode;
        }

        internal void WriteRequestHeader(ServerRequestCode requestCode, BinaryWriter binaryWriter)
        {
            // Request code
            binaryWriter.Write(GetCorrectedRequestCode(requestCode));

            // Version of the cache (might've been opened from a different version).
            if (CacheVersion > CacheVersion.Version920) // Version >= 9.3
            {
                binaryWriter.Write((int)CacheVersion);
            }

            bool isChecksumUsed = true;
            // After 9.2.1, these requests send a zero in place of the checksum.
            if (CacheVersion > CacheVersion.Version921)
            {
                switch (requestCode)
                {
                    case ServerRequestCode.DownloadFeatures:
                    case ServerRequestCode.CreateVersion:
                    case ServerRequestCode.CloseVersion:
                    case ServerRequestCode.UploadFeatures:
                    case ServerRequestCode.GetFeatureCount:
                        isChecksumUsed = false;
                        break;
                }
            }

            if (!isChecksumUsed)
            {
                // 0x00 is an int literal, so this writes four zero bytes, the same width as the
                // uint checksum.
                binaryWriter.Write(0x00);
            }
            else
            {
                binaryWriter.Write((uint)Checksum);
            }

            // The coordinate system string is sent only after 9.2.1. SpatialReference is null when
            // the cache is closed.
            if (CacheVersion > CacheVersion.Version921)
            {
                binaryWriter.Write((SpatialReference.CoordinateSystemString));
            }
        }

        internal void WritePrecisionSystem(BinaryWriter binaryWriter)
        {
            // Older caches send no precision data, so the server must read according to the same
            // version rule.
            if (CacheVersion < CacheVersion.Version931)
            {
                return;
            }
            binaryWriter.Write(PrecisionSystem.XYScale);
            GetExtent().WriteBinary(binaryWriter);
        }

        internal void WriteSpatialFilter(QueryFilter filter, BinaryWriter binaryWriter)
        {
            WritePrecisionSystem(binaryWriter);
            filter.WriteBinary(binaryWriter);
        }

        /// <summary>
        /// Release all unmanaged/managed memory.
        /// </summary>
        /// <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!_disposed)
                {
                    _disposed = true;

                    if (disposing)
                    {
                        // Close runs while the handle is still set, so layers and the transaction
                        // manager are released before the mutex they rely on is closed.
                        Close();
                        // Dispose managed Resources
                        if (_transactionManagerMutex != null)
                        {
                            _transactionManagerMutex.Close();
                        }
                        _transactionManagerMutex = null;
                        Interlocked.Exchange(ref _isOpening, 0);
                    }
                    // Free up underlying objects
                    if (NativeHandle != IntPtr.Zero)
                    {
                        NativeMethods.MobileCache_Delete(NativeHandle);
                        NativeHandle = IntPtr.Zero;
                    }
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }
    }
}
