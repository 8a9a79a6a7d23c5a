/*
 * Names two tile cache download phases: calculating tiles and downloading tiles.
 */
namespace SELVEREN.Aspect.Desktop.ArcGIS.Basemap
{
	public enum TileCacheDownloadState
	{
		CalculatingTiles,
		DownloadingTiles,
	}
}
