/*
 * Draws a point marker from a bitmap that is painted once and then copied to each point. The
 * constructor paints either a filled circle or a filled square, with a black centre dot and a
 * black outline, on a size-by-size bitmap. DrawPoint places that bitmap so the map coordinate
 * lands at its centre. Transparency comes from a colour key: the background is cleared to a key
 * colour, and ImageAttributes makes that colour transparent when drawing. After Dispose releases
 * both objects, DrawPoint draws nothing.
 */
using System.Drawing;
using System.Drawing.Imaging;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.Symbology;
using Color = System.Drawing.Color;
using Rectangle = System.Drawing.Rectangle;
using Symbol = ESRI.ArcGIS.Mobile.FeatureCaching.Symbol;

namespace SELVEREN.Aspect.Mobile.ArcGIS
{
    public class SimpleSymbol : Symbol
    {
        private readonly int _offset;
        private readonly int _size;
        private Bitmap _bitmap;
        private ImageAttributes _imageAttributes;

        public SimpleSymbol(Color fill, int size, SimpleSymbolType type, int thickness)
        {
            SetBitmap(fill, size, type, thickness);
            _size = size;
            // Integer half-size used to centre the image; for size 15 it is 7, so the image spans
            // 7 pixels either side of the point's column.
            _offset = size / 2;
        }

        public override void DrawPoint(MapSurface mapSurface, Coordinate coordinate)
        {
            // Both are null after Dispose, so drawing a disposed symbol is a no-op.
            if (_bitmap == null || _imageAttributes == null) return;

            var point = mapSurface.Map.ToClient(coordinate);
            // Shifts the top-left corner up and left by half the size, so the client point sits at
            // the bitmap's centre.
            point.Offset(-_offset, -_offset);
            var pointRectangle = new Rectangle(point.X, point.Y, _size, _size);
            mapSurface.Graphics.DrawImage(_bitmap, pointRectangle, 0, 0, _size, _size, GraphicsUnit.Pixel, _imageAttributes);
        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);

            if (disposing)
            {
                if (_bitmap != null)
                {
                    _bitmap.Dispose();
                    _bitmap = null;
                }

                if (_imageAttributes != null)
                {
                    _imageAttributes.Dispose();
                    _imageAttributes = null;
                }
            }
        }

        private void SetBitmap(Color fill, int size, SimpleSymbolType type, int thickness)
        {
            var bitmap = new Bitmap(size, size);
            // The key colour must differ from the fill, or the whole shape would be made
            // transparent; a Fuchsia fill therefore uses LawnGreen as the key.
            var keyColor = fill == Color.Fuchsia ? Color.LawnGreen : Color.Fuchsia;

            using (var g = Graphics.FromImage(bitmap))
            {
                g.Clear(keyColor);
                var solidBrush = new SolidBrush(fill);
                if (type == SimpleSymbolType.Circle)
                {
                    // The shape is inset by thickness on every side, leaving room for the outline
                    // drawn afterwards.
                    g.FillEllipse(solidBrush, thickness, thickness, size - 2 * thickness, size - 2 * thickness);
                    var dotRadius = (float)thickness;
                    const float maxDotRadius = 0.375f / 2; // as fraction of the symbol's size
                    // Caps the dot radius at 0.1875 of the size; for size 16 and thickness 4, 4/16
                    // = 0.25 exceeds the cap, so the radius becomes 3, the offset (int)(8 - 3) = 5
                    // and the diameter 6.
                    if (dotRadius / size > maxDotRadius) dotRadius = maxDotRadius * size;
                    var offset = (int)(size / 2.0f - dotRadius);
                    var diameter = (int)(dotRadius * 2.0f);
                    using (var dotBrush = new SolidBrush(Color.Black))
                    {
                        g.FillEllipse(dotBrush, offset, offset, diameter, diameter);
                    }
                    using (var pen = new Pen(Color.Black, thickness))
                    {
                        g.DrawEllipse(pen, thickness, thickness, size - 2 * thickness, size - 2 * thickness);
                    }
                }
                else
                {
                    g.FillRectangle(solidBrush, thickness, thickness, size - 2 * thickness, size - 2 * thickness);
                    var dotRadius = (float)thickness;
                    const float maxDotRadius = 0.375f / 2; // as fraction of the symbol's size
                    if (dotRadius / size > maxDotRadius) dotRadius = maxDotRadius * size;
                    float offset = size / 2.0f - dotRadius;
                    float diameter = dotRadius * 2.0f;
                    using (var dotBrush = new SolidBrush(Color.Black))
                    {
                        g.FillRectangle(dotBrush, (int)offset, (int)offset, (int)diameter, (int)diameter);
                    }
                    using (var pen = new Pen(Color.Black, thickness))
                    {
                        // The pen is centred on the path, so insetting by thickness/2 with width
                        // size - thickness keeps the stroke inside the bitmap; for size 16 and
                        // thickness 4 the path runs from 2 to 14 and the stroke covers 0 to 16.
                        g.DrawRectangle(pen, thickness / 2, thickness / 2, size - thickness, size - thickness);
                    }
                }
            }

            _bitmap = bitmap;
            _imageAttributes = new ImageAttributes();
            // Equal low and high key values make exactly that one colour transparent.
            _imageAttributes.SetColorKey(keyColor, keyColor);
        }
    }
}
