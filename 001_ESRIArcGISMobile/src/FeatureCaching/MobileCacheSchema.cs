/*
 * Wraps the native schema of a mobile cache and exposes its version, extents, precision, spatial
 * reference, workspaces and feature source schemas, caching the extents, precision, spatial
 * reference and both lists on first read. Every native-backed getter checks the handle first and
 * returns a neutral value (null, string.Empty, Color.Empty, -1 or CacheVersion.None) while it is
 * zero. The owning cache drives the lifecycle: OnMobileCacheClosing releases the handle and clears
 * every cache, and OnMobileCacheOpened fetches a new handle so later reads refill them. The Write
 * methods use the schema version to choose the byte layout of server request headers and spatial
 * filters.
 */
using System;
using System.Collections.Generic;
using System.IO;


using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization;
using System.Drawing;


namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// Represents a cache schema (<b>ObjArcGISCache_Schema</b> interface).
    /// </summary>
    internal class MobileCacheSchema : IDisposable
    {
        /// <summary>
        /// Lazily filled caches: each stays null until its getter first runs with a valid handle,
        /// and Dispose(true) resets all of them so a reopened cache is read again.
        /// </summary>
        private Envelope _initialExtent;
        private Envelope _fullExtent;
        private PrecisionSystem _precisionSystem;
        private SpatialReference _spatialReference;
        private List<Workspace> _workspaces;
        private List<FeatureSourceSchema> _featureSourceSchemas;

        /// <summary>
        /// Without a native handle every native-backed getter returns its neutral value; ReadOnly
        /// stays false and MobileCache stays null.
        /// </summary>
        internal MobileCacheSchema()
        {
            NativeHandle = IntPtr.Zero;
        }

        internal MobileCacheSchema(MobileCache mobileCache)
            : this()
        {
            ReadOnly = true;
            this.MobileCache = mobileCache;

            // A closed cache yields a schema with a zero handle; OnMobileCacheOpened can attach
            // one once the cache is open.
            if (!mobileCache.IsOpen)
            {
                return;
            }

            this.NativeHandle = NativeMethods.MobileCache_GetSchema(mobileCache.NativeHandle);
        }

        /// <summary>
        /// Only the native release path runs from the finalizer; the managed caches are left alone.
        /// </summary>
        ~MobileCacheSchema()
        {
            Dispose(false);
        }


        #region Properties

        /// <summary>
        /// Determines whether the schema can only be read.
        /// </summary>
        public bool ReadOnly { get; private set; }

        internal MobileCache MobileCache { get; private set; }

        internal IntPtr NativeHandle { get; private set; }

        /// <summary>
        /// A zero handle means the schema is detached, either because the cache was closed when
        /// this object was built or because Dispose released it.
        /// </summary>
        private bool IsInvalid
        {
            get
            {
                return NativeHandle == IntPtr.Zero;
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Called by the owning cache before it closes. Going through Dispose(true) releases the
        /// native schema, clears all caches and suppresses finalization.
        /// </summary>
        internal void OnMobileCacheClosing()
        {
            ((IDisposable)this).Dispose();
            NativeHandle = IntPtr.Zero;
        }

        /// <summary>
        /// Requires MobileCache to be set and open. The caches were cleared on close, so each
        /// getter reads from this new handle the next time it runs.
        /// </summary>
        internal void OnMobileCacheOpened()
        {
            NativeHandle = NativeMethods.MobileCache_GetSchema(this.MobileCache.NativeHandle);
        }

        #endregion

        #region ICacheSchema Members

        /// <summary>
        /// Gets the cache version.
        /// </summary>
        public CacheVersion Version
        {
            get
            {
                if (IsInvalid)
                {
                    return CacheVersion.None;
                }

                // The native integer is cast straight to CacheVersion, and the version comparisons
                // in the Write methods compare these underlying values.
                return (CacheVersion)NativeMethods.MobileCacheSchema_GetVersion(this.NativeHandle);
            }
        }

        /// <summary>
        /// Gets the supported precision.
        /// </summary>
        public PrecisionSystem PrecisionSystem
        {
            get
            {
                if (IsInvalid)
                {
                    return null;
                }

                if (this._precisionSystem == null)
                {
                    // Built once from this schema object and reused until Dispose clears it.
                    this._precisionSystem = new PrecisionSystem(this);
                }
                return this._precisionSystem;
            }
        }

        /// <summary>
        /// Gets the initial geographic area (recommended extent) of the map.
        /// Used when initializing view of a layer.
        /// </summary>
        public Envelope InitialExtent
        {
            get
            {
                if (IsInvalid)
                {
                    return null;
                }

                if (this._initialExtent == null)
                {
                    // The native call fills this fresh Envelope in place, and the filled object is
                    // returned on every later read.
                    this._initialExtent = new Envelope();
                    NativeMethods.MobileCacheSchema_QueryInitialExtent(this.NativeHandle, this._initialExtent);
                }
                return this._initialExtent;
            }
        }

        /// <summary>
        /// Gets the full extent of the registered layer (full geographic bounds of a layer).
        /// Used as the extent for the MxD Spatial Bookmark.
        /// </summary>
        public Envelope FullExtent
        {
            get
            {
                if (IsInvalid)
                {
                    return null;
                }

                if (this._fullExtent == null)
                {
                    // Filled in place by the native query like the initial extent, then reused
                    // until the caches are cleared.
                    this._fullExtent = new Envelope();
                    NativeMethods.MobileCacheSchema_QueryFullExtent(this.NativeHandle, this._fullExtent);
                }
                return this._fullExtent;
            }
        }

        /// <summary>
        /// Queries the server map name.
        /// </summary>
        public string ServerMapName
        {
            get
            {
                if (IsInvalid)
                {
                    return string.Empty;
                }

                return NativeMethods.MobileCacheSchema_GetMapName(this.NativeHandle);
            }
        }

        /// <summary>
        /// Gets the background color.
        /// Used to determine the defintion query color for the registered layer(s).
        /// </summary>
        public Color BackgroundColor
        {
            get
            {
                if (IsInvalid)
                {
                    return Color.Empty;
                }

                return NativeMethods.MobileCacheSchema_GetBackgroundColor(NativeHandle);
            }
        }

        /// <summary>
        /// Gets the Checksum of the initial map.
        /// </summary>
        public long Checksum
        {
            get
            {
                if (IsInvalid)
                {
                    // -1 marks a missing schema; WriteRequestHeader casts the checksum to uint,
                    // which turns -1 into 4294967295.
                    return -1L;
                }

                return NativeMethods.MobileCacheSchema_GetChecksum(this.NativeHandle);
            }
        }


        /// <summary>
        /// Gets the spatial reference of the cache.
        /// return <see langword="null"/> if it is unknown.
        /// </summary>
        public SpatialReference SpatialReference
        {
            get
            {
                if (IsInvalid)
                {
                    return null;
                }

                if (_spatialReference != null)
                {
                    return this._spatialReference;
                }

                // spatial reference of the mobile cache
                string cs = NativeMethods.MobileCacheSchema_GetCoordinateSystem(this.NativeHandle);
                // The spatial reference is cached before its WGS84 converter is attached below, so
                // the converter is set up once per cached instance.
                _spatialReference = SpatialReference.Create(cs);

                GeoTransformation wgs84Transformation = null;

                // wgs84Transformation
                int count = NativeMethods.MobileCacheSchema_GetGeoTransformationCount(NativeHandle);
                // With no transformation listed, the converter gets a GeoTransformation built from
                // the spatial reference alone.
                if (count == 0) // no geo transformation
                {
                    wgs84Transformation = new GeoTransformation(_spatialReference);
                    _spatialReference.Wgs84SpatialReferenceConverter = new SpatialReferenceConverter(_spatialReference, wgs84Transformation);
                    return _spatialReference;
                }

                IntPtr geoTransformSchemaHandle = IntPtr.Zero;
                try
                {
                    // Only index 0 is read, even when the count is greater than one.
                    geoTransformSchemaHandle = NativeMethods.MobileCacheSchema_GetGeoTransformationSchema(NativeHandle, 0);

                    // Only one geotransform schema is supported
                    string gtName = NativeMethods.GeoTransformationSchema_GetName(geoTransformSchemaHandle);

                    // QueryInfo fills these three values by reference; NotSupported is the
                    // starting type.
                    bool reversible = true;
                    int parameterCount = 0;
                    GeoTransformationType gtType = GeoTransformationType.NotSupported;
                    NativeMethods.GeoTransformationSchema_QueryInfo(
                        geoTransformSchemaHandle,
                        ref gtType,
                        ref reversible,
                        ref parameterCount);

                    // The array length comes from parameterCount, so a count of 0 passes an empty
                    // array to QueryParameters.
                    double[] parameterValues = new double[parameterCount];
                    NativeMethods.GeoTransformationSchema_QueryParameters(
                        geoTransformSchemaHandle,
                        parameterValues);

                    // Direct is handled like the no-transformation case. NotSupported leaves
                    // wgs84Transformation null, and the converter built below receives that null.
                    if (gtType == GeoTransformationType.Direct)
                    {
                        wgs84Transformation = new GeoTransformation(_spatialReference);
                    }
                    else if (gtType != GeoTransformationType.NotSupported)
                    {
                        wgs84Transformation = new GeoTransformation(_spatialReference, gtName, gtType, reversible, parameterValues);
                    }
                }
                finally
                {
                    // The transformation schema handle is released on every path, including when a
                    // query throws, because only the values copied out of it are kept.
                    if (geoTransformSchemaHandle != IntPtr.Zero)
                    {
                        NativeMethods.GeoTransformationSchema_Release(geoTransformSchemaHandle);
                    }
                }

                _spatialReference.Wgs84SpatialReferenceConverter = new SpatialReferenceConverter(_spatialReference, wgs84Transformation);

                return _spatialReference;
            }

        }

        #endregion

        #region ICacheSchema Members

        /// <summary>
        /// Gets the list of workspaces that form the Mobile Cache.
        /// </summary>
        public IList<Workspace> Workspaces
        {
            get
            {
                if (IsInvalid)
                {
                    return null;
                }

                if (this._workspaces == null)
                {
                    int count = NativeMethods.MobileCacheSchema_GetWorkspaceCount(this.NativeHandle);
                    this._workspaces = new List<Workspace>(count);
                    for (int index = 0; index < count; index++)
                    {
                        // Each Workspace gets this schema and its index rather than a native
                        // pointer.
                        this._workspaces.Add(new Workspace(this, index));
                    }
                }
                return this._workspaces;
            }
        }

        /// <summary>
        /// Gets the list of feature source schemas.
        /// </summary>
        public IList<FeatureSourceSchema> FeatureSourceSchemas
        {
            get
            {
                if (IsInvalid)
                {
                    return null;
                }

                if (this._featureSourceSchemas == null)
                {
                    int count = NativeMethods.MobileCacheSchema_GetFeatureSourceCount(this.NativeHandle);
                    this._featureSourceSchemas = new List<FeatureSourceSchema>(count);

                    for (int index = 0; index < count; index++)
                    {
                        // Each FeatureSourceSchema wraps the native pointer for its index, so the
                        // list keeps native index order.
                        FeatureSourceSchema featureSourceSchema = new FeatureSourceSchema(
                            NativeMethods.MobileCacheSchema_GetFeatureSourceSchema(NativeHandle, index));

                        this._featureSourceSchemas.Add(featureSourceSchema);
                    }
                }
                return this._featureSourceSchemas;
            }
        }

        #endregion

        /// <summary>
        /// Maps a request code to the byte written for this cache version. For Version930 only four
        /// request types are accepted, and each is shifted down by 8, so a code whose byte value
        /// were 20 would be sent as 12; any other code throws InvalidOperationException. Below
        /// Version1000, DownloadFeatures is shifted up by 2. In every other case the enum's byte
        /// value passes through unchanged.
        /// </summary>
        internal byte GetCorrectedRequestCode(ServerRequestCode requestCode)
        {
            if (this.Version == CacheVersion.Version930)
            {
                switch (requestCode)
                {
                    case ServerRequestCode.DownloadFeatures:
                    case ServerRequestCode.GetRasterTiles:
                    case ServerRequestCode.UploadFeatures:
                    case ServerRequestCode.GetFeatureCount:
                        return (byte)((byte)requestCode - 8);
                    default:
                        throw new InvalidOperationException("Unsupported request.");
                }
            }

            // Version930 has already returned or thrown above, so this covers the other versions
            // below Version1000.
            if (Version < CacheVersion.Version1000 && requestCode == ServerRequestCode.DownloadFeatures)
            {
                return (byte)((byte)requestCode + 2);
            }

            return (byte)requestCode;
        }

        /// <summary>
        /// Writes the request prefix in a fixed order: the corrected code byte, then the version as
        /// an int when it is newer than Version920, then a 4-byte checksum, then the coordinate
        /// system string from Version1000 on. From Version1000 on, download, upload and
        /// feature-count requests write 0 instead of the schema checksum.
        /// </summary>
        internal void WriteRequestHeader(ServerRequestCode requestCode, BinaryWriter binaryWriter)
        {
            binaryWriter.Write(GetCorrectedRequestCode(requestCode));

            // Request version.
            if (Version > CacheVersion.Version920)
            {
                binaryWriter.Write((int)Version);
            }

            bool validateChecksum = true;

            if (Version >= CacheVersion.Version1000)
            {
                switch (requestCode)
                {
                    // Request types for which checksum is not validated.
                    case ServerRequestCode.DownloadFeatures:
                    case ServerRequestCode.UploadFeatures:
                    case ServerRequestCode.GetFeatureCount:
                        validateChecksum = false;
                        break;
                }
            }

            if (validateChecksum)
            {
                // Checksum of cache or replica.
                binaryWriter.Write((uint)this.Checksum);
            }
            else
            {
                // ChecksumValidateion = false.
                binaryWriter.Write(0u);
            }

            if (Version >= CacheVersion.Version1000)
            {
                // BinaryWriter writes the string with a length prefix ahead of its characters.
                binaryWriter.Write(this.SpatialReference.CoordinateSystemString);
            }
        }

        /// <summary>
        /// The precision block, which is empty before Version1000, comes first and is followed by
        /// the filter's own encoding of geometry, relation, where clause and fids. The extent that
        /// QueryFilter.WriteBinary returns is not used.
        /// </summary>
        internal void WriteSpatialFilter(QueryFilter filter, BinaryWriter binaryWriter)
        {
            WritePrecisionSystem(binaryWriter);
            filter.WriteBinary(binaryWriter);
        }

        /// <summary>
        /// From Version1000 on this writes the XY scale followed by the full extent. Older versions
        /// get nothing, so their spatial filters start directly with the filter bytes.
        /// </summary>
        internal void WritePrecisionSystem(BinaryWriter binaryWriter)
        {

            if (Version < CacheVersion.Version1000)
            {
                // inperceptible as byte stream change between cache versions
                return;
            }

            binaryWriter.Write(this.PrecisionSystem.XYScale);
            this.FullExtent.WriteBinary(binaryWriter);
        }

        #region IDisposable Members

        /// <summary>
        ///  <para>
        /// For a detailed description of the pattern (including the <see cref="Dispose(bool)">protected overridable Dispose(bool)</see> 
        /// method) see Framework Design Guidelines, Addison-Wesley, 2006, ISBN 0-321-24675-6.
        /// </para>
        /// </summary>
        /// <filterpriority>3</filterpriority>
        protected virtual void Dispose(bool disposing)
        {
            // The native schema is released on both the dispose and finalizer paths, while the
            // managed caches below are cleared only when disposing is true.
            if (NativeHandle != IntPtr.Zero)
            {
                NativeMethods.MobileCacheSchema_Release(NativeHandle);
            }

            NativeHandle = IntPtr.Zero;

            if (!disposing)
            {
                return;
            }

            _initialExtent = null;
            _fullExtent = null;
            _precisionSystem = null;
            _workspaces = null;
            _featureSourceSchemas = null;

            // The schema created this spatial reference and disposes it along with the other
            // caches.
            if (_spatialReference != null)
            {
                _spatialReference.Dispose();
            }
            _spatialReference = null;
        }

        /// <summary>
        /// Reached through a cast to IDisposable, as OnMobileCacheClosing does. Finalization is
        /// suppressed because the native handle has already been released.
        /// </summary>
        void IDisposable.Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
