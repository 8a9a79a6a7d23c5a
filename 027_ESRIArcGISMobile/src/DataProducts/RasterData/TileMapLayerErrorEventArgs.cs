using System;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
	/// <summary>
	/// Tells a tile layer's listeners that opening the cache or requesting a tile failed.
	/// </summary>
	public class TileMapLayerErrorEventArgs : EventArgs
	{
		public TileMapLayerErrorEventArgs(ExceptionType exceptionType, Exception exception)
		{
			ExceptionType = exceptionType;
			TileRequestException = exception;
		}

		/// <summary>
		/// A failed request for one tile.
		/// </summary>
		public TileMapLayerErrorEventArgs(Exception exception, TileIndex tileIndex)
			: this(ExceptionType.Request, exception)
		{
			TileIndex = tileIndex;
		}

		public TileIndex TileIndex { get; private set; }

		public Exception TileRequestException { get; private set; }

		public ExceptionType ExceptionType { get; private set; }
	}
}
