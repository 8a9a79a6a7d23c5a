using System;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
	/// <summary>
	/// Provides information about arguments associated with request errors to a TileMapLayer.
	/// </summary>
	public class TileMapLayerErrorEventArgs : EventArgs
	{
		/// <summary>
		/// The TileIndex of the tile that was requested.
		/// </summary>
		public TileIndex TileIndex
		{
            set { ;}
		}

		/// <summary>
		/// The Exception of the request error.
		/// </summary>
		public Exception TileRequestException
		{
            set { ; }
		}

		/// <summary>
		/// The type of the error, that is TimeOut or TileDoesNotExist.
		/// </summary>
		public ExceptionType ExceptionType
		{
            set { ; }
		}

	}
}
