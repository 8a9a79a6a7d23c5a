using ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// Provides a set of options that enables you to control the direction of replica synchronization as well as
    /// whether or not attachments should be included
    /// </summary>
    public struct SyncOption
    {
        /// <summary>
        /// Gets or sets how a replica should be synchronized with a geodatabase
        /// </summary>
        /// <value>The direction of synchronization; this defaults to bidirectional synchronization</value>
        public SyncDirection SyncDirection { get; set; }

        /// <summary>
        /// Gets or sets whether attachment creates should be processed when synchronizing a replica to a geodatabase
        /// </summary>
        /// <value><c>True</c> if attachment creates should be processed, <c>false</c> otherwise</value>
        public bool IncludeAttachments { get; set; }
    }
}
