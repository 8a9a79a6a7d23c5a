using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using ESRI.ArcGIS.Mobile.CoreApi;

using ESRI.ArcGIS.Mobile.FeatureCaching.Transactions;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Properties;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using System.Data.SqlTypes;
using System;
using System.Linq;
using ESRI.ArcGIS.Mobile.Native;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// A single logical collection in a Mobile Cache
    /// </summary>
    public class FeatureSource
    {
        private EventHandler<DataChangedEventArgs> _dataChanged;
        private EventHandler _closing;
        private EventHandler _dataSynchronizationStarted;
        private EventHandler _dataSynchronizationFinished;
        private Workspace _workspace = null;
        /// <summary>
        /// These NaN values are sent to the server in place of null Single, Double and DateTime
        /// values. They are built from exact bit patterns so that the written bytes always match
        /// those patterns, which may differ from the framework's own NaN constants.
        /// </summary>
        private static readonly double TheDoubleCoreNan = BitConverter.ToDouble(BitConverter.GetBytes(9221120237041090561L), 0);
        private static readonly float TheFloatCoreNan = BitConverter.ToSingle(BitConverter.GetBytes(2143289344), 0);
        private Dictionary<string, List<string>> _indexes = null;
        
        /// <summary>
        /// Event that is raised when data within the FeatureSource is changed
        /// </summary>
        public event EventHandler<DataChangedEventArgs> DataChanged
        {
            // Synchronized accessors lock the instance while handlers are added or removed.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { _dataChanged += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { _dataChanged -= value; }
        }

        /// <summary>
        /// Event that is raised when the source is closing
        /// </summary>
        public event EventHandler Closing
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { _closing += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { _closing -= value; }
        }

        /// <summary>
        /// Event that is raised when data synchronization of the source starts
        /// </summary>
        internal event EventHandler DataSynchronizationStarted
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { _dataSynchronizationStarted += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { _dataSynchronizationStarted -= value; }
        }

        /// <summary>
        /// Event that is raised when data synchronization of the source has finished
        /// </summary>
        internal event EventHandler DataSynchronizationFinished
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { _dataSynchronizationFinished += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { _dataSynchronizationFinished -= value; }
        }

        internal IList<int> AttachmentsFailedUpload { get; private set; }

        #region Construction and Destruction

        /// <summary>
        /// Constructs new instance of the <see cref="FeatureSource"/> class using the specified cache and index.
        /// </summary>
        /// <param name="mobileCache">The cache from which the source is being created.</param>
        /// <param name="index">the index of the source within the cache.</param>
        internal FeatureSource(MobileCache mobileCache, int index)
        {
            MobileCache = mobileCache;

            // Get the native feature source handle from the Cache using the FeatureSourceIndex to get the proper source.
            NativeHandle = NativeMethods.MobileCache_GetFeatureSource(MobileCache.NativeHandle, index);

            // The schema is looked up at the same index as the native source handle, so both must
            // refer to the same source.
            Schema = MobileCache.Schema.FeatureSourceSchemas[index];
            this.Id = NativeMethods.FeatureSource_GetID(this.NativeHandle);
            AttachmentManager = new AttachmentManager(this);
            this.AttachmentsFailedUpload = new List<int>();
        }

        #endregion Construction and Destruction

        #region Public Members

        /// <summary>
        ///  Flag indicating whether or not to allow duplicate labels to be rendered
        /// </summary>
        public bool AllowDuplicateLabels
        {
            get { return NativeMethods.FeatureSource_GetAllowDuplicateLabels(NativeHandle); }
            set { NativeMethods.FeatureSource_SetAllowDuplicateLabels(NativeHandle, value); }
        }

        /// <summary>
        /// Manager to access attachment operations
        /// </summary>
        public AttachmentManager AttachmentManager { get; private set; }

        /// <summary>
        /// The native handle to the FeatureSource
        /// </summary>
        /// <remarks>
        /// Used only by internal components to link into core API. External 
        /// applications should have no need to use this property.
        /// </remarks>
        internal IntPtr NativeHandle { get; private set; }

        /// <summary>
        /// The unique Id of the feature source
        /// </summary>
        public int Id { get; private set; }

        /// <summary>
        /// The schema of the feature source
        /// </summary>
        internal FeatureSourceSchema Schema { get; private set; }

        /// <summary>
        /// Flag indicating whether or not the source supports updates
        /// <para></para>
        /// The value of this property is determined by the AllowUpdate setting in ArcGIS Server.
        /// </summary>
        public bool AllowModify { get { return Schema.AllowModify; } }

        /// <summary>
        /// Flag indicating whether or not the source supports new rows
        /// <para></para>
        /// The value of this property is determined by the AllowInsert setting in ArcGIS Server.
        /// </summary>
        public bool AllowNew { get { return Schema.AllowNew; } }

        /// <summary>
        /// Gets the type of geometry in the source
        /// </summary>
        public GeometryType GeometryType { get { return Schema.GeometryType; } }

        /// <summary>
        /// Flag indicating whether or not the source supports editing the Shape field.
        /// </summary>
        public bool GeometryEditable { get { return Schema.GeometryEditable; } }

        /// <summary>
        /// Gets the read-only schema of the source.
        /// </summary>
        public ReadOnlyColumnCollection Columns { get { return Schema.Columns; } }

        /// <summary>
        ///  Gets the default transparency of the feature source
        /// </summary>
        public short DefaultTransparency { get { return Schema.DefaultTransparency; } }

        /// <summary>
        /// Gets the default visibility of the feature source
        /// </summary>
        public bool DefaultVisibility { get { return Schema.DefaultVisibility; } }

        /// <summary>
        /// Gets the namespace of the mobile cache.
        /// </summary>
        public static string Namespace { get { return MobileCache.Namespace; } }

        /// <summary>
        ///  Gets used label column index for this FeatureSource.
        /// </summary>
        public int DisplayColumnIndex { get { return Schema.DisplayColumnIndex; } }

        /// <summary>
        /// Gets used label column name for this FeatureSource.
        /// </summary>
        public string DisplayColumnName { get { return Schema.DisplayColumnName; } }

        /// <summary>
        ///  Gets FID column index for this FeatureSource.
        /// </summary>
        public int FidColumnIndex { get { return Schema.FidColumnIndex; } }

        /// <summary>
        /// Gets FID column name for this FeatureSource.
        /// </summary>
        public string FidColumnName { get { return Schema.FidColumnName; } }

        /// <summary>
        ///  GlobalID column index for this FeatureSource.
        /// </summary>
        public int GlobalIdColumnIndex { get { return Schema.GlobalIdColumnIndex; } }

        /// <summary>
        /// GlobalID column name for this FeatureSource.
        /// </summary>
        public string GlobalIdColumnName { get { return Schema.GlobalIdColumnName; } }

        /// <summary>
        /// Gets geometry column index for this FeatureSource.
        /// </summary>
        public int GeometryColumnIndex { get { return Schema.GeometryColumnIndex; } }

        /// <summary>
        /// Gets geometry column name for this FeatureSource.
        /// </summary>
        public string GeometryColumnName { get { return Schema.GeometryColumnName; } }

        /// <summary>
        /// Flag indicating whether or not subtypes are defined for this FeatureSource.
        /// </summary>
        public bool HasSubtypes { get { return Schema.HasSubtypes; } }

        /// <summary>
        /// Gets subtype column index for this FeatureSource.
        /// </summary>
        public int SubtypeColumnIndex { get { return Schema.SubtypeColumnIndex; } }

        /// <summary>
        /// Gets subtype column name for this FeatureSource.
        /// </summary>
        public string SubtypeColumnName { get { return Schema.SubtypeColumnName; } }

        /// <summary>
        /// Gets the envelope of the FeatureSource.
        /// </summary>
        public Envelope FullExtent { get { return Schema.FullExtent; } }

        /// <summary>
        /// Flag indicating whether or not this FeatureSource is an annotation source
        /// </summary>
        public bool IsAnnotationSource { get { return Schema.IsAnnotationSource; } }

        /// <summary>
        /// Flag indicating whether or not the source is versioned
        /// </summary>
        public bool IsVersioned { get { return Schema.IsVersioned; } }
        
        /// <summary>
        /// Gets the maximum scale at which this FeatureSource will cache data
        /// </summary>
        public double MaxScale { get { return Schema.MaxScale; } }

        /// <summary>
        /// Gets the minimum scale at which this FeatureSource will cache data
        /// </summary>
        public double MinScale { get { return Schema.MinScale; } }

        /// <summary>
        ///  Gets the name of the FeatureSource
        /// </summary>
        public string Name { get { return Schema.Name; } }

        /// <summary>
        /// Returns the display's name of the feature class in the service.
        /// </summary>
        public string ServerFeatureClassName { get { return Schema.ServerFeatureClassName; } }

        /// <summary>
        /// Gets the renderer for features contained in this FeatureSource.
        /// </summary>
        public FeatureRenderer Renderer { get { return Schema.Renderer; } }

        /// <summary>
        /// The definition query expression for the FeatureSource on the server.
        /// </summary>
        public string ServerDefinitionExpression { get { return Schema.ServerDefinitionExpression; } }

        /// <summary>
        /// Gets the CodedValueDomain for the defined subtypes.
        /// </summary>
        public CodedValueDomain Subtypes { get { return Schema.Subtypes; } }

        /// <summary>
        /// Gets the label classes associated with this feature source.
        /// </summary>
        public IList<LabelClass> LabelClasses { get { return Schema.LabelClasses; } }

        /// <summary>
        /// Gets the number of edits in the FeatureSource.
        /// </summary>
        public int EditsCount
        {
            get
            {
                // A non-editable source reports zero edits without querying the native counts.
                if (!Schema.Editable)
                    return 0;

                int result = 0;
                // Get the number of deleted features
                result += GetFeatureCount(EditState.Deleted);
                // Get the number of updated features
                result += GetFeatureCount(EditState.Modified);
                // Get the number of rows in the new feature table.
                result += GetFeatureCount(EditState.Added);

                return result;
            }
        }

        /// <summary>
        /// Indicates weither or not the FeatureSource contains edits.
        /// </summary>
        public bool HasEdits
        {
            get { return NativeMethods.FeatureSource_HasEdits(NativeHandle); }
        }

        /// <summary>
        /// Gets the MobileCache that contains the FeatureSource.
        /// </summary>
        public MobileCache MobileCache { get; private set; }

        /// <summary>
        /// Gets the Workspace of the FeatureSource
        /// </summary>
        public Workspace Workspace
        {
            get
            {
                if (NativeHandle == IntPtr.Zero)
                    throw new ObjectDisposedException("FeatureSource");

                // The workspace wrapper is created once and seeded with the current version name.
                if (_workspace == null)
                {
                    _workspace = new Workspace(MobileCache.Schema.Workspaces[Schema.WorkspaceId]);
                    _workspace.VersionName = VersionName;
                }

                return _workspace;
            }
        }

        /// <summary>
        /// Gets or sets the version name of the FeatureSource.
        /// The version name defines what changes will be seen by a client,
        /// and where changes will be recorded.
        /// </summary>
        public string VersionName
        {
            get
            {
                if (NativeHandle == IntPtr.Zero)
                    throw new ObjectDisposedException("FeatureSource");

                return NativeMethods.FeatureSource_GetVersionName(NativeHandle);
            }
            private set
            {
                if (NativeHandle == IntPtr.Zero)
                    throw new ObjectDisposedException("FeatureSource");

                // The cached workspace is updated before the native source, so both report the
                // same version.
                this.Workspace.VersionName = value;
                NativeMethods.FeatureSource_SetVersionName(NativeHandle, value);
            }
        }

        /// <summary>
        /// Returns the swatch size recommended for use for the legend items
        /// </summary>
        /// <returns>size recommended for swatch</returns>
        public Size RecommendedSwatchSize()
        {
            // After Close, this returns Size.Empty.
            if (NativeHandle == IntPtr.Zero)
                return Size.Empty;

            Size result = Size.Empty;
            NativeMethods.FeatureSource_QueryRecommendedSwatchSize(NativeHandle, ref result);
            return result;
        }

        /// <summary>
        /// Returns the legend items used for displaying the legend of the FeatureSource
        /// </summary>
        /// <param name="backgroundColor">background color of the swatches</param>
        /// <param name="size">swatch size</param>
        /// <param name="useAntialiasing">If true, draw swatch with antialiasing on</param>
        /// <returns>list of legend items</returns>
        public IList<LegendItem> GetLegendItems(Color backgroundColor, Size size, bool useAntialiasing)
        {
            // After Close, this returns null rather than an empty list.
            if (NativeHandle == IntPtr.Zero)
                return null;

            List<LegendItem> result = new List<LegendItem>(Schema.Renderer.Symbols.Count);

            for (int i = 0; i < Schema.Renderer.Symbols.Count; i++)
            {
                // One swatch is drawn per renderer symbol, by index, so the legend order follows
                // the symbol order.
                Bitmap swatch = NativeMethods.FeatureSource_GetSwatch(NativeHandle, i, size, backgroundColor, useAntialiasing);

                result.Add(new LegendItem(Schema.Renderer.Symbols[i], swatch));
            }

            return result;
        }

        /// <summary>
        /// Returns the name of the FeatureSource.
        /// </summary>
        public override string ToString()
        {
            return Name;
        }
        #endregion Public Members

        #region Protected and Internal Members

        /// <summary>
        /// Raised when the feature source has started being synchronized
        /// </summary>
        internal void OnDataSynchronizationStarted()
        {

            if (_dataSynchronizationStarted == null)
                return;

            _dataSynchronizationStarted(this, EventArgs.Empty);
        }

        /// <summary>
        /// Raised when the feature source has completed being synchronized
        /// </summary>
        internal void OnDataSynchronizationFinished()
        {

            if (_dataSynchronizationFinished == null)
                return;

            _dataSynchronizationFinished(this, EventArgs.Empty);
        }

        /// <summary>
        /// Closes the FeatureSource
        /// </summary>
        internal void Close()
        {
            OnClosing();
            // The handle is zeroed after the Closing handlers run, so those handlers can still use
            // it. Afterwards, Workspace and VersionName throw ObjectDisposedException.
            NativeHandle = IntPtr.Zero;           
        }

        /// <summary>
        /// Resets the version name for the feature source to the workspace default.
        /// This method also deletes all features in the FeatureSource.
        /// </summary>
        public void RestoreDefaultVersionName()
        {

            // A non-editable source ignores the request silently. The checks that follow throw
            // when the workspace is unversioned or when local edits exist.
            if (!Schema.Editable)
            {
                return;
            }
            
            if (!Workspace.Versioned)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_WorkSpaceIsNotVersioned);
            }

    
            if (HasEdits)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_CannotChangeVersion);
            }

            // Return without error if changing VersionName to what it already is.
            if (VersionName == Workspace.DefaultVersionName)
            {
                return;
            }

            // Cached features are removed while the old version is still set, and only then is the
            // version switched.
            MobileCache.RemoveData(MobileCache.Schema.FullExtent, this);
            VersionName = Workspace.DefaultVersionName;
        }

        /// <summary>
        /// Changes the version name for the feature source to the given version name.
        /// This method also deletes all features in the FeatureSource.
        /// </summary>
        public void ChangeVersionName(string targetVersionName)
        {
            // Both null and empty names are rejected with ArgumentNullException.
            if (string.IsNullOrEmpty(targetVersionName))
                throw new ArgumentNullException("targetVersionName");

            if (!Workspace.Versioned)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_WorkSpaceIsNotVersioned);
            }
                                                                                                                            
            if (HasEdits)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_CannotChangeVersion);
            }

            // Here the version is switched first and the features are removed afterwards.
            VersionName = targetVersionName;
            MobileCache.RemoveData(MobileCache.Schema.FullExtent, this);
        }

        /// <summary>
        /// Raises the DataChanged event
        /// </summary>
        /// <param name="args">A DataChangedEventArgs that contains the event data.</param>
        protected internal void OnDataChanged(DataChangedEventArgs args)
        {
            // A null args object is an error, while a null or empty extent is ignored without
            // raising the event.
            if (args == null)
                throw new ArgumentNullException("args");

            // don't raise for empty or null extents.
            if (args.Extent == null || args.Extent.IsEmpty)
                return;

            // we don't want the event to be fired for every feature source changed within the cache
            // so we pass the feature that we are interested in and the consumer can decide what to do in this case
            if (_dataChanged != null)
                _dataChanged(this, args);
        }

        /// <summary>
        /// Raises the Closing event.
        /// </summary>
        protected void OnClosing()
        {
            if (_closing != null)
                _closing(this, EventArgs.Empty);
        }

        /// <summary>
        /// Determines if the specified scale is within the visible scale range of the FeatureSource.
        /// </summary>
        /// <param name="scale">The map scale.</param>
        /// <returns>True if the scale is within the feature source's max and min scales, otherwise false.</returns>
        public bool InScaleRange(double scale)
        {
            // Negative scales throw. Zero is treated as within range, and a MaxScale or MinScale
            // of zero means that bound is unbounded.
            if (scale < 0)
                throw new ArgumentException();

            // If the scale is zero, always return true
            if (scale == 0.0)
                return true;

            // Check the scale against the max scale range
            // If the scale greater than the max scale, it is outside the range.
            if ((Schema.MaxScale != 0.0) && (scale < Schema.MaxScale))
                return false;
            // Check the scale against the min scale range.
            // If the scale is smaller than the min scale, it is outside the range
            if ((Schema.MinScale != 0.0) && (scale > Schema.MinScale))
                return false;

            // scale is in the proper range and is valid. Return true.
            return true;
        }

        /// <summary>
        /// Indicates whether or not the specified envelope is partially cached.
        /// <remarks>The method returns true if any part of the envelope is cached.
        /// For a more rigorous check on the cache coverage of an envelope
        /// call the CalculateMissingDataArea method.</remarks>
        /// </summary>
        /// <param name="extent">The extent.</param>
        /// <returns>
        /// <c>True</c> if the source has (at least some) data cached for the specified envelope; otherwise, <c>false</c>.
        /// </returns>
        [Obsolete("Only valid when used with a 9.3.1 server")]
        public bool IsDataCached(Envelope extent)
        {
            if (extent == null)
                throw new ArgumentNullException("extent");

            return NativeMethods.FeatureSource_IsDataCached(NativeHandle, extent);
        }

        /// <summary>
        /// Returns a collection of extents used for caching that fully cover the specified extents and are not cached.
        /// </summary>
        /// <param name="extent">The extent.</param>
        /// <returns>a collection of extents used for caching that fully cover the specified extent and do not overlap</returns>
        internal Envelope[] CalculateMissingDataArea(Envelope extent)
        {
            if (extent == null)
                throw new ArgumentNullException("extent");

            using (ExtentListHandle extentsHandle = NativeMethods.FeatureSource_GetMissingDataAreas(NativeHandle, extent))
            {
                return extentsHandle.GetRects();
            }
        }
       
        internal void WriteRequestHeader(BinaryWriter binaryWriter)
        {
            WriteRequestHeader(VersionName, binaryWriter);
        }

        // Write a header for all feature source requests.
        internal void WriteRequestHeader(string targetVersionName, BinaryWriter binaryWriter)
        {
            // Send different values depending on the server being connected to
            if ((int)MobileCache.Schema.Version < 13)
            {
                binaryWriter.Write(targetVersionName);
                binaryWriter.Write((short)Id);
            }
            else
            {
                binaryWriter.Write(targetVersionName);
                // Workspace info.
                Workspace.WriteBinary(binaryWriter);
                // FeatureSource info.
                binaryWriter.Write(Schema.ServerFeatureClassName);
                // BinaryWriter.Write(string) writes a length prefix followed by the text, so every
                // string field here is self-delimiting.
                binaryWriter.Write(Schema.ServerDefinitionExpression);
            }
        }
        #endregion Protected and Internal Members

        /// <summary>
        /// Returns a forward-only data reader over the feature source
        /// </summary>
        /// <param name="filter">query filter or null</param>
        /// <param name="columns">names of columns to include in query or null for all columns</param>
        /// <returns>feature data reader</returns>
        /// <remarks>
        /// The reader should only return unedited features and features that
        /// are new or modified.
        /// </remarks>
        public FeatureDataReader GetDataReader(QueryFilter filter, params string[] columns)
        {
            return GetDataReader(filter, EditState.Current, columns);
        }
        
        /// <summary>
        /// Returns a forward-only data reader over the feature source
        /// </summary>
        /// <param name="filter">query filter or null</param>
        /// <param name="statusFilter">status of the features</param>
        /// <param name="columns">names of columns to include in query or null for all columns</param>
        /// <returns>feature data reader</returns>
        /// <remarks>
        /// The status filter allows a client application to query for specific 
        /// edit states. If EditState.All is given as the status filter then all
        /// contained features will be returned regardless of their edit state.
        /// The status filter cannot be EditState.NotDefined
        /// </remarks>
        public FeatureDataReader GetDataReader(QueryFilter filter, EditState statusFilter, params string[] columns)
        {
            // Do some pre-failure checking to build more robust code.
            FeatureDataReader reader = null;

            // NotDefined is rejected, because it does not name an edit state that can be queried.
            if (statusFilter == EditState.NotDefined)
                throw new ArgumentOutOfRangeException("statusFilter");

            try
            {
                reader = new FeatureDataReader(this, filter, statusFilter, columns);
            }
            catch (Exception)
            {
                // If the constructor throws, the assignment never happens and reader is still
                // null, so this branch does nothing in that case.
                if (reader != null)
                    reader.Dispose();
                reader = null;
                throw;
            }
            return reader;
        }

        /// <summary>
        /// Create a CoreApi.Attribute object
        /// </summary>
        /// <param name="value"></param>
        /// <param name="attributeIndex"></param>
        /// <returns></returns>
        private AttributeHandle CreateCoreAttribute(object value, int attributeIndex)
        {
            NativeFieldType fieldType = Schema.Columns[attributeIndex].NativeFieldType;
            // Null and DBNull both become a typed native null for the column's field type.
            if (((value == DBNull.Value) || (value == null)))
                return NativeMethods.Attribute_CreateNull(fieldType);

            switch (fieldType)
            {
                case NativeFieldType.Int16:
                    return NativeMethods.Attribute_CreateInt16(Convert.ToInt16(value));

                case NativeFieldType.Int32:
                    return NativeMethods.Attribute_CreateInt32(Convert.ToInt32(value));

                case NativeFieldType.Single:
                    return NativeMethods.Attribute_CreateSingle(Convert.ToSingle(value));

                case NativeFieldType.Double:
                    return NativeMethods.Attribute_CreateDouble(Convert.ToDouble(value));

                case NativeFieldType.String:
                    return NativeMethods.Attribute_CreateString(Convert.ToString(value));

                case NativeFieldType.Date:
                    return NativeMethods.Attribute_CreateDate(Convert.ToDateTime(value).ToOADate());

                case NativeFieldType.Oid:
                    return NativeMethods.Attribute_CreateOid(Convert.ToInt32(value));

                case NativeFieldType.Blob:
                    // Blob, Raster, Guid and GlobalID columns require the exact runtime type.
                    // Anything else is stored as null rather than converted.
                    if (value.GetType() != typeof(byte[]))
                        return NativeMethods.Attribute_CreateNull(fieldType);
                    byte[] blob = (byte[])value;
                    long blobHandle = -1;
                    // The bytes are stored on the native side first, and the returned handle is
                    // what the attribute references.
                    NativeMethods.FeatureSource_StoreBlob(NativeHandle, ref blobHandle, blob, blob.Length);
                    return NativeMethods.Attribute_CreateBlob(blobHandle);

                case NativeFieldType.Raster:
                    if (value.GetType() != typeof(Bitmap))
                        return NativeMethods.Attribute_CreateNull(fieldType);
                    Bitmap bitmap = value as Bitmap;
                    using (MemoryStream memoryStream = new MemoryStream())
                    {
                        // Raster values are always re-encoded as JPEG, so the stored bytes are not
                        // the caller's original encoding.
                        bitmap.Save(memoryStream, ImageFormat.Jpeg);
                        byte[] raster = memoryStream.ToArray();
                        long rasterHandle = -1;
                        NativeMethods.FeatureSource_StoreBlob(NativeHandle, ref rasterHandle, raster, raster.Length);
                        return NativeMethods.Attribute_CreateRaster(rasterHandle);
                    }

                case NativeFieldType.Guid:
                    if (value.GetType() != typeof(Guid))
                        return NativeMethods.Attribute_CreateNull(fieldType);
                    // Put the guid in the form "{xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx}"
                    // This will work with the server implementation.
                    return NativeMethods.Attribute_CreateGuid(((Guid)value).ToString("B").ToUpper());

                case NativeFieldType.GlobalID:
                    if (value.GetType() != typeof(GlobalId))
                        return NativeMethods.Attribute_CreateNull(fieldType);
                    // Put the GlobalId in the form "{XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX}".
                    return NativeMethods.Attribute_CreateGlobalID(((GlobalId)value).ToString("B").ToUpper());

                default:
                    // An unhandled field type yields a default handle, not an exception.
                    return new AttributeHandle();
            }
        }

        /// <summary>
        /// Create a core geometry object
        /// </summary>
        /// <param name="geometry"></param>
        /// <returns></returns>
        static private GeometryHandle CreateCoreGeometry(Geometry geometry)
        {
            int[] partCount = geometry.GetPartCounts();
            double[] array = geometry.GetXYArray();
            // The XY array is interleaved, so the point count is half its length. An array of 8
            // doubles gives 4 points.
            return NativeMethods.Geometry_Create(geometry.GeometryType, partCount, partCount.Length, array, array.Length / 2);
        }

        /// <summary>
        /// Update a mutable feature
        /// </summary>
        /// <param name="featureHandle"></param>
        /// <param name="feature"></param>
        /// <param name="dataRowVersion"></param>
        internal void UpdateMutableFeatureValues(FeatureHandle featureHandle, FeatureDataRow feature,
                                                 DataRowVersion dataRowVersion)
        {
            DataColumnCollection featureTableColumns = feature.Table.Columns;
            for (int i = 0, count = Schema.Columns.Count; i < count; i++)
            {
                DataColumn column = Schema.Columns[i];
                // Columns missing from the row's table are skipped, so a partial table updates
                // only the columns it contains.
                int featureTableColumnIdx = featureTableColumns.IndexOf(column.ColumnName);
                if (featureTableColumnIdx < 0) continue;
                UpdateMutableFeatureValue(featureHandle, i, feature[featureTableColumnIdx, dataRowVersion]);
            }
        }

        /// <summary>
        /// Copies values from a given DataRecord.
        /// <remarks>This function is used when the editing system is being used and the edit tables are updated
        /// from the data reader.
        /// The Column mapping is used to know which core attributes correspond to which data record column indecies.
        /// </remarks>
        /// </summary>
        /// <param name="targetMutableFeatureHandle">The target MutableFeature Handle.</param>
        /// <param name="sourceRecord">The FeatureDataRecord that is being used to update the handle.</param>
        internal void CopyValues(FeatureHandle targetMutableFeatureHandle, FeatureDataRecord sourceRecord)
        {
            object[] values = sourceRecord.Values;
            IList<int> columnMapping = sourceRecord.ColumnMapping;

            for (int i = 0; i < values.Length; i++)
            {
                // Values are written in record order. The mapping translates each record position
                // to its schema attribute index.
                UpdateMutableFeatureValue(targetMutableFeatureHandle, columnMapping[i], values[i]);
            }
        }

        /// <summary>
        /// Sets a single attribute or geometry value on a mutable feature.
        /// </summary>
        /// <param name="featureHandle"></param>
        /// <param name="attributeIndex"></param>
        /// <param name="value"></param>
        private void UpdateMutableFeatureValue(FeatureHandle featureHandle, int attributeIndex, object value)
        {
            // A null value leaves the native attribute unchanged; only DBNull writes a null.
            if (value == null)
            {
                return;
            }
            // Special case logic for feature ID.
            if (attributeIndex == Schema.FidColumnIndex)
            {
                return;
            }

            if (attributeIndex == Schema.GeometryColumnIndex)
            {
                Geometry geometry = value as Geometry;
                using (GeometryHandle mutableGeometry = CreateCoreGeometry(geometry))
                {
                    NativeMethods.MutableFeature_SetGeometry(featureHandle, mutableGeometry);
                }
            }
            else
            {
                using (AttributeHandle attribute = CreateCoreAttribute(value, attributeIndex))
                {

                    NativeMethods.MutableFeature_SetAttribute(featureHandle, attribute, attributeIndex);
                }
            }
        }

        /// <summary>
        /// Write a value to the specified binary writer using the binary protocol.
        /// </summary>
        /// <param name="bw"></param>
        /// <param name="value"></param>
        /// <param name="columnType"></param>
        internal static void WriteServerValue(BinaryWriter bw, object value, Type columnType)
        {
            // Nulls are never written as an absent value for numeric types. Int16 and Int32 use
            // their MaxValue as the null marker, Single and Double use the NaN patterns above, and
            // dates are sent as OLE Automation doubles.
            if (columnType == typeof(Int16))
            {
                if ((value == DBNull.Value) || (value == null))
                    value = Int16.MaxValue;
                bw.Write(Convert.ToInt16(value));
            }
            else if (columnType == typeof(Int32))
            {
                if ((value == DBNull.Value) || (value == null))
                    value = Int32.MaxValue;
                bw.Write(Convert.ToInt32(value));
            }
            else if (columnType == typeof(Single))
            {
                if ((value == DBNull.Value) || (value == null))
                    value = TheFloatCoreNan;
                bw.Write(Convert.ToSingle(value));
            }
            else if (columnType == typeof(DateTime))
            {

                if ((value == DBNull.Value) || (value == null))
                    value = TheDoubleCoreNan;
                else
                    value = ((DateTime)value).ToOADate();
                bw.Write(Convert.ToDouble(value));
            }
            else if (columnType == typeof(Double))
            {
                if ((value == DBNull.Value) || (value == null))
                    value = TheDoubleCoreNan;
                bw.Write(Convert.ToDouble(value));
            }
            else if (columnType == typeof(string))
            {
                // A null string is passed to BinaryWriter.Write(string), which is the library's
                // own behavior for that input.
                if ((value == DBNull.Value) || (value == null))
                    bw.Write((string)null);
                else
                    bw.Write(Convert.ToString(value));
            }
            else if (columnType == typeof(Guid))
            {
                if ((value == DBNull.Value) || (value == null))
                    bw.Write((string)null);
                else
                    // Put the guid in the form "{xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx}"
                    // This will work with the server implementation.
                    bw.Write(((Guid)value).ToString("B").ToUpper());
            }
            else if (columnType == typeof(GlobalId))
            {
                if ((value == DBNull.Value) || (value == null))
                    bw.Write((string)null);
                else
                    // Put the GlobalId in the form "{XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX}".
                    bw.Write(((GlobalId)value).ToString("B").ToUpper());
            }
            else if (columnType == typeof(byte[]))
            {
                // Blobs are written as a uint byte length followed by the bytes. A null value is
                // written as length 0 with no bytes.
                if ((value == DBNull.Value) || (value == null))
                    value = new byte[0];
                byte[] bytes = (byte[])value;
                int length = bytes.Length;
                bw.Write((uint)length);
                bw.Write(bytes, 0, length);
            }
            else if (columnType == typeof(Bitmap))
            {
                if ((value == DBNull.Value) || (value == null))
                {
                    // A null bitmap is written as a zero length. Otherwise the image is re-encoded
                    // as JPEG and its encoded length precedes the bytes.
                    bw.Write((UInt32)0);
                }
                else
                {
                    Bitmap bitmap = value as Bitmap;
                    using (MemoryStream memoryStream = new MemoryStream())
                    {
                        bitmap.Save(memoryStream, ImageFormat.Jpeg);
                        byte[] array = memoryStream.ToArray();
                        int length = array.Length;
                        bw.Write((UInt32)length);
                        bw.Write(array, 0, length);
                    }
                }
            }
        }

        /// <summary>
        /// Save all edits in the given data table.
        /// <remarks>
        /// This feature data table method was added so that users only need to have 1 call to save edits.
        /// This function checks that the changes inside the data table are valid by validating the following:
        /// - That the columns in the FeatureDataTable match the Schema of the feature source.
        /// - That the FeatureDataTable is of the correct type(DataRowVersionType).
        /// - That the ADAM feature source is editable.
        /// </remarks>
        /// </summary>
        /// <param name="featureDataTable">The FeatureDataTable with changes to the feature source.</param>
        /// <returns>Returns the number of changes (deletes, inserts, updates) in the feature source. Zero is no changes</returns>
        public int SaveEdits(FeatureDataTable featureDataTable)
        {
            if (!MobileCache.IsOpen)
            {
                return 0;
            }

            if (featureDataTable == null)
                throw new ArgumentNullException("featureDataTable");

            if (featureDataTable.FeatureSource != this)
                throw new ArgumentException(Resources.ArgumentException_FeatureSourceDataTableMismatch);

            // Permissions are checked before anything is written. Inserts need AllowNew, while
            // updates and deletes need AllowModify, so a rejected table leaves the cache
            // untouched.
            DataRow[] addedRows = featureDataTable.Select("", "", DataViewRowState.Added);
            int addedRowCount = addedRows.Length;
            if (!(Schema.AllowNew) && addedRowCount > 0)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_FeatureSourceNonEditable);
            }

            DataRow[] modifiedRows = featureDataTable.Select("", "", DataViewRowState.ModifiedCurrent);
            int modifiedRowCount = modifiedRows.Length;
            DataRow[] deletedRows = featureDataTable.Select("", "", DataViewRowState.Deleted);
            int deletedRowCount = deletedRows.Length;

            if (!(Schema.AllowModify) && (modifiedRowCount + deletedRowCount) > 0)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_FeatureSourceNonEditable);
            }

            int editCount = addedRowCount + modifiedRowCount + deletedRowCount;

            // When there are no edits, the method returns before schema validation and before any
            // transaction is created.
            if (editCount == 0)
            {
                return 0;
            }


            if (addedRowCount > 0)
            {
                // The table structure is validated only when there are inserted rows.
                if (!featureDataTable.ValidateSchema())
                {
                    throw new InvalidOperationException(
                        Resources.InvalidOperationException_InvalidFeatureDataTableEditStructure);
                }
            }

            FeatureDataTableTransaction transaction = new FeatureDataTableTransaction(featureDataTable);
            Exception e = transaction.Execute();
            // The transaction reports its failure as a returned exception, which is rethrown here
            // to the caller.
            if (e != null)
            {
                throw e;
            }

            int notSavedEditCount = 0;
            // The rows are re-selected after the transaction. Rows still marked Added, Modified or
            // Deleted were not saved, so the return value is the number of edits that left the
            // table. For example, 5 edits with 1 still pending returns 4.
            addedRows = featureDataTable.Select("", "", DataViewRowState.Added);
            if (addedRows != null)
                notSavedEditCount += addedRows.Length;
            modifiedRows = featureDataTable.Select("", "", DataViewRowState.ModifiedCurrent);
            if (modifiedRows != null)
                notSavedEditCount += modifiedRows.Length;
            deletedRows = featureDataTable.Select("", "", DataViewRowState.Deleted);
            if (deletedRows != null)
                notSavedEditCount += deletedRows.Length;

            return editCount - notSavedEditCount;
        }

        /// <summary>
        /// Cancels all edits for the features with the specified FIDs.
        /// <para></para>
        /// This method removes all changes that are done by client applications.
        /// This includes all inserts, updates, and deletes.
        /// <para></para>
        /// Passing null cancels all edits in the feature source.
        /// </summary>
        public void CancelEdits(params int[] fids)
        {
            // When the cache is not open, the call does nothing and raises no error.
            if (!MobileCache.IsOpen)
            {
                return;
            }

            // A null array means cancel everything, while an empty array cancels nothing.
            if (fids == null)
            {
                CancelAllEdits();
                return;
            }

            if (fids.Length == 0)
            {
                return;
            }
            CancelEditsTransaction cancelTransaction = new CancelEditsTransaction(this, fids);
            Exception e = cancelTransaction.Execute();
            if (e != null)
            {
                throw e;
            }
        }

        /// <summary>
        /// Cancels all edits associated with a feature data table.
        /// <remarks>
        /// This method removes all changes that are done by client applications contained in the
        /// feature data table corresponding to the feature source.
        /// This includes all inserts, updates, and deletes.
        /// </remarks>
        /// </summary>
        public void CancelEdits(FeatureDataTable featureDataTable)
        {
            if (featureDataTable == null)
            {
                return;
            }
            if (!MobileCache.IsOpen)
            {
                return;
            }
            if (featureDataTable.FeatureSource != this)
                throw new ArgumentException(Resources.ArgumentException_FeatureSourceDataTableMismatch, "featureDataTable");
            int fidIndex = featureDataTable.FidColumnIndex;
            if (fidIndex < 0)
                throw new ArgumentException(Resources.ArgumentException_MissingFIDColumn, "featureDataTable");

            int count = featureDataTable.Rows.Count;
            if (count == 0)
            {
                return;
            }
            int[] fids = new int[count];
            int index = 0;
            foreach (DataRow row in featureDataTable.Rows)
            {
                // Every row, edited or not, contributes its FID to the cancel. The value must be
                // boxed as an int, otherwise the cast throws.
                fids[index] = (int)row[fidIndex, row.RowState == DataRowState.Deleted ? DataRowVersion.Original : DataRowVersion.Current];
                ++index;
            }
            CancelEditsTransaction cancelTransaction = new CancelEditsTransaction(this, fids);
            Exception e = cancelTransaction.Execute();
            if (e != null)
            {
                throw e;
            }
        }

        /// <summary>
        /// Cancels all edits in a the feature source.
        /// <para></para>
        /// This method removes all changes (inserts, updates, deletes) done by client applications.
        /// </summary>
        public void CancelAllEdits()
        {
            CancelAllEdits(null);
        }

        /// <summary>
        /// Cancels all edits in the feature source.
        /// </summary>
        /// <param name="userState"></param>
        public void CancelAllEdits(object userState)
        {
            // The userState argument is not used by this method.
            CancelEditsTransaction cancelTransaction = new CancelEditsTransaction(this);
            Exception e = cancelTransaction.Execute();
            if (e != null)
            {
                throw e;
            }
        }

        /// <summary>
        /// Returns a new, unique feature ID for the data store.
        /// </summary>
        /// <remarks>Used internally by streaming protocol.</remarks>
        internal int GetNewFID()
        {
            int newFID;
            // The lock serializes FID allocation on this instance, so concurrent callers never
            // receive the same native ID through this method.
            lock (this)
            {
                newFID = NativeMethods.FeatureSource_GetNewFeatureID(NativeHandle);
            }
            return newFID;
        }

        /// <summary>
        /// Returns a new, unique global ID for the data store.
        /// </summary>
        /// <remarks>Used internally by streaming protocol.</remarks>
        internal GlobalId GetNewGlobalId()
        {
            GlobalId newGlobalId;
            lock (this)
            {
                newGlobalId = GlobalId.NewGlobalId();
            }
            return newGlobalId;
        }

        /// <summary>
        /// Gets the edit state of a particular feature.
        /// </summary>
        /// <param name="fid">The ID of the feature.</param>
        /// <returns>EditState of the given fid</returns>
        public EditState GetStoredEditState(int fid)
        {
            return NativeMethods.FeatureSource_GetFeatureEditState(NativeHandle, fid);
        }

        /// <summary>
        /// Query the underlying original attributes from the core
        /// </summary>
        /// <param name="record">feature data record for context</param>
        /// <param name="values">array to populate with original values</param>
        /// <returns>number of values populated</returns>
        /// <remarks>
        /// This method is intended to be used only by very specialized
        /// protocol implementations - it is not intended to be used in
        /// general client applications.
        /// </remarks>
        internal int QueryOriginalValues(FeatureDataRecord record, object[] values)
        {
            int fid = record.GetFid();
            using (FeatureHandle handle = NativeMethods.FeatureSource_GetOriginalFeature(NativeHandle, fid))
            {
                // A feature without an original copy has not been edited, so its current cursor
                // values are returned instead.
                if (handle.IsInvalid)
                {
                    // Doesn't have an original value so use the cursor's values
                    return record.GetValues(values);
                }

                int length = values.Length;
                for (int i = 0; i < length; i++)
                {
                    // The geometry slot is read through ExtractGeometry. Every other slot goes
                    // through the record's column mapping, because the record's column order can
                    // differ from the schema's.
                    if (record.ColumnMapping[i] == Schema.GeometryColumnIndex)
                        values[i] = ExtractGeometry(handle);
                    else
                        values[i] = NativeMethods.Feature_GetValue(handle, record.ColumnMapping[i]);
                }
            }

            return values.Length;
        }

        /// <summary>
        /// Gets the count of non-deleted features in the source.
        /// </summary>
        public int GetFeatureCount()
        {
            return NativeMethods.FeatureSource_GetFeatureCount(NativeHandle, EditState.Current);
        }

        /// <summary>
        /// Gets the count of the specified type of features in the source.
        /// </summary>
        /// <param name="state">The state to filter the features on.</param>
        public int GetFeatureCount(EditState state)
        {
            // Can't filter for EditState.NotDefined.
            if (state == EditState.NotDefined)
                throw new ArgumentOutOfRangeException("state");

            return NativeMethods.FeatureSource_GetFeatureCount(NativeHandle, state);
        }

        /// <summary>
        /// Gets the count of features in the cache that match the given filter
        /// </summary>
        /// <param name="filter"></param>
        /// <returns></returns>
        public int GetFeatureCount(QueryFilter filter)
        {
            int count = 0;

            // Only the FID column is read, which keeps the count cheap. Each row is still visited,
            // so the cost grows with the number of matching features.
            using (FeatureDataReader reader = new FeatureDataReader(this, filter, true, Schema.FidColumnName))
            {
                while (reader.Read())
                    ++count;
            }

            return count;
        }

        /// <summary>
        /// Gets a table that contains all of the features in the feature source.
        /// </summary>
        /// <returns></returns>
        public FeatureDataTable GetDataTable()
        {
            return new FeatureDataTable(this);
        }

        /// <summary>
        /// Gets a table that contains the features in the feature source based on the spatial filter and attribute filter.
        /// </summary>
        /// <param name="filter">The filter.</param>
        /// <param name="columns">The columns to select from the feature source</param>
        /// <returns></returns>
        public FeatureDataTable GetDataTable(QueryFilter filter, params string[] columns)
        {
            return GetDataTable(filter, EditState.Current, columns);
        }

        /// <summary>
        /// Gets a table that contains the features in the feature source based on the spatial filter and attribute filter.
        /// </summary>
        /// <param name="filter">The filter.</param>
        /// <param name="state">The state of the rows in the feature source to select</param>
        /// <param name="columns">The columns to select from the feature source</param>
        /// <returns></returns>
        public FeatureDataTable GetDataTable(QueryFilter filter, EditState state, params string[] columns)
        {
            if (state == EditState.NotDefined)
                throw new ArgumentOutOfRangeException("state");

            using (FeatureDataReader reader = new FeatureDataReader(this, filter, state, true, columns))
                return new FeatureDataTable(reader);
        }

        /// <summary>
        /// Extracts the geometry from the specified handle
        /// </summary>
        /// <param name="featureHandle">The core feature handle.</param>
        /// <returns>Geometry</returns>
        internal Geometry ExtractGeometry(FeatureHandle featureHandle)
        {
            using (GeometryHandle geomHandle = NativeMethods.Feature_GetGeometry(featureHandle))
            {
                if (geomHandle.IsInvalid)
                {
                    throw new InvalidOperationException(Resources.InvalidOperationException_UnsupportedGeometryType);
                }

                // Zero parts or zero points is reported as an unsupported geometry rather than as
                // an empty shape.
                int numParts = NativeMethods.Geometry_GetPartCount(geomHandle);
                if (numParts <= 0)
                {
                    throw new InvalidOperationException(Resources.InvalidOperationException_UnsupportedGeometryType);
                }

                int[] numPoints = new int[numParts];
                NativeMethods.Geometry_QueryParts(geomHandle, numPoints);

                int totalPoints = NativeMethods.Geometry_GetPointCount(geomHandle);
                if (totalPoints <= 0)
                {
                    throw new InvalidOperationException(Resources.InvalidOperationException_UnsupportedGeometryType);
                }

                // Coordinates come back interleaved as x,y, so the array holds two doubles per
                // point. Three points give 6 values.
                double[] points = new double[totalPoints * 2];
                NativeMethods.Geometry_QueryPoints(geomHandle, points);

                switch (Schema.GeometryType)
                {
                    case GeometryType.Point:
                        // A point uses only the first x,y pair.
                        return new Geometries.Point(points[0], points[1]);

                    case GeometryType.Multipoint:
                        return new Geometries.Multipoint(new CoordinateCollection(points, 0, points.Length));

                    case GeometryType.Polyline:
                        return new Polyline(numPoints, points);

                    case GeometryType.Polygon:
                        return new Polygon(numPoints, points);
                }

                throw new InvalidOperationException(Resources.InvalidOperationException_UnsupportedGeometryType);
            }
        }

        /// <summary>
        /// Converts a cache geometry to an extended geometry
        /// </summary>
        /// <param name="geometry"></param>
        /// <returns>Extended geometry</returns>
        internal aldeVio.Geometry ConvertCoreGeometry(Geometry geometry)
        {
            switch (geometry.GeometryType)
            {
                case GeometryType.Point:
                    var point = geometry as ESRI.ArcGIS.Mobile.Geometries.Point;
                    aldeVio.Point xPoint = new aldeVio.Point();
                    xPoint.SetXY(point.Coordinate.X, point.Coordinate.Y);
                    return xPoint;

                case GeometryType.Multipoint:
                    var multipoint = geometry as ESRI.ArcGIS.Mobile.Geometries.Multipoint;
                    aldeVio.MultiPoint xMultipoint = new aldeVio.MultiPoint();
                    for (int i = 0; i < multipoint.Coordinates.Count; i++)
                        xMultipoint.Add(multipoint.Coordinates[i].X, multipoint.Coordinates[i].Y);
                    return xMultipoint;

                case GeometryType.Polyline:
                    var polyline = geometry as ESRI.ArcGIS.Mobile.Geometries.Polyline;
                    aldeVio.Polyline xPolyline = new aldeVio.Polyline();
                    for (int i = 0; i < polyline.Parts.Count; i++)
                    {
                        // Each part begins a new path at its first vertex and draws lines to the
                        // rest. A part with no vertices would throw on index 0.
                        xPolyline.StartPath(polyline.Parts[i][0].X, polyline.Parts[i][0].Y);
                        for (int j = 1; j < polyline.Parts[i].Count; j++)
                            xPolyline.LineTo(polyline.Parts[i][j].X, polyline.Parts[i][j].Y);
                    }
                    return xPolyline;

                case GeometryType.Polygon:
                    var polygon = geometry as ESRI.ArcGIS.Mobile.Geometries.Polygon;
                    aldeVio.Polygon xPolygon = new aldeVio.Polygon();
                    for (int i = 0; i < polygon.Parts.Count; i++)
                    {
                        xPolygon.StartPath(polygon.Parts[i][0].X, polygon.Parts[i][0].Y);
                        for (int j = 1; j < polygon.Parts[i].Count; j++)
                            xPolygon.LineTo(polygon.Parts[i][j].X, polygon.Parts[i][j].Y);
                    }
                    return xPolygon;

                default:
                    throw new InvalidOperationException(Resources.InvalidOperationException_UnsupportedGeometryType);
            }
        }

        /// <summary>
        /// Used internally to set the default value of the specified value index in { values } to that specified in 
        /// the column.
        /// </summary>
        /// <param name="values">The data structure containing the value.</param>
        /// <param name="valueIndex">The index of the value in the argument passed in.</param>
        /// <param name="column">The column information.</param>
        /// <param name="subtypeCode">Code to use if this is subtype-dependent</param>
        internal void SetDefaultValue(object values, int valueIndex, SourceDataColumn column, int subtypeCode)
        {
            DataRow row = values as DataRow;
            object[] valuesAsArray = values as object[];

            // A null default is stored as DBNull. The values object is either a DataRow or an
            // object array.
            object val = column.GetDefaultValue(subtypeCode);
            if (val == null)
                val = DBNull.Value;

            if (row != null)
                row[valueIndex] = val;
            else
                valuesAsArray[valueIndex] = val;
        }

        /// <summary>
        /// Sees if the proposed value can validly be the sub-type.
        /// </summary>
        /// <param name="proposedValue">The proposed value.</param>
        /// <returns>Validation error, or string.Empty if everything is okay</returns>
        internal string SubtypeValidationErrorMessage(object proposedValue)
        {
            if (proposedValue == DBNull.Value)
                return Resources.InvalidOperationException_InvalidNullValue;

            if (!Schema.Subtypes.Validate(proposedValue))
                return Resources.InvalidOperationException_InvalidSubtype;

            return String.Empty;
        }

        /// <summary>
        /// Sees if the proposed value can validly be the geometry column.
        /// </summary>
        /// <param name="proposedValue">The proposed value.</param>
        /// <returns>Validation error, or string.Empty if everything is okay</returns>
        internal string GeometryValidationErrorMessage(object proposedValue)
        {
            if (proposedValue == DBNull.Value)
                return Resources.InvalidOperationException_InvalidNullGeometry;

            Geometry geometry = proposedValue as Geometry;
            if (geometry == null)
                return Resources.InvalidOperationException_InvalidNullGeometry;

            if (geometry.IsEmpty)
                return Resources.InvalidOperationException_InvalidEmptyGeometry;

            // Same geometry type.
            if (geometry.GeometryType != Schema.GeometryType)
                return Resources.InvalidOperationException_InvalidGeometryType;

            // Geometry is valid.
            if (!geometry.IsValid)
                return Resources.InvalidOperationException_InvalidGeometry;

            // Envelope is within bounds.
            if (!(geometry.Extent.Within(MobileCache.Schema.FullExtent)))
                return Resources.InvalidOperationException_InvalidGeometryExtent;

            return String.Empty;
        }

        /// <summary>
        /// Sees if the proposed value can validly be the FID column.
        /// </summary>
        /// <param name="proposedValue">The proposed value.</param>
        /// <returns>Validation error, or string.Empty if everything is okay</returns>
        internal static string FidValidationErrorMessage(object proposedValue)
        {
            if (proposedValue == null || proposedValue == DBNull.Value)
                return Resources.InvalidOperationException_InvalidNullValue;

            // Only a boxed int is accepted as an FID, so a long or short value fails the type
            // check.
            if (proposedValue.GetType() == typeof(int))
                return String.Empty;

            return Resources.InvalidOperationException_InvalidValueType;
        }

        /// <summary>
        /// Sees if the proposed value can validly be the GlobalID column.
        /// </summary>
        /// <param name="proposedValue">The proposed value.</param>
        /// <returns>Validation error, or string.Empty if everything is okay</returns>
        internal static string GlobalIdValidationErrorMessage(object proposedValue)
        {
            if (proposedValue == null || proposedValue == DBNull.Value)
                return Resources.InvalidOperationException_InvalidNullValue;

            if (proposedValue.GetType() == typeof(GlobalId))
                return String.Empty;

            return Resources.InvalidOperationException_InvalidValueType;
        }

        internal string ValueValidationErrorMessage(object subtypeCode, string columnName, object proposedValue)
        {
            // A column name unknown to the schema passes validation with an empty message.
            int i = Schema.Columns.IndexOf(columnName);
            if (i < 0)
                return String.Empty;

            if (i == Schema.SubtypeColumnIndex)
            {
                return SubtypeValidationErrorMessage(proposedValue);
            }

            if (i == Schema.GeometryColumnIndex)
            {
                return GeometryValidationErrorMessage(proposedValue);
            }
            if (i == Schema.FidColumnIndex)
            {
                return FidValidationErrorMessage(proposedValue);
            }
            if (i == Schema.GlobalIdColumnIndex)
            {
                return GlobalIdValidationErrorMessage(proposedValue);
            }

            // Null, length and domain checks apply only to ordinary columns. Subtype, geometry,
            // FID and GlobalID columns returned earlier through their own rules.
            if ((Schema.Columns[i].AllowDBNull == false) && (proposedValue == DBNull.Value))
                return Resources.InvalidOperationException_InvalidNullValue;

            // Make sure the column length is shorter than the max length for a string column.
            if ((Schema.Columns[i].DataType == typeof(string)) && (proposedValue != DBNull.Value) &&
                (Schema.Columns[i].MaxLength > 0) &&
                (((string)proposedValue).Length > Schema.Columns[i].MaxLength))
                return Resources.InvalidOperationException_StringColumnLength;

                return Schema.Columns[i].DomainValidationErrorMessage(subtypeCode, proposedValue);
        }

        /// <summary>
        /// Removes all features in the cache that intersect the given extent.
        /// </summary>
        /// <param name="extent">The extent to delete features within</param>
        public Exception RemoveFeatures(Envelope extent)
        {
            return RemoveFeatures(extent, null);
        }

        /// <summary>
        /// Removes all features in the cache that intersect the given extent and satisfy
        /// the optional expression.
        /// </summary>
        /// <param name="extent">The extent to delete features within</param>
        /// <param name="expression">An optional SQL where clause expression</param>
        public Exception RemoveFeatures(Envelope extent, string expression)
        {
            // A null extent means the source's full extent.
            if (extent == null)
            {
                extent = Schema.FullExtent;
            }

            RemoveFeaturesTransaction transaction = new RemoveFeaturesTransaction(this, extent, expression);
            // Failures are returned as an exception object rather than thrown.
            return transaction.Execute();
        }

        #region Index Manager

        public bool CreateIndex(string indexName, List<string> columnNames)
        {
            if (String.IsNullOrEmpty(indexName))
            {
                throw new ArgumentException("Invalid IndexName");
            }

            if (columnNames.Count <= 0)
            {
                throw new ArgumentException("Invalid columnNames list");
            }

            if (_indexes == null)
                GetIndexes();

            // The name is checked against the cached index list, which is loaded first when it has
            // not been read yet.
            if (_indexes.ContainsKey(indexName))
                throw new InvalidOperationException(
                                string.Format(Properties.Resources.IndexNamealreadyexists, indexName));

            StringBuilder sb = new StringBuilder();
            foreach (string s in columnNames)
            {
                // Every column must exist in the source schema before anything is sent to the
                // native side.
                if (!Columns.Contains(s))
                    throw new ArgumentException(string.Format("Column {0} doesnt exist", s));
                
                sb.Append(s);
                sb.Append(",");
            }

            // Column names are joined as "a,b" for the native call; the loop appends a trailing
            // comma that is removed here. The cache is updated only when the native call reports
            // success.
            if (NativeMethods.FeatureSource_CreateIndex(NativeHandle, indexName, sb.ToString().TrimEnd(new char[] { ',' })))
            {
                _indexes.Add(indexName, columnNames);
                return true;
            }
            return false;
        }

        public Dictionary<string, List<string>> GetIndexes()
        {
            if (_indexes != null)
            {
                return _indexes;
            }

            // The cache is assigned before the native query runs, so even a failed or empty query
            // leaves a non-null dictionary. Later calls return it without asking the native side
            // again.
            _indexes = new Dictionary<string, List<string>>();

            IntPtr handle = IntPtr.Zero;
            try
            {
                handle = NativeMethods.FeatureSource_QueryIndexes(NativeHandle);
                if (handle == IntPtr.Zero)
                {
                    return _indexes;
                }

                var count = NativeMethods.StringVector_GeteCount(handle);
                var queryString = string.Empty;

                for (int i = 0; i < count; i++)
                {
                    queryString = NativeMethods.StringVector_GeteValue(handle, i);
                    if (String.IsNullOrEmpty(queryString))
                        continue;

                    //Looking for Index Name (after INDEX and before ON)
                    var indexPosition = queryString.IndexOf("INDEX", StringComparison.CurrentCultureIgnoreCase);
                    var onPosition = indexPosition == -1 ? -1 : queryString.IndexOf(" ON ", indexPosition + 5, StringComparison.CurrentCultureIgnoreCase);
                    if (indexPosition == -1 || onPosition == -1)
                        continue;

                    // The name is taken between the end of the first "INDEX" and the first " ON "
                    // after it, searched without regard to case. For "CREATE INDEX idx_a ON t
                    // (a,b)" it starts at offset 12 ("INDEX" at 7, plus its 5 letters) and yields
                    // " idx_a", which is then trimmed.
                    var indexName = queryString.Substring(indexPosition + 5, onPosition - (indexPosition + 5));
                    if (String.IsNullOrEmpty(indexName))
                        continue;
                    indexName = Trim(indexName);

                    //Looking for Column Names
                    indexPosition = queryString.IndexOf('(');
                    onPosition = queryString.IndexOf(')');
                    if (indexPosition == -1 || onPosition == -1)
                        continue;

                    // The column list is the text between the first '(' and the first ')'. "(a,b)"
                    // gives "a,b", which splits into two names.
                    var columnNames = queryString.Substring(indexPosition + 1, onPosition - indexPosition - 1);
                    if (String.IsNullOrEmpty(columnNames))
                        continue;
                    columnNames = Trim(columnNames);

                    var columnNameArray = columnNames.Split(new char[] {','});
                    if (columnNameArray.Length <= 0)
                        continue;

                    var columnNameList = new List<string>(columnNameArray);

                    // A repeated index name in the stored statements throws rather than being
                    // merged. The cache keeps the entries already added and is returned on the
                    // next call.
                    if (_indexes.ContainsKey(indexName))
                        throw new InvalidOperationException(
                            string.Format(Properties.Resources.IndexNamealreadyexists, indexName));

                    _indexes.Add(indexName, columnNameList);
                }
                return _indexes;
            }
            finally
            {
                // The native string vector is released on every exit path, including the early
                // return and the duplicate-name throw.
                if (handle != IntPtr.Zero)
                {
                    NativeMethods.StringVector_Release(handle);
                    handle = IntPtr.Zero;
                }
            }
        }

        /// <summary>
        /// Deletes the index with the given name; throws if the index doesn't exist.
        /// </summary>
        /// <param name="indexName"></param>
        public void DeleteIndex(string indexName)
        {
            if (String.IsNullOrEmpty(indexName))
                throw new ArgumentException("Invalid IndexName");

            if (this._indexes == null)
                GetIndexes();

            if (!_indexes.ContainsKey(indexName))
                throw new InvalidOperationException(
                    string.Format(Properties.Resources.IndexNamedoesntexists, indexName));

            // The native drop result is not checked; the name is removed from the cache
            // regardless.
            NativeMethods.FeatureSource_DropIndex(NativeHandle, indexName);
            _indexes.Remove(indexName);
        }
        #endregion Index Manager

        internal string Trim(string name)
        {
            // TrimStart and TrimEnd with an empty character array remove white space, so this
            // strips the spaces around names parsed from the index statements.
            name = name.TrimStart(new char[] { });
            name = name.TrimEnd(new char[] { });
            return name;
        }
    }
}
