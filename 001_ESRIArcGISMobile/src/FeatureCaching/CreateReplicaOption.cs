namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// Represents options to control how a replica is created
    /// </summary>
    public struct CreateReplicaOption
    {
        /// <summary>
        /// Gets or sets whether attachment creates should be processed when synchronizing a replica to a geodatabase
        /// </summary>
        /// <value><c>True</c> if attachment creates should be processed, <c>false</c> otherwise</value>
        public bool IncludeAttachments { get; set; }
    }
}
