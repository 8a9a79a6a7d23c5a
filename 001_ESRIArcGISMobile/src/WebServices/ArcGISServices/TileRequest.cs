/*
 * Pairs a tile index with its request URL; equality compares only tile indices, so requests for
 * one tile with different URLs count as equal.
 */
namespace ESRI.ArcGIS.Mobile.WebServices.ArcGISServices
{
	using System;
	using ESRI.ArcGIS.Mobile.DataProducts.RasterData;

	internal class TileRequest : IEquatable<TileRequest>
	{
		public TileRequest(TileIndex tileIndex, string requestUrl)
		{
			TileIndex = tileIndex;
			RequestUrl = requestUrl;
		}

		public TileIndex TileIndex { get; private set; }
		public string RequestUrl { get; private set; }

		#region IEquatable<TileRequest> Members

		public bool Equals(TileRequest other)
		{
			return TileIndex.Equals(other.TileIndex);
		}

		#endregion
	}
}
