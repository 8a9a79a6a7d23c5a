/*
 * Draws polyline features for a map layer. DrawPart strokes each polyline part with the normal
 * pen, or a red pen when selected, and writes its label when labels are shown. The layer owns the
 * pens and the label font it is given, and releases them in Dispose.
 */
using System.Drawing;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Mobile.ArcGIS {
	public class LineFeatureLayer : FeatureLayer {
		private Font _labelFont;
		private Pen _pen;
		private Pen _selectedPen;

		public LineFeatureLayer(LayerKey layerKey, int lineThickness, Color lineColor, Font labelFont,
			ProjectStorage projectStorage)
			: base(layerKey, GeometryType.Polyline, projectStorage) {
			_pen = new Pen(lineColor, lineThickness);
			// Selected lines keep the normal thickness but are always red, whatever color the
			// layer uses.
			_selectedPen = new Pen(Color.Red, lineThickness);
			// The layer takes ownership of this font and disposes it in Dispose, so a font shared
			// with other code would be disposed too.
			_labelFont = labelFont;
		}

		protected override void Dispose(bool disposing) {
			if (disposing) {
				if (_pen != null) {
					_pen.Dispose();
					_pen = null;
				}

				if (_selectedPen != null) {
					_selectedPen.Dispose();
					_selectedPen = null;
				}

				if (_labelFont != null) {
					_labelFont.Dispose();
					_labelFont = null;
				}
			}

			base.Dispose(disposing);
		}

		protected override void DrawPart(MapSurface mapSurface, Geometry geometry, bool selected, string label, Coordinate labelPosition) {

			if (mapSurface.DrawingCanceled) {
				return;
			}

			var polyline = geometry as Polyline;
			if (polyline == null) {
				return;
			}

			var pen = selected ? _selectedPen : _pen;
			mapSurface.DrawPolyline(pen, polyline);

			if (ShowLabels && !string.IsNullOrEmpty(label)) {
				// Without a given position, the label goes at the center of the polyline's
				// bounding box, which can fall off the line itself when the line bends.
				var labelCoord = labelPosition ?? polyline.Extent.Center;
				mapSurface.DrawText(label, _labelFont, Color.Black, Color.Empty, labelCoord, TextAlignment.TopCenter);
			}

		}
	}
}
