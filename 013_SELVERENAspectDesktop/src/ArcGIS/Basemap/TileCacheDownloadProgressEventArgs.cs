/*
 * Carries one progress snapshot of a tile cache download to event handlers: its state, tile counts
 * and a percentage, all fixed at construction because the setters are private.
 */
namespace SELVEREN.Aspect.Desktop.ArcGIS.Basemap
{
    using System;

    public class TileCacheDownloadProgressEventArgs : EventArgs
    {
        public TileCacheDownloadProgressEventArgs(TileCacheDownloadState state, int downloadedTiles, int remainingTiles, float percentCompleted)
        {
            this.DownloadedTiles = downloadedTiles;
            this.RemainingTiles = remainingTiles;
            this.PercentCompleted = percentCompleted;
            this.DownloadState = state;
        }

        public TileCacheDownloadState DownloadState { get; private set; }

        public int DownloadedTiles { get; private set; }

        /// <summary>
        /// Stored exactly as passed; the constructor does not derive it from the two tile counts.
        /// </summary>
        public float PercentCompleted { get; private set; }

        public int RemainingTiles { get; private set; }
    }
}
