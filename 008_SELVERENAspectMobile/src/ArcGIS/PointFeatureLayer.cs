/*
 * Draws point features as filled marker symbols with no outline, red when selected. Each label
 * goes either at a supplied position or just right of the marker. The layer owns the two symbols
 * and the label font and disposes them in Dispose.
 */
using System.Drawing;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Mobile.ArcGIS {
	public class PointFeatureLayer : FeatureLayer {
		private readonly System.Drawing.Point _labelOffset;
		private Font _labelFont;
		private SimpleMarkerSymbol _symbol;
		private SimpleMarkerSymbol _selectedSymbol;

		public PointFeatureLayer(LayerKey layerKey, ProjectStorage projectStorage, Color fillColor, int size,
				SimpleMarkerStyle style, Font labelFont)
			: base(layerKey, GeometryType.Point, projectStorage) {
			_labelFont = labelFont;
			// The offset is half the marker size plus 4 pixels, so middle-left aligned text clears
			// the marker edge; a size of 10 gives a 9 pixel offset from the point's center.
			_labelOffset = new System.Drawing.Point(size / 2 + 4, 0);
			_symbol = new SimpleMarkerSymbol(Color.Empty, 0, fillColor, (short)size, style);
			_selectedSymbol = new SimpleMarkerSymbol(Color.Empty, 0, Color.Red, (short)size, style);
		}

		protected override void Dispose(bool disposing) {

			if (disposing) {
				if (_labelFont != null) {
					_labelFont.Dispose();
					_labelFont = null;
				}

				if (_symbol != null) {
					_symbol.Dispose();
					_symbol = null;
				}

				if (_selectedSymbol != null) {
					_selectedSymbol.Dispose();
					_selectedSymbol = null;
				}
			}

			base.Dispose(disposing);
		}

		protected override void DrawPart(MapSurface mapSurface, Geometry geometry, bool selected, string label, Coordinate labelPosition) {
			
			if (mapSurface.DrawingCanceled) {
				return;
			}

			var point = geometry as ESRI.ArcGIS.Mobile.Geometries.Point;
			if (point == null) {
				return;
			}

			if (selected) {
				_selectedSymbol.DrawPoint(mapSurface, point.Coordinate);
			}
			else {
				_symbol.DrawPoint(mapSurface, point.Coordinate);
			}

			if (ShowLabels && !string.IsNullOrEmpty(label)) {
				Coordinate labelCoord;
				// A supplied position equal to the point itself is treated as no position, so the
				// label does not sit on top of the marker.
				if (labelPosition != null && !labelPosition.EquivalentTo(point.Coordinate)) {
					labelCoord = labelPosition;
				}
				else {
					// The offset is added in screen pixels and then converted back to map units,
					// so the gap between marker and label stays the same at every zoom scale.
					var clientPoint = mapSurface.Map.ToClient(point.Coordinate);
					var pixelCoord = new System.Drawing.Point(clientPoint.X + _labelOffset.X, clientPoint.Y + _labelOffset.Y);
					labelCoord = mapSurface.Map.ToMap(pixelCoord);
				}
				mapSurface.DrawText(label, _labelFont, Color.Black, Color.Empty, labelCoord, TextAlignment.MiddleLeft);
			}

		}

	}

}
