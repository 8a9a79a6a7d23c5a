using System;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.esriSystem;


namespace ESRI.ArcGIS.Mobile.DesktopConnection
{
    /// <summary>
    /// Manages a Mobile Desktop Connection using Server Object methods.
    /// </summary>
    public class MobileDesktopConnection : FeatureCaching.Synchronization.MapDocumentConnection
    {
        private IMobileSync3 m_mobileSync3;
        private IMapDocument m_mapDocument;
        private ESRI.ArcGIS.Carto.IMap m_map;

        /// <summary>
        /// Default Constructor
        /// </summary>
        public MobileDesktopConnection()
        {
            // There is nothing performed in the constructor.
            // Server Object initialization is done in Initialize().
        }

        /// <summary>
        /// Intentionally empty. Every operation here is a single synchronous call on the local sync
        /// object, so there is nothing in progress to cancel.
        /// </summary>
        protected override void Abort()
        {
        }

        /// <summary>
        /// Gets the Mobile Sync interface and initializes the object using the specified Mobile MXD
        /// and specified output directory.
        /// </summary>
        /// <param name="mapDocumentPath">Path to the Mobile Map Document.</param>
        /// <param name="outputDir">Client-specified output directory for the new replica.</param>
        public void Initialize(string mapDocumentPath, string outputDir)
        {
            try
            {
                // Create a new instance of the server object.
                m_mobileSync3 = new MobileSyncClass() as IMobileSync3;

                // Load the map document from disk using the specified local path.
                m_mapDocument = new MapDocumentClass();
                // The empty string is the password argument for opening the document. Document
                // open and map lookup must both finish before InitDT, because later calls pass
                // m_map to the sync object.
                m_mapDocument.Open(mapDocumentPath, "");

                // Get the map we'll use for sync.
                m_map = m_mapDocument.get_Map(0);

                // Get a properyset for parameters to InitDT.
                IPropertySet propSet = new PropertySetClass();

                // The output directory can be usefull for creating replica packages.
                // This optional parameter is used throughout the Synchronization methods.
                propSet.SetProperty("OutputDir", outputDir);

                // Since this object is being initialized using MXD's the Replica Service
                // is reading the meta data from the Geodatabase. No additional params needed for InitDT.
                m_mobileSync3.InitDT(propSet);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        protected override void DownloadFile(string url, string storagePath)
        {
            // This connection only works against a local map document, so remote file download is
            // not available.
            throw new NotSupportedException();
        }

        protected override byte[] ExecuteRequest(System.IO.Stream requestStream)
        {
            // Raw request execution is not available here. Callers must use the typed sync methods
            // on this class instead.
            throw new NotSupportedException();
        }

        /// <summary>
        /// Generates a geodatabase that contains a replica.
        /// </summary>
        /// <param name="clientVersion">The value 3.2.2 should be used for clients running 9.3.1 Patch 3.2.2, 4.2, or newer.</param>
        /// <param name="outPackPath">Path to the path of new personal geodatabase.</param>
        /// <param name="outErrorString">The message describing the error if one occurred.</param>
        /// <param name="runtimeVersion">The “integer” current released used on the server. This change is used to differentiate in the majority of cases that a replica will only be created with what is currently being used on the server. The value 3.2.2 should be used for clients running 9.3.1 Patch 3.2.2, 4.2, or newer.</param>
        public void GenerateReplicaMxd(int clientVersion, string outPackPath, out string outErrorString, out int runtimeVersion)
        {
            // The replica is created in the map's own spatial reference, so no projection is
            // requested. The generated package path comes back through the sync object's out
            // parameter.
            m_mobileSync3.GenerateReplicaMXD(m_map, clientVersion, m_map.SpatialReference, out outPackPath,
                out outErrorString, out runtimeVersion);
        }

        /// <summary>
        /// Creates the mobile cache in its storage folder from the map: the replica schema the sync
        /// object generates for the map becomes the cache's MapSchema.bin. A folder that already
        /// holds a cache is left as it is and false is returned.
        /// </summary>
        /// <param name="mobileCache">The cache to create.</param>
        public bool CreateCache(ESRI.ArcGIS.Mobile.MobileServices.MobileCache mobileCache)
        {
            if (mobileCache == null)
            {
                throw new ArgumentNullException("mobileCache");
            }
            string schemaPath = System.IO.Path.Combine(mobileCache.StoragePath, "MapSchema.bin");
            if (System.IO.File.Exists(schemaPath))
            {
                return false;
            }
            System.IO.Directory.CreateDirectory(mobileCache.StoragePath);

            // The client version the synchronize tool asks for as well.
            string replicaPath, errorString;
            int runtimeVersion;
            m_mobileSync3.GenerateReplicaMXD(m_map, 15, m_map.SpatialReference, out replicaPath, out errorString, out runtimeVersion);
            if (!string.IsNullOrEmpty(errorString))
            {
                throw new System.IO.IOException(errorString);
            }
            System.IO.File.Move(replicaPath, schemaPath);
            return true;
        }

        /// <summary>
        /// Calculates and exports data changes (adds, updates, deletes) made in the child geodatabase to a new geodatabase.
        /// </summary>
        /// <param name="inPackagePath">The path of the client geodatabase that contains data modifications relative to the server.</param>
        /// <param name="mcEnvelope">Limits the export operation to features that fall within the specified extent.</param>
        /// <param name="whereClause">Limits the export operation to features that satisfy the criteria specified in the given WHERE clause.</param>
        /// <param name="outPackagePath">The path of the client geodatabase that will contain a delta that includes the data changes made by the client.</param>
        /// <param name="outErrorMsg">The message describing the error if one occurred.</param>
        public void ExportChanges(string inPackagePath, Geometries.Envelope mcEnvelope, string whereClause, out
            string outPackagePath, out string outErrorMsg)
        {
            try
            {
                // Convert our local Envelope to a WKSEnvelope.
                WKSEnvelope envelope = new WKSEnvelope();
                // This copies the four bounds field by field into the ArcObjects struct. No check
                // is made that min is below max, so the extent is passed through exactly as given.
                envelope.XMax = mcEnvelope.XMax;
                envelope.XMin = mcEnvelope.XMin;
                envelope.YMax = mcEnvelope.YMax;
                envelope.YMin = mcEnvelope.YMin;

                // Failures can arrive two ways: as a COM exception, or as text in outErrorMsg with
                // no exception. Callers need to check both.
                m_mobileSync3.ExportChanges(inPackagePath, envelope, whereClause, out outPackagePath, out outErrorMsg);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Imports data changes (adds, updates, deletes) from the child geodatabase to the parent geodatabase.
        /// </summary>
        /// <param name="inPackagePath">The geodatabase that contains changes to be imported.</param>
        /// <param name="outPackagePath">The geodatabase that will contain the conflict table.</param>
        /// <param name="errorMsg">The error, if any, returned from the operation.</param>
        public void ImportChanges(string inPackagePath, out string outPackagePath, out string errorMsg)
        {
            // A non-empty errorMsg can report a failure without throwing, so callers should
            // inspect it after the call.
            m_mobileSync3.ImportChanges(inPackagePath, out outPackagePath, out errorMsg);
        }

        /// <summary>
        /// Calculates and exports data changes (adds, updates, deletes) from the server to a new geodatabase,
        /// limiting the export operation to the specified attachments.
        /// </summary>
        /// <param name="inPackagePath">The geodatabase that contains attachment data modifications relative to the server.</param>
        /// <param name="ppAttachmentIDs">The list of attachment IDs specified relative to the replica id.</param>
        /// <param name="ppAttachmentURLs">The location relative to the URL property set to download each attachment.</param>
        /// <param name="outErrorMsg">The message describing the error if one occurred.</param>
        public void ExportAttachments(string inPackagePath, out ILongArray ppAttachmentIDs,
            out IStringArray ppAttachmentURLs, out string outErrorMsg)
        {
            try
            {
                // The ID and URL arrays are filled by the sync object. Callers should pair them by
                // index.
                m_mobileSync3.ExportAttachments(inPackagePath, out ppAttachmentIDs, out ppAttachmentURLs,
                    out outErrorMsg);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Imports attachment updates from the geodatabase to the parent geodatabase.
        /// </summary>
        /// <param name="inPackagePath">The geodatabase that contains the attachments to be imported.</param>
        /// <param name="props">A propertyset of replica options.</param>
        /// <param name="outPackPath">The geodatabase that will contain the conflict table.</param>
        /// <param name="outErrorMsg">The message describing the error if one occurred.</param>
        public void ImportAttachments(string inPackagePath, IPropertySet props, out string outPackPath,
                                      out string outErrorMsg)
        {
            try
            {
                // props is passed straight to the sync object without being inspected here.
                m_mobileSync3.ImportAttachments(inPackagePath, props, out outPackPath, out outErrorMsg);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Property. Returns whether the connection is valid and initialized.
        /// </summary>
        public override bool IsValid
        {
            // Validity depends only on the map reference. It becomes true once Initialize has
            // loaded the document and false after Dispose clears m_map.
            get { return m_map != null; }
        }


        #region IDisposable Members

        protected override void Dispose(bool disposing)
        {
            try
            {
                if (m_mapDocument != null)
                {
                    // The document is closed before its reference is dropped, which releases the
                    // file it opened.
                    m_mapDocument.Close();
                    m_mapDocument = null;
                }

                if (m_mobileSync3 != null)
                {
                    m_mobileSync3 = null;
                }

                // Clearing m_map last makes IsValid report false after disposal.
                if (m_map != null)
                {
                    m_map = null;
                }
            }
            finally
            {
                // Runs in finally so the base class still cleans up even if closing the document
                // throws.
                base.Dispose(disposing);
            }
        }

        #endregion
    }
}
