using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Exceptions;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// Represents the results of a synchronization operation with a feature service
    /// </summary>
    public struct FeatureServiceReplicaResults
    {
        /// <summary>
        /// Use this instead of the default constructor, which leaves every list null. Errors is not
        /// set here and stays null.
        /// </summary>
        internal static FeatureServiceReplicaResults Create()
        {
            FeatureServiceReplicaResults retVal = new FeatureServiceReplicaResults();
            retVal.DeletedFeaturesDownloaded = new List<int>();
            retVal.DeletedFeaturesUploaded = new List<int>();
            retVal.ModifiedFeaturesDownloaded = new List<int>();
            retVal.ModifiedFeaturesUploaded = new List<int>();
            retVal.NewFeaturesDownloaded = new List<int>();
            retVal.NewFeaturesUploaded = new List<int>();
            
            retVal.DeletedAttachmentsDownloaded = new List<int>();
            retVal.DeletedAttachmentsUploaded = new List<int>();
            retVal.NewAttachmentsDownloaded = new List<int>();
            retVal.NewAttachmentsUploaded = new List<int>();

            retVal.UploadErrors = new List<ErrorDetail>();
            retVal.DownloadErrors = new List<ErrorDetail>();
            return retVal;
        }

        /// <summary>
        /// This is a shallow copy: the new value shares the same list instances, so changing a list
        /// through one copy shows in the other. Errors is not copied.
        /// </summary>
        internal FeatureServiceReplicaResults Clone()
        {
            FeatureServiceReplicaResults serviceInfoResults = new FeatureServiceReplicaResults();
            serviceInfoResults.DeletedAttachmentsDownloaded = this.DeletedAttachmentsDownloaded;
            serviceInfoResults.DeletedAttachmentsUploaded = this.DeletedAttachmentsUploaded;
            serviceInfoResults.DeletedFeaturesDownloaded = this.DeletedFeaturesDownloaded;
            serviceInfoResults.DeletedFeaturesUploaded = this.DeletedFeaturesUploaded;
            serviceInfoResults.UploadErrors = this.UploadErrors;
            serviceInfoResults.DownloadErrors = this.DownloadErrors;
            serviceInfoResults.ModifiedFeaturesDownloaded = this.ModifiedFeaturesDownloaded;
            serviceInfoResults.ModifiedFeaturesUploaded = this.ModifiedFeaturesUploaded;
            serviceInfoResults.NewAttachmentsDownloaded = this.NewAttachmentsDownloaded;
            serviceInfoResults.NewAttachmentsUploaded = this.NewAttachmentsUploaded;
            serviceInfoResults.NewFeaturesDownloaded = this.NewFeaturesDownloaded;
            serviceInfoResults.NewFeaturesUploaded = this.NewFeaturesUploaded;
            return serviceInfoResults;
        }

        /// <summary>
        /// Assigning to this replaces every field, including Errors, with a fresh set of empty
        /// lists.
        /// </summary>
        internal void Reset()
        {
            // Because this is a struct, Reset only changes the variable it is called on, not
            // copies made earlier.
            this = FeatureServiceReplicaResults.Create();
        }

        /// <summary>
        /// Gets a list of results containing the OIDs of the features that were newly added on the server
        /// </summary>
        public IList<int> NewFeaturesUploaded { get;internal set; }
        /// <summary>
        /// Gets a list of results containing the OIDs of the features that were deleted on the server
        /// </summary>
        public IList<int> DeletedFeaturesUploaded { get; internal set; }
        /// <summary>
        /// Gets a list of results containing the OIDs of the features that were modified on the server
        /// </summary>
        public IList<int> ModifiedFeaturesUploaded { get; internal set; }

        /// <summary>
        /// Gets a list of results containing the OIDs of the features that were newly downloaded
        /// </summary>
        public IList<int> NewFeaturesDownloaded { get; internal set; }
        /// <summary>
        /// Gets a list of results containing the OIDs of the features that were deleted from the local cache
        /// </summary>
        public IList<int> DeletedFeaturesDownloaded { get; internal set; }
        /// <summary>
        /// Gets a list of results containing the OIDs of the features that were modified on the local cache
        /// </summary>
        public IList<int> ModifiedFeaturesDownloaded { get; internal set; }

        /// <summary>
        /// Gets a list of results containing the OIDs of the attachments that were newly added on the server
        /// </summary>
        public IList<int> NewAttachmentsUploaded { get; internal set; }
        /// <summary>
        /// Gets a list of results containing the OIDs of the attachments that were deleted on the server
        /// </summary>
        public IList<int> DeletedAttachmentsUploaded { get; internal set; }
        /// <summary>
        /// Gets a list of results containing the OIDs of the attachments that were newly downloaded on the local cache
        /// </summary>
        public IList<int> NewAttachmentsDownloaded { get; internal set; }
        /// <summary>
        /// Gets a list of results containing the OIDs of the attachments that were deleted from the local cache
        /// </summary>
        public IList<int> DeletedAttachmentsDownloaded { get; internal set; }

        /// <summary>
        /// Gets a list of <see cref="ErrorDetail"/> containing errors that were produced during the upload of data
        /// </summary>
        public IList<ErrorDetail> UploadErrors { get; internal set; }
        /// <summary>
        /// Gets a list of <see cref="ErrorDetail"/> containing errors that were produced during the download of data
        /// </summary>
        public IList<ErrorDetail> DownloadErrors { get; internal set; }
        /// <summary>
        /// Gets a list of <see cref="ErrorDetail"/> containing all errors that were produced during synchronization
        /// </summary>
        public IList<ErrorDetail> Errors { get; internal set; }
       
    }
}
