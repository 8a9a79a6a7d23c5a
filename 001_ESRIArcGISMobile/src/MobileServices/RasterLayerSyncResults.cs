using System;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
	/// <summary>
	/// Results when synchronizing a raster layer.
	/// </summary>
    [Obsolete]
	public class RasterLayerSyncResults : SyncResults
	{
		/// <summary>
		/// Set by whoever builds the results; this type does no checking of the value.
		/// </summary>
		private Int32 m_numberOfTilesDownloaded;

		/// <summary>
		/// Gets or sets the number of tiles downloaded in a raster layer synchronize.
		/// </summary>
		/// <value>Returns the number of tiles downloaded in a raster layer synchronize.</value>
		public Int32 NumberOfTilesDownloaded
		{
			get { return m_numberOfTilesDownloaded; }
			set { m_numberOfTilesDownloaded = value; }
		}
	}
}
