/*
 * Draws point parts as a bitmap centered on the point, using a red-blended copy for the selected
 * part, and writes each part's label beside the icon or at its stored label position. The
 * constructor precomputes the image and label offsets from the bitmap size. DrawPart applies those
 * offsets to the point's screen position for each part that FeatureLayer.Draw finds on screen.
 */
#region

using System.Drawing;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.Projects;
using System;
using Point = System.Drawing.Point;

#endregion

namespace SELVEREN.Aspect.Mobile.ArcGIS
{
	public class IconFeatureLayer : FeatureLayer
	{
		private short _imageTransparency;
		private Font _labelFont;
		private Point _labelOffset;
		private Bitmap _mapImage;
		private Point _mapImageOffset;
		private Bitmap _selectedMapImage;

		#region Public Methods

		/// <summary>
		/// Requires a bitmap. The layer disposes both the bitmap and the font, so callers must not
		/// keep using them. For a 24×24 image the image offset is (-12,-12), centering it on the
		/// point, and the label offset is (16,0), four pixels right of the icon's edge. The
		/// selected image is made with Blend, red over the whole bitmap at 60.
		/// </summary>
		public IconFeatureLayer(LayerKey layerKey, Bitmap mapImage, Font labelFont, ProjectStorage projectStorage)
			: base(layerKey, GeometryType.Point, projectStorage)
		{
			if(mapImage == null)
			{
				throw new ArgumentNullException("mapImage");
			}

			this._mapImage = mapImage;

			// Calculate the map image offset, to have the image drawn centered over the tap point.
			this._imageTransparency = 0;

			this._mapImageOffset = new Point(
				-(this._mapImage.Width/2),
				-(this._mapImage.Height/2));

			this._labelOffset = new Point(
				(this._mapImage.Width/2)+4,
				0);

			this._labelFont = labelFont;

			this._mapImage = mapImage;

			this._selectedMapImage =
				mapImage.Blend(Color.Red, new Rectangle(0, 0, mapImage.Width, mapImage.Height), 60);
		}

		/// <summary>
		/// Clamped to 0–100: 150 is stored as 100 and -5 as 0.
		/// </summary>
		public short ImageTransparency
		{
			get { return this._imageTransparency; }
			set
			{
				short v = value;
				if(v < 0)
				{
					v = 0;
				}
				if(v > 100)
				{
					v = 100;
				}

				this._imageTransparency = v;
			}
		}

		#endregion

		#region Protected Methods

		protected override void Dispose(bool disposing)
		{
			if(disposing)
			{
				if(this._mapImage != null)
				{
					this._mapImage.Dispose();
					this._mapImage = null;
				}

				if(this._selectedMapImage != null)
				{
					this._selectedMapImage.Dispose();
					this._selectedMapImage = null;
				}

				if(this._labelFont != null)
				{
					this._labelFont.Dispose();
					this._labelFont = null;
				}
			}

			base.Dispose(disposing);
		}

		/// <summary>
		/// Ignores non-point geometry. The label anchor is computed from the uncentered client
		/// point, before the image offset is applied.
		/// </summary>
		protected override void DrawPart(MapSurface mapSurface,
		                                 Geometry geometry, bool selected, string label, Coordinate labelPosition)
		{
			if(mapSurface.DrawingCanceled || !(geometry is ESRI.ArcGIS.Mobile.Geometries.Point))
			{
				return;
			}

			// Get map and client points for tapped point.
			var mapPoint = ((ESRI.ArcGIS.Mobile.Geometries.Point) geometry).Coordinate;
			Point clientPoint = mapSurface.Map.ToClient(mapPoint);
			var tapLabel = new Point(
				clientPoint.X + this._labelOffset.X,
				clientPoint.Y + this._labelOffset.Y);

			clientPoint.Offset(this._mapImageOffset.X, this._mapImageOffset.Y);

			if(selected)
			{
				mapSurface.Graphics.DrawImage(this._selectedMapImage, clientPoint.X, clientPoint.Y);
			}
			else
			{
				mapSurface.Graphics.DrawImage(this._mapImage, clientPoint.X, clientPoint.Y);
			}

			if(ShowLabels && !string.IsNullOrEmpty(label))
			{
				Coordinate mapLabel;
				// A stored position is used only when it differs from the point itself; otherwise
				// the label goes to the right of the icon, converted back to map coordinates.
				if(labelPosition != null && !(labelPosition.EquivalentTo(mapPoint)))
				{
					mapLabel = labelPosition;
				}
				else
				{
					mapLabel = mapSurface.Map.ToMap(tapLabel);
				}

				mapSurface.DrawText(label, this._labelFont, Color.Black, Color.Empty, mapLabel, TextAlignment.BottomLeft);
			}
		}

		#endregion
	}
}
