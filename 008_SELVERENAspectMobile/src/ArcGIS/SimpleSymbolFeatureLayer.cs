/*
 * Draws point features with a simple symbol, switching to a red copy of that symbol when a feature
 * is selected, and can write a text label beside each point. The constructor builds both symbols
 * from one set of fill, size, shape and thickness values and derives the label offset from the
 * size. DrawPart uses these per feature, and Dispose releases them along with the label font.
 */
using System.Drawing;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Aspect.Projects;
using Point = System.Drawing.Point;
using Symbol = ESRI.ArcGIS.Mobile.FeatureCaching.Symbol;

namespace SELVEREN.Aspect.Mobile.ArcGIS
{
    public class SimpleSymbolFeatureLayer : FeatureLayer
    {

        #region Fields

        private Font _labelFont;

        private Point _labelOffset;

        private Symbol _selectedSymbol;

        private Symbol _symbol;

        #endregion

        #region Constructors

        public SimpleSymbolFeatureLayer(LayerKey layerKey, Font labelFont, ProjectStorage projectStorage, Color fill, int size, SimpleSymbolType type, int thickness)
            : base(layerKey, GeometryType.Point, projectStorage)
        {
            _labelFont = labelFont;
            // Offset in client pixels that puts a default label to the right of the symbol: half
            // the size plus 4, using integer division, so size 10 gives (9, 0) and size 7 gives
            // (7, 0).
            _labelOffset = new Point((size / 2) + 4, 0);
            _symbol = new SimpleSymbol(fill, size, type, thickness);
            _selectedSymbol = new SimpleSymbol(Color.Red, size, type, thickness);
        }

        #endregion

        #region Protected Methods

        /// <summary>
        /// Takes ownership of the label font passed to the constructor and disposes it here, so
        /// callers should not dispose or share that font. Fields are nulled so a second call skips
        /// them.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (_labelFont != null)
                {
                    _labelFont.Dispose();
                    _labelFont = null;
                }

                if (_selectedSymbol != null)
                {
                    _selectedSymbol.Dispose();
                    _selectedSymbol = null;
                }

                if (_symbol != null)
                {
                    _symbol.Dispose();
                    _symbol = null;
                }
            }

            base.Dispose(disposing);
        }

        protected override void DrawPart(MapSurface mapSurface, Geometry geometry, bool selected, string label, Coordinate labelPosition)
        {
            if (mapSurface.DrawingCanceled)
                return;

            var point = geometry as ESRI.ArcGIS.Mobile.Geometries.Point;
            if (point == null)
                return;

            if (selected)
                _selectedSymbol.DrawPoint(mapSurface, point.Coordinate);
            else
                _symbol.DrawPoint(mapSurface, point.Coordinate);

            if (ShowLabels && !string.IsNullOrEmpty(label))
            {
                Coordinate labelCoordinate;
                // An explicit label position is used only when it differs from the point.
                // Otherwise the point is converted to client pixels, shifted by the offset and
                // converted back, so the gap stays the same in pixels at any map scale.
                if (labelPosition != null && !labelPosition.EquivalentTo(point.Coordinate))
                {
                    labelCoordinate = labelPosition;
                }
                else
                {
                    Point pt = mapSurface.Map.ToClient(point.Coordinate);
                    var pt1 = new Point(pt.X + _labelOffset.X, pt.Y + _labelOffset.Y);
                    labelCoordinate = mapSurface.Map.ToMap(pt1);
                }

                mapSurface.DrawText(label, _labelFont, Color.Black, Color.Empty, labelCoordinate, TextAlignment.BottomCenter);
            }
        }

        #endregion

    }
}
