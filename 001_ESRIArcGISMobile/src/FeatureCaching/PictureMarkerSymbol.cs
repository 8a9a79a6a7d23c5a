/*
 * Draws a bitmap as a map marker at point and multipoint geometries. The bitmap is supplied by the
 * caller or read from a native paint operation handle, whose anchor point becomes OffsetX and
 * OffsetY. Draw and DrawMultipoint pass each coordinate to DrawPoint, which uses those offsets to
 * place the image. Once disposed, the bitmap is gone and nothing further is drawn.
 */
namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
	using ESRI.ArcGIS.Mobile.CoreApi;
	using ESRI.ArcGIS.Mobile.Geometries;
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	public class PictureMarkerSymbol : Symbol
	{
		public PictureMarkerSymbol(Bitmap bitmap)
		{
			if (bitmap == null)
			{
				throw new ArgumentNullException();
			}
			this.Bitmap = bitmap;
		}

		/// <summary>
		/// The offsets are stored relative to the bitmap's centre. For a 20×16 bitmap with anchor
		/// (4, 8): OffsetX = 4 - 10 = -6 and OffsetY = 8 - 8 = 0.
		/// </summary>
		internal PictureMarkerSymbol(IntPtr paintOpHandle)
		{
			this.Bitmap = ESRI.ArcGIS.Mobile.CoreApi.NativeMethods.ImageMarkerPaintOpSchema_GetImageData(paintOpHandle);
			System.Drawing.Point point = NativeMethods.ImageMarkerPaintOpSchema_GetAnchorPoint(paintOpHandle);
			this.OffsetX = point.X - (this.Bitmap.Width >> 1);
			this.OffsetY = point.Y - (this.Bitmap.Height >> 1);
		}

		/// <summary>
		/// Only an explicit dispose releases the bitmap. The finally block still disposes the base
		/// class on every path, including the early return.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			try
			{
				if (!disposing)
				{
					return;
				}
				if (this.Bitmap != null)
				{
					this.Bitmap.Dispose();
				}
				this.Bitmap = null;
			}
			finally
			{
				base.Dispose(disposing);
			}
		}

		public override void Draw(MapSurface mapSurface, ESRI.ArcGIS.Mobile.Geometries.IGeometry geometry)
		{
			if (geometry == null)
			{
				return;
			}
			// Any geometry type other than point or multipoint falls through the switch and draws
			// nothing.
			switch (geometry.GeometryType)
			{
				case ESRI.ArcGIS.Mobile.Geometries.GeometryType.Null:
					return;
				case ESRI.ArcGIS.Mobile.Geometries.GeometryType.Point:
					{
						ESRI.ArcGIS.Mobile.Geometries.Point point = geometry as ESRI.ArcGIS.Mobile.Geometries.Point;
						this.DrawPoint(mapSurface, point.Coordinate);
						return;
					}

				case ESRI.ArcGIS.Mobile.Geometries.GeometryType.Multipoint:
					{
						ESRI.ArcGIS.Mobile.Geometries.Multipoint multipoint = geometry as ESRI.ArcGIS.Mobile.Geometries.Multipoint;
						this.DrawMultipoint(mapSurface, multipoint.Coordinates);
						return;
					}
			}
		}

		public override void DrawMultipoint(MapSurface mapSurface, ICollection<Coordinate> coordinates)
		{
			// mapSurface is checked before coordinates, so a null surface throws even when there
			// is nothing to draw.
			if (mapSurface == null)
			{
				throw new ArgumentNullException("mapSurface");
			}
			if ((coordinates == null) || (coordinates.Count == 0))
			{
				return;
			}
			if (this.Bitmap == null)
			{
				return;
			}
			foreach (Coordinate coordinate in coordinates)
			{
				this.DrawPoint(mapSurface, coordinate);
			}
		}

		public override void DrawPoint(MapSurface mapSurface, Coordinate coordinate)
		{
			if (mapSurface == null)
			{
				throw new ArgumentNullException("mapSurface");
			}
			if ((coordinate == null) || coordinate.IsEmpty)
			{
				return;
			}
			if (this.Bitmap == null)
			{
				return;
			}
			// With offsets from the handle constructor, the left edge works out to the client X
			// minus the anchor X. For OffsetX = -6 on a 20-pixel-wide bitmap, left = X - 10 + 6 =
			// X - 4.
			System.Drawing.Point point = mapSurface.Map.ToClient(coordinate);
			// The image's centre, shifted by OffsetX and OffsetY, is placed at the client point.
			mapSurface.Graphics.DrawImage(this.Bitmap, point.X - (this.Bitmap.Width >> 1) - this.OffsetX, point.Y - (this.Bitmap.Height >> 1) - this.OffsetY);
		}

		public Bitmap Bitmap { get; private set; }

		/// <summary>
		/// The larger bitmap side in pixels, for example 32 for a 32×24 image; the offsets are not
		/// added.
		/// </summary>
		public override int FringeSize
		{
			get
			{
				return Math.Max(this.Bitmap.Width, this.Bitmap.Height);
			}
		}

		public int OffsetX { get; set; }

		public int OffsetY { get; set; }
	}
}
