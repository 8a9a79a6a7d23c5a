/*
 * Internal contract that syncs a cache layer by downloading one extent between a minimum and a
 * maximum scale.
 */
namespace ESRI.ArcGIS.Mobile.MobileServices
{
    internal interface ILayerSyncAgent
    {
        MobileCacheLayer Layer { get; set; }

        bool ForceRefresh { get; set; }

        SyncResults DownloadExtent(ESRI.ArcGIS.Mobile.Geometries.Envelope extent, double minScale, double maxScale);
    }
}
