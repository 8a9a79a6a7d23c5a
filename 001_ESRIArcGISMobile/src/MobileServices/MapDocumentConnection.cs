/*
 * Sends binary requests to a map service and turns the replies into a local cache, feature counts
 * and version operations. Each operation writes a request code, cache or workspace headers and its
 * arguments into a memory stream. The stream is rewound and passed to the abstract ExecuteRequest,
 * which a subclass implements for its transport, and the returned bytes are read back. CreateCache
 * fetches a schema and hands it to native calls that initialize cache files on disk. Dispose
 * aborts any pending request before the base component is released.
 */
using System;
using System.ComponentModel;
using System.Data.Common;
using Res = ESRI.ArcGIS.Mobile.Properties.Resources;
using ESRI.ArcGIS.Mobile.Geometries;
using System.IO;
using System.Security;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    [DesignerCategoryAttribute("code")]
    public abstract class MapDocumentConnection : Component
    {
        /// <summary>
        /// Cache versions below this value also write the workspace's default version name into
        /// CreateNewVersion requests.
        /// </summary>
        private const int SCHEMA_VERSION_13 = 13;

        protected MapDocumentConnection()
            : base() 
        { 
        }

        /// <summary>
        /// The null check runs before container.Add, so a failed call leaves nothing registered.
        /// </summary>
        protected MapDocumentConnection(IContainer container)
            : this()
        {
            if (container == null)
            {
                throw new ArgumentNullException("container");
            }
            container.Add(this);
        }

        #region Overrides

        /// <summary>
        /// Abort runs only on explicit disposal, never from the finalizer path. base.Dispose sits
        /// in finally so it still runs if Abort throws.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!disposing)
                {
                    return;
                }
                this.Abort();
            }
            finally
            {
                base.Dispose(disposing);
            }
        }
        #endregion

        /// <summary>
        /// Subclasses send the stream's content from its current position and return the reply
        /// bytes. RequestSchema treats a null result as an invalid server response.
        /// </summary>
        protected abstract byte[] ExecuteRequest(Stream requestStream);
        /// <summary>
        /// Wraps the array in a memory stream so byte-array callers use the same stream-based
        /// transport. The stream is disposed once the call returns.
        /// </summary>
        protected internal virtual byte[] ExecuteRequest(byte[] requestData)
        {
            using (MemoryStream stream = new MemoryStream(requestData))
            {
                return this.ExecuteRequest(stream);
            }
        }
        protected internal abstract void Abort();

        /// <summary>
        /// Returns 1000 when running on Windows CE and 10000 on every other platform. Subclasses
        /// may override it.
        /// </summary>
        protected internal virtual int FeatureDownloadThreshold
        {
            get 
            {
              if(Environment.OSVersion.Platform == PlatformID.WinCE)        
              {
                return 1000;
              }
              return 10000;
            }
        }

        protected internal virtual int RecommendedUploadBufferSize
        {
            // Equals 2 * 1024 * 1024 = 2,097,152 bytes.
            get { return 2*1024*1024; }
        }

        /// <summary>
        /// The request writers leave the stream positioned at its end, so it must be rewound first.
        /// Otherwise the transport would start reading after the last byte. The reply bytes are
        /// wrapped in a RequestResponse for typed reading.
        /// </summary>
        internal RequestResponse Execute(Stream requestStream)
        {
            requestStream.Seek(0, SeekOrigin.Begin);
            return new RequestResponse(this.ExecuteRequest(requestStream));
        }

        public bool CreateCache(string cacheStoragePath, string targetCoordinateSystemString)
        {
            return this.CreateCache(cacheStoragePath, targetCoordinateSystemString, CacheVersion.Version100Beta2);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public bool CreateCache(string cacheStoragePath, CacheVersion cacheVersion)
        {
            return this.CreateCache(cacheStoragePath, string.Empty, cacheVersion);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public bool CreateCache(string cacheStoragePath, string targetCoordinateSystemString, CacheVersion cacheVersion)
        {
            if (!this.IsValid)
            {
                throw new InvalidOperationException(Res.InvalidOperationException_InvalidServerProtocolState);
            }
            if (string.IsNullOrEmpty(cacheStoragePath))
            {
                throw new ArgumentNullException("cacheStoragePath");
            }
            if (Directory.Exists(cacheStoragePath) && File.Exists(Path.Combine(cacheStoragePath, "MapSchema.bin")))
            {
                return false;
            }

            if (Directory.Exists(cacheStoragePath))
            {
                string[] fileToDelete = Directory.GetFiles(cacheStoragePath);
                foreach (string f in fileToDelete)
                {
                    // The extension test is an exact string comparison. Files with any other
                    // extension are left in place.
                    if (Path.GetExtension(f) != ".bin" && Path.GetExtension(f) != ".idx")
                    {
                        continue;
                    }

                    // A failed delete is swallowed and cache creation continues over whatever file
                    // remains.
                    try
                    {
                        File.Delete(f);
                    }
                    catch (Exception)
                    {
                        ///Ignore File could be in use                                        
                    }
                }
            }
            else
            {
                Directory.CreateDirectory(cacheStoragePath);
            }

            try
            {
                // The schema is requested before any native handle exists, so a server error
                // leaves no half-initialized cache handle.
                byte[] schemaBuffer = RequestSchema(targetCoordinateSystemString, cacheVersion);
                CreateCacheFile(cacheStoragePath, schemaBuffer);
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }


        public bool CreateCache(string cacheStoragePath)
        {
            return this.CreateCache(cacheStoragePath, string.Empty);
        }

        /// <summary>
        /// Uses the cache's StoragePath with an empty coordinate system string and the default
        /// cache version.
        /// </summary>
        public bool CreateCache(MobileCache mobileCache)
        {
            if (mobileCache == null)
            {
                throw new ArgumentNullException("mobileCache");
            }

            return this.CreateCache(mobileCache.StoragePath);
        }

        /// <summary>
        /// Creates a native cache handle and initializes it at cachePath with the schema bytes. A
        /// false result becomes an IOException. The finally block releases a non-zero handle
        /// whether initialization succeeds, fails or throws.
        /// </summary>
        private static void CreateCacheFile(string cachePath, byte[] schemaBuffer)
        {
            IntPtr handle = IntPtr.Zero;
            try
            {
                handle = NativeMethods.MobileCache_Create(null);
                bool succeeded = NativeMethods.MobileCache_Initialize(handle, cachePath, schemaBuffer,
                    schemaBuffer.Length);
                if (!succeeded)
                {
                    throw new IOException(Res.InvalidOperationException_CouldNotCreateCache);
                }
            }
            finally
            {
                if (handle != IntPtr.Zero)
                {
                    NativeMethods.MobileCache_Delete(handle);
                }
            }
        }

        /// <summary>
        /// Rejects versions outside the native implemented range, with both bounds inclusive. The
        /// request holds a request-code byte and the version as an Int32. The coordinate system
        /// string is appended only for versions above
        /// Version920Beta1KnownToTheWorldAsCacheVersion7. A null coordinate string is sent as
        /// empty.
        /// </summary>
        private byte[] RequestSchema(string targetCoordinateSystemString, CacheVersion cacheVersion)
        {
            if (cacheVersion > NativeMethods.GetMaximumImplementedVersion())
            {
                throw new ArgumentOutOfRangeException("cacheVersion");
            }
            if (cacheVersion < NativeMethods.GetMinimumImplementedVersion())
            {
                throw new ArgumentOutOfRangeException("cacheVersion");
            }
            if (targetCoordinateSystemString == null)
            {
                targetCoordinateSystemString = string.Empty;
            }

            using (MemoryStream requestStream = new MemoryStream())
            {
                ServerBinaryWriter writer = new ServerBinaryWriter(requestStream, cacheVersion);
                writer.Write((byte)ServerRequestCode.GetSchema);
                writer.Write((int)cacheVersion);
                if (cacheVersion > CacheVersion.Version920Beta1KnownToTheWorldAsCacheVersion7)
                {
                  writer.Write(targetCoordinateSystemString);
                }

                // The rewind is needed here because ExecuteRequest is called directly instead of
                // through Execute.
                requestStream.Seek(0, SeekOrigin.Begin);
                byte[] content = this.ExecuteRequest(requestStream);
                if (content == null)
                {
                    throw new InvalidOperationException(Res.InvalidOperationException_InvalidServerResponse);
                }

                return content;
            }
        }
 
        public int GetFeatureCount(FeatureLayer featureLayer, QueryFilter filter)
        {
            return this.GetFeatureCount(featureLayer, filter, featureLayer.VersionName);
        }

        /// <summary>
        /// A null filter is replaced by an intersect filter over the layer's own extent, so the
        /// whole layer is counted. The request is written in a fixed order: cache header, layer
        /// header with the version name, then spatial filter. The reply is read as a single Int32.
        /// </summary>
        public int GetFeatureCount(FeatureLayer featureLayer, QueryFilter filter, string versionName)
        {
            if (!this.IsValid)
            {
                throw new InvalidOperationException(Res.InvalidOperationException_InvalidServerProtocolState);
            }
            if (featureLayer == null)
            {
                throw new ArgumentNullException("featureLayer");
            }
            if (filter == null)
            {
                filter = new QueryFilter(featureLayer.GetExtent(), GeometricRelationshipType.Intersect);
            }

            MobileCache cache = featureLayer.MobileCache;
            using (MemoryStream requestStream = new MemoryStream())
            {
                var writer = new ServerBinaryWriter(requestStream, cache.CacheVersion);
                cache.WriteRequestHeader(ServerRequestCode.GetFeatureCount, writer);
                featureLayer.WriteRequestHeader(versionName, writer);
                cache.WriteSpatialFilter(filter, writer);

                RequestResponse response = Execute(requestStream);
                return response.ReadInt32();
            }
        }

        /// <summary>
        /// Rejects an empty name and a name equal to the workspace's default version. Returns false
        /// when the server reports VersionAlreadyExists and rethrows every other RequestException.
        /// </summary>
        public bool CreateNewVersion(Workspace workspace, string newVersionName)
        {
            if (workspace == null)
            {
                throw new ArgumentNullException("workspace");
            }
            if (string.IsNullOrEmpty(newVersionName))
            {
                throw new ArgumentNullException("newVersionName");
            }
            if (workspace.DefaultVersionName == newVersionName)
            {
                throw new InvalidOperationException();
            }
            using (
                MemoryStream requestStream = new MemoryStream())
            {
              ServerBinaryWriter serverWriter = new ServerBinaryWriter(requestStream, workspace.MobileCache.CacheVersion);
              workspace.MobileCache.WriteRequestHeader(ServerRequestCode.CreateVersion, serverWriter);
              workspace.WriteBinary(serverWriter);
              // For example, at cache version 12 the default name and then the new name are
              // written. At version 13 or later only the new name is written.
              if ((int)workspace.MobileCache.CacheVersion < SCHEMA_VERSION_13)
              {
                  serverWriter.Write(workspace.DefaultVersionName);
              }
              serverWriter.Write(newVersionName);
              try
              {
                  Execute(requestStream);
              }
              catch (RequestException exception)
              {
                  if (exception.ErrorCode == RequestErrorCode.VersionAlreadyExists)
                  {
                      return false;
                  }
                  throw;
              }
            }
            return true;
        }

        /// <summary>
        /// Refuses to run while the workspace is on its default version. The request is the
        /// workspace data, the version name and the action as one byte.
        /// </summary>
        public bool CloseVersion(Workspace workspace, CloseVersionActions action, string versionName)
        {
            if (workspace == null)
            {
                throw new ArgumentNullException("workspace");
            }
            if (workspace.DefaultVersionName == workspace.VersionName)
            {
                throw new InvalidOperationException();
            }

            RequestResponse response;
            using (MemoryStream requestStream = new MemoryStream())
            {
                ServerBinaryWriter writer = new ServerBinaryWriter(requestStream, workspace.MobileCache.CacheVersion);
                workspace.MobileCache.WriteRequestHeader(ServerRequestCode.CloseVersion, writer);
                workspace.WriteBinary(writer);
                writer.Write(versionName);
                writer.Write((byte)action);
                response = Execute(requestStream);
            }

            // Reading starts at the response's current position. The response was built from bytes
            // already returned, so it stays readable after the request stream is disposed.
            using (ServerBinaryReader reader = response.CreateCurrentPositionReader(workspace.MobileCache.CacheVersion))
            {
                int success = (int)reader.ReadByte();

                // A status byte of 0x01 or 0x02 raises InvalidOperationException. Any other value
                // lets the method return true.
                if ((success == 0x01) || (success == 0x02))
                {
                  throw new InvalidOperationException(Res.InvalidOperationException_CouldNotReconcileAndPost);
                }
            }
            return true;
        }


        public abstract bool IsValid { get; }

    }
}
