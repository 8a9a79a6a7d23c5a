/*
 * Draws polygon features using GDI objects built once in the constructor. DrawPart fills each
 * polygon with the layer color, or red when it is selected, and strokes its outline. When labels
 * are on, it writes the label at the given position or at the extent center. The layer takes
 * ownership of the label font: Dispose releases it with the brushes and pen, so callers must not
 * dispose or reuse that font afterwards.
 */
using System;
using System.Drawing;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Mobile.ArcGIS
{
    public class PolygonFeatureLayer : FeatureLayer
    {
        SolidBrush _fill;
        SolidBrush _selectedFill;
        Pen _outline;
        Font _labelFont;

        public PolygonFeatureLayer(LayerKey layerKey, ProjectStorage projectStorage, int outlineWidth, Color outlineColor, Color fillColor, Font labelFont)
            : base(layerKey, GeometryType.Polygon, projectStorage)
        {
            // Only the font is checked, because the colors are value types and the width goes
            // straight to the Pen.
            if (labelFont == null)
                throw new ArgumentNullException("labelFont");

            _fill = new SolidBrush(fillColor);
            _selectedFill = new SolidBrush(Color.Red);
            _outline = new Pen(outlineColor, outlineWidth);
            _labelFont = labelFont;
        }

        protected override void DrawPart(MapSurface display, Geometry geometry, bool selected, string label, Coordinate labelPosition)
        {
            // Is drawing cancelled?
            if (display.DrawingCanceled)
                return;

            // Geometry that is not a Polygon is skipped without drawing anything and without an
            // error.
            Polygon polygon = geometry as Polygon;
            if (polygon == null)
                return;

            // Draw the feature
            SolidBrush fill = selected ? _selectedFill : _fill;
            display.DrawPolygon(_outline, fill, polygon);

            // Draw the label
            if (!ShowLabels || string.IsNullOrEmpty(label))
                return;

            // Without a label position the label goes at the center of the bounding extent, which
            // can fall outside a concave or ring-shaped polygon.
            Coordinate c = labelPosition ?? polygon.Extent.Center;
            display.DrawText(label, _labelFont, Color.Black, Color.Empty, c, TextAlignment.MiddleCenter);
        }

        protected override void Dispose(bool disposing)
        {
            // Each field is nulled after disposal, so a second Dispose call skips it, and the base
            // dispose always runs last.
            if (disposing)
            {
                if (_fill != null)
                {
                    _fill.Dispose();
                    _fill = null;
                }
                if (_selectedFill != null)
                {
                    _selectedFill.Dispose();
                    _selectedFill = null;
                }
                if (_outline != null)
                {
                    _outline.Dispose();
                    _outline = null;
                }
                if (_labelFont != null)
                {
                    _labelFont.Dispose();
                    _labelFont = null;
                }
            }

            base.Dispose(disposing);
        }
    }
}
