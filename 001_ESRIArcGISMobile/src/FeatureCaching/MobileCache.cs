using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.FeatureCaching.Transactions;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Native;
using ESRI.ArcGIS.Mobile.Properties;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
	/// <summary>
	/// Represents a cache of features. Each feature has a well-defined geometry and schema.
	/// </summary>
	[DesignerCategory("code")]
	public class MobileCache : Component
	{
		/// <summary>
		/// Occurs after the mobile cache has been opened.
		/// </summary>
		public event EventHandler Opened;

		/// <summary>
		/// Occurs before the mobile cache is closed.
		/// </summary>
		public event EventHandler Closing;

		internal event EventHandler<DataChangedEventArgs> DataChanged;

		internal event EventHandler DataSynchronizationStarted;

		internal event EventHandler DataSynchronizationFinished;

		/// <summary>
		/// Occurs after the mobile cache is closed.
		/// </summary>
		public event EventHandler Closed;

		internal event EventHandler InternalOpened;

		/// <summary>
		/// Occurs when features of the mobile cache have changed.
		/// </summary>
		public event EventHandler<FeaturesChangedEventArgs> FeaturesChanged;

		#region Private fields

		/// <summary>
		/// Populated lazily by InitializeLayerCollection while open; cleared on Close so the next
		/// open rebuilds it from the native cache.
		/// </summary>
		private readonly List<FeatureSource> _featureSources = new List<FeatureSource>();

		/// <summary>
		/// Counts feature sources currently synchronizing, so the cache-level started and finished
		/// events fire once for the outermost pair.
		/// </summary>
		private int _synchronizationRefCount;

		private string _storagePath = "";

		/// <summary>
		/// Guards lazy creation of the transaction manager, so concurrent callers share one
		/// instance.
		/// </summary>
		private Mutex _transactionManagerMutex = new Mutex();

		private ReadOnlyFeatureSourceCollection _outsideFeatureSources;

		private bool _isClosing;

		/// <summary>
		/// An int rather than a bool so Interlocked can test and set it; 1 means an Open call is in
		/// progress.
		/// </summary>
		private int _isOpening;

		private bool _disposed;

		#endregion

		#region Constructors
		/// <summary>
		/// Initializes a new instance of the <see cref="MobileCache"/> class.
		/// </summary>
		public MobileCache()
		{
			Schema = new MobileCacheSchema(this);
		}
		/// <summary>
		/// Initializes a new instance of the <see cref="MobileCache"/> class.
		/// </summary>
		/// <param name="cacheStoragePath">The cache storage path.</param>
		public MobileCache(string cacheStoragePath) : this()
		{
			StoragePath = cacheStoragePath;
		}
        /// <summary>
        /// Initializes a new instance of the <see cref="MobileCache"/> class.
        /// </summary>
        /// <param name="container">The container.</param>
		public MobileCache(IContainer container) : this()
        {
            if (container == null) throw new ArgumentNullException("container");

            container.Add(this);
        }
		#endregion

		#region Public properties

		/// <summary>
		/// Gets the background color.
		/// </summary>
		/// <value>The background color.</value>
		public Color BackgroundColor
		{
			get
			{
				return Schema.BackgroundColor;
			}
		}
		/// <summary>
		/// Gets the checksum.
		/// </summary>
		/// <value>The checksum.</value>
		public long Checksum
		{
			get
			{
				return Schema.Checksum;
			}
		}
		/// <summary>
		/// Gets the full extent.
		/// </summary>
		/// <value>The full extent.</value>
		public Envelope FullExtent
		{
			get
			{
				return Schema.FullExtent;
			}
		}
		/// <summary>
		/// Gets the initial extent.
		/// </summary>
		/// <value>The initial extent.</value>
		public Envelope InitialExtent
		{
			get
			{
				return Schema.InitialExtent;
			}
		}
		/// <summary>
		/// Gets the precision system.
		/// </summary>
		/// <value>The precision system.</value>
		public PrecisionSystem PrecisionSystem
		{
			get
			{
				return Schema.PrecisionSystem;
			}
		}
		/// <summary>
		/// Gets the name of the map the cache originated from.
		/// </summary>
		/// <value>The server map name.</value>
		public string ServerMapName
		{
			get
			{
				return Schema.ServerMapName;
			}
		}
		/// <summary>
		/// Gets the spatial reference.
		/// </summary>
		/// <value>The spatial reference.</value>
		public SpatialReference SpatialReference
		{
			get
			{
				return Schema.SpatialReference;
			}
		}
		/// <summary>
		/// Gets the version.
		/// </summary>
		/// <value>The version.</value>
		public CacheVersion Version
		{
			get
			{
				return Schema.Version;
			}
		}
		/// <summary>
		/// Gets the workspaces.
		/// </summary>
		/// <value>The workspaces.</value>
		public IList<Workspace> Workspaces
		{
			get
			{
				return Schema.Workspaces;
			}
		}
		#endregion

		#region Internal methods

		/// <summary>
		/// Ignores null or non-FeaturesChangedEventArgs state, so the event only ever carries typed
		/// arguments.
		/// </summary>
		internal void OnFeaturesChanged(object userState)
		{
			if (userState == null)
				return;
			FeaturesChangedEventArgs args = userState as FeaturesChangedEventArgs;
			if (args is null)
				return;
			
			if (this.FeaturesChanged != null)
				this.FeaturesChanged(this, args);
		}

		internal void EnqueueTransaction(TransactionCallbackDelegate transactionCallback)
		{
			TransactionManager.EnqueueTransaction(transactionCallback);
		}

		/// <summary>
		/// Returns null while closed, so EnqueueTransaction on a closed cache fails on the null
		/// manager.
		/// </summary>
		private TransactionManager TransactionManager
		{
			get
			{
				if (!IsOpen)
					return null;
				_transactionManagerMutex.WaitOne();
				try
				{
					// Created on first use with the current native handle; Close disposes and
					// nulls it so a reopened cache gets a fresh one.
					if (_transactionManager is null)
						_transactionManager = new TransactionManager(NativeHandle);
					return _transactionManager;
				}
				finally
				{
					_transactionManagerMutex.ReleaseMutex();
				}
			}
		}

		private TransactionManager _transactionManager;

		#endregion

		/// <summary>
		/// Gets a value indicating whether this instance is valid.
		/// </summary>
		/// <value><c>true</c> if this instance is valid; otherwise, <c>false</c>.</value>
		public bool IsValid
		{
			get
			{
				// Design-time instances are never valid, so they never open or touch the native
				// cache.
				if (Site != null && Site.DesignMode)
					return false;
				if (IsOpen)
					return true;
				if (_isClosing)
					return false;
				// A closed cache is still valid when a storage path is set, which lets Open and
				// DeleteCache proceed.
				return !string.IsNullOrEmpty(StoragePath);
			}
		}

        /// <summary>
        /// Gets the XML namespace used for the diff grams.
        /// </summary>
		[EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
		public static string Namespace
		{
            get
            {
                return "http://www.esri.com/schemas/ArcGIS/9.3";
            }
		}

		/// <summary>
		/// Gets a value indicating whether this cache contains data.
		/// </summary>
		/// <value><c>true</c> if this cache is empty; otherwise, <c>false</c>.</value>
		public bool IsEmpty
		{
			get
			{
				if (Site != null && Site.DesignMode)
					return true;
				if (!IsOpen)
					return true;
				// Design mode and a closed cache both report empty without calling into native
				// code.
				return NativeMethods.MobileCache_IsEmpty(NativeHandle);
			}
		}
		/// <summary>
		/// Gets a value indicating whether the cache physically exists (Based on the StoragePath).
		/// </summary>
		/// <value><c>true</c> if [cache exists]; otherwise, <c>false</c>.</value>
		public bool CacheExists
		{
			get
			{
				try
				{
					// The cache counts as existing only when the folder holds MapSchema.bin; any
					// I/O error is treated as absent.
					return Directory.Exists(StoragePath) && File.Exists(Path.Combine(StoragePath, "MapSchema.bin"));
				}
				catch
				{
					return false;
				}
			}
		}
		/// <summary>
		/// Opens a MobileCache database.
		/// </summary>
		public void Open()
		{
			// Atomically claims the opening flag; a second concurrent Open throws instead of
			// waiting, and the finally block always clears it.
			if (Interlocked.CompareExchange(ref _isOpening, 1, 0) == 1)
				throw new InvalidOperationException(Resources.InvalidOperationException_MobileCacheAlreadyOpening);
			try
			{
				// Opening an already open cache is a no-op.
				if (IsOpen)
					return;
				if (!IsValid)
					throw new InvalidOperationException(Resources.InvalidOperationException_UndefinedCachePath);
				if (!CacheExists)
					throw new FileNotFoundException();
				try
				{
					// The handle is stored before Open is checked, so the catch blocks can release
					// it through IsOpen on any failure result.
					NativeHandle = NativeMethods.MobileCache_Create();
					switch (NativeMethods.MobileCache_Open(NativeHandle, StoragePath))
					{
						case OpenResult.FileNotFound:
							throw new FileNotFoundException();
						case OpenResult.InvalidVersion:
							throw new IOException(Resources.IOException_InvalidFileVersion);
						case OpenResult.Failure:
							throw new IOException(Resources.IOException_CorruptedFile);
						default:
							// Any unrecognized result is treated as a general file error; only
							// Success falls through.
							throw new IOException(Resources.IOException_GeneralFileException);
						case OpenResult.Success:
							break;
					}
				}
				catch (TypeLoadException typeLoadException)
				{
					// A TypeLoadException means the native library could not be loaded; the partly
					// created handle is released and reset so IsOpen stays false.
					if (IsOpen)
					{
						NativeMethods.MobileCache_Release(NativeHandle);
						NativeHandle = IntPtr.Zero;
					}
                    throw new InvalidOperationException(String.Format(Resources.Culture, Resources.InvalidOperationException_CantLoadNativeDll, "ESRIMobileCore.dll"), typeLoadException);
				}
				catch (Exception)
				{
					if (IsOpen)
					{
						NativeMethods.MobileCache_Release(NativeHandle);
						NativeHandle = IntPtr.Zero;
					}
					throw;
				}
				// The schema is notified before the Opened handlers run, so handlers see loaded
				// schema data.
				Schema.OnMobileCacheOpened();
				OnOpened(EventArgs.Empty);
			}
			finally
			{
				Interlocked.Exchange(ref _isOpening, 0);
			}
		}
		/// <summary>
		/// Raises the <see cref="E:Opened"/> event.
		/// </summary>
		/// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
		private void OnOpened(EventArgs e)
		{
			if (Opened != null)
				Opened(this, e);
			// Public subscribers run before internal ones.
			if (InternalOpened != null)
				InternalOpened(this, e);
		}
		/// <summary>
		/// Raises the <see cref="E:Closed"/> event.
		/// </summary>
		/// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
		protected virtual void OnClosed(EventArgs e)
		{
			if (Closed != null)
				Closed(this, e);
		}
		/// <summary>
		/// Raises the <see cref="E:Closing"/> event.
		/// </summary>
		/// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
		protected virtual void OnClosing(EventArgs e)
		{
			if (Closing != null)
				Closing(this, e);
		}
		/// <summary>
		/// Deletes the cache.
		/// </summary>
		public void DeleteCache()
		{
			// Deleting a cache that does not exist is a silent no-op.
			if (!CacheExists) return;

			if (!IsValid)
				throw new InvalidOperationException(Resources.InvalidOperationException_InvalidMobileCacheState);
			// The files are held by the native cache while open, so it must be closed first.
			if (IsOpen)
				throw new InvalidOperationException(Resources.InvalidOperationException_CannotDeleteMobileCache);

			// Captured before the attachment folders are removed; only these top-level files are
			// deleted below.
			string[] files = Directory.GetFiles(StoragePath);

			if (Directory.Exists(StoragePath + @"\Attachments"))
			{
				// Attachment subfolders are emptied first because Directory.Delete without
				// recursion fails on a non-empty folder.
				string[] directories = Directory.GetDirectories(StoragePath + @"\Attachments");
				foreach (string directory in directories)
				{
					string[] fils = Directory.GetFiles(directory);
					foreach (string file in fils)
					{
						File.Delete(file);
					}
					Directory.Delete(directory);
				}
				
				// Then every remaining subfolder of the storage path, including Attachments
				// itself, is deleted; this throws if any is still non-empty.
				string[] folders = Directory.GetDirectories(StoragePath);
				foreach (string folder in folders)
				{
					Directory.Delete(folder);
				}
			}

			foreach (string file in files)
			{
				// Only cache file types are deleted, so unrelated files stay in the folder.
				if ((Path.GetExtension(file) != ".bin") && (Path.GetExtension(file) != ".idx") && (Path.GetExtension(file) != ".db-journal") && (Path.GetExtension(file) != ".db"))
					continue;
				File.Delete(file);
			}
			files = Directory.GetFiles(StoragePath);
			// The folder itself is removed only when nothing else is left in it.
			if (files.Length == 0)
				Directory.Delete(StoragePath, true);
		}
		/// <summary>
		/// Closes the cache.
		/// </summary>
		public void Close()
		{
			// Guards against re-entry from a Closing or Closed handler that calls Close again.
			if (!IsOpen || _isClosing)
				return;
			_isClosing = true;
			// Closing handlers run while the cache is still open, so they can still read its data.
			OnClosing(EventArgs.Empty);
			Schema.OnMobileCacheClosing();
			if (_transactionManager != null)
				_transactionManager.Dispose();
			_transactionManager = null;
			// The handle is cleared before feature sources close, so IsOpen is false for them,
			// while the saved copy is still closed and released natively below.
			IntPtr nativeHandle = NativeHandle;
			NativeHandle = IntPtr.Zero;
			foreach (FeatureSource featureSource in _featureSources)
			{
				// Handlers are detached before closing so a source's final events do not reach
				// this closed cache.
				featureSource.DataSynchronizationStarted -= OnDataSynchronizationStarted;
				featureSource.DataSynchronizationFinished -= OnDataSynchronizationFinished;
				featureSource.DataChanged -= OnDataChanged;
				featureSource.Close();
			}
			_featureSources.Clear();
			// Forces FeatureSources to be rebuilt from native data after the next Open.
			_outsideFeatureSources = null;
			NativeMethods.MobileCache_Close(nativeHandle);
			NativeMethods.MobileCache_Release(nativeHandle);
			NativeHandle = IntPtr.Zero;
			_isClosing = false;
			OnClosed(EventArgs.Empty);
		}
        /// <summary>
        /// Removes data cached for all feature sources within the specified envelope.
        /// </summary>
        /// <param name="extent">The extent.</param>
		public void RemoveData(Envelope extent)
		{
			RemoveData(extent, (FeatureSource[])null);
		}
        /// <summary>
        /// Removes data cached for a specified set of feature sources within the specified envelope.
        /// </summary>
        /// <param name="extent">The extent.</param>
        /// <param name="featureSources">The feature sources.</param>
        public void RemoveData(Envelope extent, params FeatureSource[] featureSources)
		{
            if (!IsValid)
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidMobileCacheState);

			IList<FeatureSource> featureSourcesList = featureSources;
			// A null or empty array means all feature sources.
			if (featureSources is null || featureSources.Length == 0)
				featureSourcesList = FeatureSources;
			RemoveData(extent, featureSourcesList);
		}
        /// <summary>
        /// Removes data cached for a specified set of feature sources within the specified envelope.
        /// </summary>
        /// <param name="extent">The extent.</param>
        /// <param name="featureSources">The feature sources.</param>
        public void RemoveData(Envelope extent, IList<FeatureSource> featureSources)
		{
			if (!IsValid)
				throw new InvalidOperationException(Resources.InvalidOperationException_InvalidMobileCacheState);

			IList<FeatureSource> sources = featureSources;
			if (featureSources == null || featureSources.Count == 0)
				sources = FeatureSources;
			// A null extent means the whole cache's full extent.
			if (extent is null)
				extent = Schema.FullExtent;
			foreach (FeatureSource featureSource in sources)
			{
				// The first source that fails stops the loop; sources already handled keep their
				// removals.
				Exception deleteFeaturesError = featureSource.RemoveFeatures(extent);
				if (deleteFeaturesError != null)
					throw deleteFeaturesError;
			}
		}

		internal IntPtr NativeHandle { get; private set; }

		/// <summary>
		/// Gets or sets the storage path.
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
				// Changing the path of an open cache would mismatch the native handle, so it is
				// refused.
				if (IsOpen)
					throw new InvalidOperationException(Resources.InvalidOperationException_CantChangePropertiesWhenOpened);
				_storagePath = value;
				// At design time the path is stored literally so the designer keeps the keyword
				// form.
				if (Site != null && Site.DesignMode)
					return;
				ReplaceSpecialFolderInStoragePath(value);
			}
		}

		private void ReplaceSpecialFolderInStoragePath(string value)
		{
			if (string.IsNullOrEmpty(value))
				return;

			string keyword = "%storagecard%";
			// Keywords are matched case-insensitively as a prefix, except %personal% and
			// %application% further down, which are case-sensitive.
			if (value.ToLower().StartsWith(keyword))
			{
				IList<string> list = WindowsApi.GetStorageCardNames();
				string path;
				// Without a storage card the keyword resolves to the root folder.
				if (list is null || list.Count == 0)
				{
					path = "" + "\\";
				}
				else
				{
					path = "" + System.IO.Path.Combine("\\", list[0]);
				}
				_storagePath = ReplaceKeywordByPath(value, keyword, path);
				return;
			}
			keyword = "%temporary%";
			if (value.ToLower().StartsWith(keyword))
			{
				_storagePath = ReplaceKeywordByPath(value, keyword, System.IO.Path.GetTempPath());
				return;
			}
			// Checked after %temporary%, which also starts with "%temp", so the longer keyword
			// wins.
			keyword = "%temp%";
			if (value.ToLower().StartsWith(keyword))
			{
				_storagePath = ReplaceKeywordByPath(value, keyword, System.IO.Path.GetTempPath());
				return;
			}
			keyword = "%applicationdata%";
			if (value.ToLower().StartsWith(keyword))
			{
				_storagePath = ReplaceKeywordByPath(value, keyword, Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));
				return;
			}
			keyword = "%personal%";
			if (value.StartsWith(keyword))
			{
				_storagePath = ReplaceKeywordByPath(value, keyword, Environment.GetFolderPath(Environment.SpecialFolder.Personal));
				return;
			}
			keyword = "%application%";
			if (value.StartsWith(keyword))
			{
				_storagePath = ReplaceKeywordByPath(value, keyword, Path.GetDirectoryName(Assembly.GetExecutingAssembly().ManifestModule.FullyQualifiedName));
				return;
			}
		}

		private static string ReplaceKeywordByPath(string value, string keyword, string path)
		{
			string remainsPath = String.Empty;
			// For example "%temp%\Cache" with keyword "%temp%" gives "Cache" joined to the temp
			// path; a bare keyword gives just the path.
			if ((keyword.Length + 1) <= value.Length)
				remainsPath = value.Substring(keyword.Length).TrimStart(new char[] { System.IO.Path.DirectorySeparatorChar });
			return System.IO.Path.Combine(path, remainsPath);
		}

		/// <summary>
		/// Gets a value indicating whether this cache is opened.
		/// </summary>
		/// <value><c>true</c> if this cache is open; otherwise, <c>false</c>.</value>
		public bool IsOpen
		{
			get
			{
				return NativeHandle != IntPtr.Zero;
			}
		}

		/// <summary>
		/// Gets the feature source insde the map.
		/// </summary>
		/// <value>The feature source.</value>
		public ReadOnlyFeatureSourceCollection FeatureSources
		{
			get
			{
				// Null while closed and never loaded; callers iterating it on a closed cache must
				// expect null.
				if(!IsOpen)
					return _outsideFeatureSources;
				if(_outsideFeatureSources == null)
				{
					InitializeLayerCollection();
					_outsideFeatureSources = new ReadOnlyFeatureSourceCollection(_featureSources);
				}
				return _outsideFeatureSources;
			}
		}

		private void InitializeLayerCollection()
		{
			// Avoids adding duplicate sources if the list is already filled.
			if (_featureSources.Count != 0) return;
			
			int count = NativeMethods.MobileCache_GetFeatureSourceCount(NativeHandle);
			
			for (int i = 0; i < count; i++)
			{
				FeatureSource featureSource = new FeatureSource(this, i);
				_featureSources.Add(featureSource);
				featureSource.DataSynchronizationStarted += OnDataSynchronizationStarted;
				featureSource.DataSynchronizationFinished += OnDataSynchronizationFinished;
				featureSource.DataChanged += OnDataChanged;
			}
		}
		internal void OnDataChanged(object sender, DataChangedEventArgs e)
		{
			if (!IsValid) return;
			if (DataChanged is null)
				return;

			DataChanged(this, e);
		}

		private void OnDataSynchronizationFinished(object sender, EventArgs e)
		{
			if (!IsValid) return;
			// Ignores a finished notification with no matching started, so the count never goes
			// below zero.
			if (Interlocked.CompareExchange(ref _synchronizationRefCount, 0, 0) == 0)
				return;

			int result = Interlocked.Decrement(ref _synchronizationRefCount);
			// Only the last source to finish raises the cache-level event.
			if (result > 0)
				return;
			if (DataSynchronizationFinished is null)
				return;

			DataSynchronizationFinished(this, EventArgs.Empty);
		}

		private void OnDataSynchronizationStarted(object sender, EventArgs e)
		{
			if (!IsValid) return;
			int result = Interlocked.Increment(ref _synchronizationRefCount);
			// Only the first source to start raises the cache-level event.
			if (result > 1)
				return;
			if (DataSynchronizationStarted is null)
				return;

			DataSynchronizationStarted(this, EventArgs.Empty);
		}

		private static DataTable CreateVersionTable()
		{
			DataTable versions = new DataTable("Versions", Namespace);
			DataColumn columnFeatureSourceName = versions.Columns.Add("FeatureSourceName", typeof(string));
			versions.Columns.Add("VersionName", typeof(string));
			// The feature source name is the key, so a diffgram carries at most one version per
			// source.
			versions.PrimaryKey = new DataColumn[] { columnFeatureSourceName };
			return versions;
		}

		/// <summary>
		/// Reads the diff gram.
		/// </summary>
		/// <param name="stream">The stream.</param>
		public void ReadDiffGram(Stream stream)
		{
			ReadDiffGram(stream, false);
		}

	   	/// <summary>
	   	/// Reads the diff gram.
	   	/// </summary>
	   	/// <param name="stream">The stream.</param>
	   	/// <param name="ignoreVersionChange">if set to <c>true</c> [ignore version change].</param>
	   	public void ReadDiffGram(Stream stream, bool ignoreVersionChange)
		{
			DataSet diffGram = new DataSet();
	   
			// Only editable sources get tables, so rows for other sources are not read into any
			// table.
			foreach (FeatureSource featureSource in FeatureSources)
			{
				if (featureSource.Schema.AllowNew || featureSource.Schema.AllowModify)
					diffGram.Tables.Add(featureSource.GetDataTable());
			}

			DataTable versionTable = CreateVersionTable();
			diffGram.Tables.Add(versionTable);
			if (stream != null)
			{
				XmlReaderSettings readerSettings = new XmlReaderSettings();
				// DTDs and external resolution are disabled so the input cannot pull in external
				// entities.
				readerSettings.DtdProcessing = DtdProcessing.Prohibit;
				readerSettings.XmlResolver = null;
				diffGram.ReadXml(XmlReader.Create(stream, readerSettings), XmlReadMode.DiffGram);
			}

			// A null stream or one with no changes leaves the cache untouched.
			if (!diffGram.HasChanges())
				return;

			if (!ignoreVersionChange)
			{
				// All version rows are checked before any version changes, so a refusal leaves
				// every source's version unchanged.
				foreach (DataRow versionRow in versionTable.Rows)
				{
					string featureSourceName = versionRow[0] as string;
					string versionName = versionRow[1] as string;
					FeatureSource featureSource = FeatureSources[featureSourceName];
					if (featureSource != null)
					{
						// Version names compare case-insensitively; switching versions is refused
						// only when the source has local edits.
						if (String.Compare(featureSource.VersionName, versionName, true, System.Globalization.CultureInfo.InvariantCulture) != 0)
						{
							if (featureSource.HasEdits)
							{
								throw new InvalidOperationException(Resources.InvalidOperationException_CannotChangeVersion);
							}
						}
					}
				}
	   
				foreach (DataRow versionRow in versionTable.Rows)
				{
					string featureSourceName = versionRow[0] as string;
					string versionName = versionRow[1] as string;
					FeatureSource featureSource = FeatureSources[featureSourceName];
					if (featureSource != null)
					{
						if (String.Compare(featureSource.VersionName, versionName, true, System.Globalization.CultureInfo.InvariantCulture) != 0)
							featureSource.ChangeVersionName(versionName);
					}
				}
			}

			foreach (DataTable table in diffGram.Tables)
			{
				FeatureDataTable featureTable = table as FeatureDataTable;
				if (featureTable != null)
				{
					// Each editable table is applied as its own transaction, in table order.
					DiffGramTransaction diffGramTransaction = new DiffGramTransaction(featureTable);
					diffGramTransaction.Execute();
				}
			}
		}
		/// <summary>
		/// Writes the diff gram.
		/// </summary>
		/// <param name="stream">The stream.</param>
		/// <returns>True if provided featuresources or cache has edits, otherwise returns false.</returns>
		public bool WriteDiffGram(Stream stream, params FeatureSource[] featureSources)
		{
			DataSet diffGram = new DataSet(Schema.ServerMapName);
            diffGram.Namespace = Namespace;
			IList<FeatureSource> featureSourceList = featureSources;
			// A null or empty array means every feature source.
			if ((featureSources == null) || (featureSources.Length == 0))
				featureSourceList = FeatureSources;
			DataTable versionTable = CreateVersionTable();
			foreach (FeatureSource featureSource in featureSourceList)
			{
				if (featureSource.HasEdits)
				{
					if (featureSource.Schema.IsVersioned)
					{
						DataRow versionRow = versionTable.NewRow();
						versionRow[0] = featureSource.Name;
						versionRow[1] = featureSource.VersionName;
						versionTable.Rows.Add(versionRow);
					}

					FeatureDataTable featureTable = featureSource.GetDataTable();
					featureTable.BeginLoadData();
					// Deleted rows are loaded and then marked deleted, so the diffgram writes them
					// as removals.
					using (FeatureDataReader featureReader = new FeatureDataReader(featureSource, null, EditState.Deleted, true))
					{
						featureTable.Load(featureReader);
					}
					featureTable.EndLoadData();
					foreach (DataRow row in featureTable.Rows)
						row.Delete();

					// The FIDs of modified rows, used to load the original and current values of
					// the same features.
					List<int> fidsOriginalAndUpdated = new List<int>();
					using (FeatureDataReader featureReader = new FeatureDataReader(featureSource, null, EditState.Modified, true, featureSource.Schema.FidColumnName))
					{
						while(featureReader.Read())
							fidsOriginalAndUpdated.Add(featureReader.GetFid());
					}
					

					featureTable.BeginLoadData();

					using (FeatureDataReader featureReader = new FeatureDataReader(featureSource, new QueryFilter(fidsOriginalAndUpdated), EditState.Original, true))
					{
						featureTable.Load(featureReader);
					}

					using (FeatureDataReader featureReader = new FeatureDataReader(featureSource, new QueryFilter(fidsOriginalAndUpdated), EditState.Modified, true))
					{
						// Upserting current values over loaded originals leaves each row modified
						// with both versions, as a diffgram update needs.
						featureTable.Load(featureReader, LoadOption.Upsert);
					}
					featureTable.EndLoadData();
					foreach (DataRow row in featureTable.Rows)
					{
						row.ClearErrors();
					}

					featureTable.BeginLoadData();
					// Added rows are upserted last as new rows, so they are written as inserts.
					using (FeatureDataReader featureReader = new FeatureDataReader(featureSource, null, EditState.Added, true))
					{
						featureTable.Load(featureReader, LoadOption.Upsert);
					}
					featureTable.EndLoadData();
					diffGram.Tables.Add(featureTable);
				}
			}

			// Computed before the version table is added, so the result reflects only sources with
			// edits; the stream is written even when there are none.
			bool retValue = diffGram.Tables.Count != 0;

				diffGram.Tables.Add(versionTable);
	   
				diffGram.WriteXml(stream, XmlWriteMode.DiffGram);

			return retValue;
		}

		/// <summary>
		/// This method is intended for designer usage only. This property will throw an exception if the cache is not Open and Valid.
		/// </summary>
		public Size RecommendedSwatchSize
		{
			get
			{
				Size recommendedSwatchSize = Size.Empty;
				int layerCount = FeatureSources.Count;
				for (int i = 0; i < layerCount; i++)
				{
					// The result is the largest width and largest height found, which may come
					// from different sources.
					Size layerSwatchSize = FeatureSources[i].RecommendedSwatchSize();
					if (layerSwatchSize.Width > recommendedSwatchSize.Width)
						recommendedSwatchSize.Width = layerSwatchSize.Width;
					if (layerSwatchSize.Height > recommendedSwatchSize.Height)
						recommendedSwatchSize.Height = layerSwatchSize.Height;
				}
				return recommendedSwatchSize;
			}
		}

		/// <summary>
		/// Releases unmanaged and - optionally - managed resources.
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
						// Close runs before the schema is disposed because Close notifies the
						// schema.
						Close();
						if(Schema != null)
							((IDisposable)Schema).Dispose();
						Schema = null;
						if(_transactionManagerMutex != null)
							_transactionManagerMutex.Close();
						_transactionManagerMutex = null;
						Interlocked.Exchange(ref _isOpening, 0);
					}
					// Releases a handle that is still set when disposing is false, the finalizer
					// path.
					if (IsOpen)
					{
						NativeMethods.MobileCache_Release(NativeHandle);
						NativeHandle = IntPtr.Zero;
					}
				}
			}
			finally
			{
				base.Dispose(disposing);
			}
		}

		internal MobileCacheSchema Schema
		{
			get; 
			private set;
		}

		/// <summary>
		/// Return a String that represents the current MobileCache.
		/// </summary>
		/// <returns>A String that represents the current MobileCache.</returns>
		public override string ToString()
		{
			// Shows the map name while open and the storage path otherwise.
			return string.Format("MobileCache:{0}", IsOpen ? Schema.ServerMapName : StoragePath);
		}
	}
}
