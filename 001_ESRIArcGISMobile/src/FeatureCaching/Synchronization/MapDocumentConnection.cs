using System;
using System.ComponentModel;
using System.IO;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
    /// <summary>
    /// The connection the synchronization agents send their requests through: a derived class
    /// carries a request to the server (or to a map document on the desktop) and hands back the
    /// answer.
    /// </summary>
    public abstract class MapDocumentConnection : Component
    {
        protected MapDocumentConnection()
        {
        }

        protected MapDocumentConnection(IContainer container)
            : this()
        {
            if (container == null)
            {
                throw new ArgumentNullException("container");
            }
            container.Add(this);
        }

        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing)
                {
                    Abort();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Sends the request and returns the server's answer.
        /// </summary>
        protected abstract byte[] ExecuteRequest(Stream requestStream);

        protected internal virtual byte[] ExecuteRequest(byte[] requestData)
        {
            using (MemoryStream stream = new MemoryStream(requestData))
            {
                return ExecuteRequest(stream);
            }
        }

        /// <summary>
        /// Stops the request under way.
        /// </summary>
        protected internal abstract void Abort();

        /// <summary>
        /// Stores the file at the URL (an attachment) at the storage path.
        /// </summary>
        protected internal abstract void DownloadFile(string url, string storagePath);

        public abstract bool IsValid { get; }

        /// <summary>
        /// Caps how many features one download request asks for.
        /// </summary>
        protected internal virtual int FeatureDownloadThreshold
        {
            get { return Environment.OSVersion.Platform == PlatformID.WinCE ? 1000 : 10000; }
        }

        protected internal virtual int RecommendedUploadBufferSize
        {
            get { return 2 * 1024 * 1024; }
        }

        /// <summary>
        /// Attachments of this size in bytes or larger are not uploaded; 0 uploads all. It is
        /// raised to the size of an attachment the server failed to take.
        /// </summary>
        public int AttachmentSizeSkipLimit { get; set; }

        internal RequestResponse Execute(Stream requestStream)
        {
            // The writer leaves the position at the end, so the stream is rewound before sending.
            requestStream.Seek(0, SeekOrigin.Begin);
            return new RequestResponse(ExecuteRequest(requestStream));
        }

        /// <summary>
        /// The number of the feature source's features on the server that the filter selects in
        /// the version.
        /// </summary>
        public int GetFeatureCount(FeatureSource featureSource, QueryFilter filter, string versionName)
        {
            if (!IsValid)
            {
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerProtocolState);
            }
            if (featureSource == null)
            {
                throw new ArgumentNullException("featureSource");
            }
            if (filter == null)
            {
                filter = new QueryFilter(featureSource.FullExtent, GeometricRelationshipType.Intersect, null);
            }

            MobileCacheSchema schema = featureSource.MobileCache.Schema;
            using (MemoryStream requestStream = new MemoryStream())
            {
                ServerBinaryWriter writer = new ServerBinaryWriter(requestStream, schema.Version);
                schema.WriteRequestHeader(ServerRequestCode.GetFeatureCount, writer);
                featureSource.WriteRequestHeader(versionName, writer);
                schema.WriteSpatialFilter(filter, writer);

                RequestResponse response = Execute(requestStream);
                return response.ReadInt32();
            }
        }
    }
}
