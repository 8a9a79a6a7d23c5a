namespace ESRI.ArcGIS.Mobile.CoreApi
{
    /// <summary>
    /// Schema versions at which the cache layout changed.
    /// </summary>
    internal static class MobileCacheSchemaVersion
    {
        /// <summary>
        /// The last schema without a fid column in the change tracking; up to it, server data
        /// replaces original features through the native removal.
        /// </summary>
        internal const FeatureCaching.CacheVersion AddColumnFid = FeatureCaching.CacheVersion.Version930;
    }
}
