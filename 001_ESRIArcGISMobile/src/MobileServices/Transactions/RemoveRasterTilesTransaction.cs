/*
 * Deletes a raster layer's cached tiles over an extent, level by level from the minimum to the
 * maximum scale size, on the writing thread, and returns a DataChangedEventArgs for each tile
 * actually deleted.
 */
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices.Transactions
{
	[Obsolete]
	class RemoveRasterTilesTransaction : Transaction
	{
		private Envelope m_extent;
		private double m_minScale;
		private double m_maxScale;

		internal RemoveRasterTilesTransaction(RasterLayer layer, Envelope extent, double minScale, double maxScale)
			: base(layer)
		{
			m_extent = extent;
			m_minScale = minScale;
			m_maxScale = maxScale;
		}

		internal RasterLayer RasterLayer
		{
			get { return Layer as RasterLayer; }
		}

		protected override object ExecuteOnWritingThread()
		{
			if (Layer.NativeHandle == IntPtr.Zero)
				return null;

			int[] start = RasterLayer.ComputeRasterMinSize(m_extent, m_minScale);
			int[] end = RasterLayer.ComputeRasterMaxSize(m_extent, m_maxScale);

			List<DataChangedEventArgs> result = new List<DataChangedEventArgs>();
			while (true)
			{
				using (RasterTileInfo info = new RasterTileInfo(RasterLayer, m_extent, start[0], start[1]))
				{
					if (info.DeleteTile())
						result.Add(new DataChangedEventArgs(info.Extent, info.Level));
				}
				// Stops once the tile at the end size has been handled; if start already reaches
				// end, only one tile is deleted.
				if (start[0] >= end[0] && start[1] >= end[1])
					break;
				// Both sizes double per level; start 4 and end 20 visit 4, 8, 16, then 32 would
				// pass 20, so the size is clamped to 20 for the last tile.
				start[0] <<= 1;
				start[1] <<= 1;

				if (start[0] >= end[0] || start[1] >= end[1])
				{
					start[0] = end[0];
					start[1] = end[1];
				}
			}
			return result;
		}
	}
}
