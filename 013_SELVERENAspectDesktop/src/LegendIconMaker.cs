/*
 * Builds System.Drawing bitmaps for legend icons and turns WPF elements into bitmaps. Point
 * symbols come from a user image, an icon-pack entry, or a drawn circle or square. Polygon and
 * polyline symbols are drawn as a bordered square or a horizontal line. The layer overloads find a
 * layer's symbol settings and choose among these paths by the geometry of its first visible
 * graphic. Scale bar and map snapshots render the element through RenderTargetBitmap and re-decode
 * the result from an in-memory JPEG or PNG stream.
 */
using System;
using System.Linq;
using System.IO;
using System.Windows.Interop;
using System.Windows.Media;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Symbology;

using SELVEREN.Common.Logging;

using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.Desktop.ArcGIS;

using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows;
using System.Windows.Media.Imaging;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Toolkit;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Projects;
using Ninject;
using BitmapImage = System.Windows.Media.Imaging.BitmapImage;
using Brushes = System.Drawing.Brushes;
using Color = System.Drawing.Color;
using Image = System.Drawing.Image;
using Pen = System.Drawing.Pen;

namespace SELVEREN.Aspect.Desktop
{
    public static class LegendIconMaker
    {
        /// <summary>
        /// Point geometry goes to the point-symbol overload. Polylines use the border colour.
        /// Polygons and other types use the fill, or the border colour when the fill is null or
        /// empty.
        /// </summary>
        public static Bitmap GetBitmapIcon(SymbolSettings symbolSettings, IconSize iconSize, GeometryType geometryType)
        {
            if (geometryType == GeometryType.Point)
                return GetBitmapIcon(symbolSettings, iconSize);

            var size = ConvertIconSizeToInt(iconSize);
            var bitmap = new Bitmap(size, size);

            var colorHex = (geometryType == GeometryType.Polyline) ? symbolSettings.BorderColor : string.IsNullOrEmpty(symbolSettings.Fill) ? symbolSettings.BorderColor : symbolSettings.Fill;
            // ColorTranslator.FromHtml reads hex only with a leading '#', so one is added when the
            // stored value has none.
            if (!colorHex.Contains("#"))
                colorHex = "#" + colorHex;

            var color = ColorTranslator.FromHtml(colorHex);

            using (var g = Graphics.FromImage(bitmap))
            {
                if (geometryType == GeometryType.Polyline)
                {
                    g.Clear(System.Drawing.Color.Transparent);
                    using (var pen = new Pen(color, symbolSettings.BorderThickness))
                    {
                        // The line spans the full width at mid-height, e.g. from (0,16) to (32,16)
                        // for a 32-pixel icon.
                        g.DrawLine(pen, new System.Drawing.Point(0, size / 2), new System.Drawing.Point(size, size / 2));
                    }
                }
                else
                {
                    // Clearing with the fill paints the whole bitmap, so the polygon icon is a
                    // solid square before its border is drawn.
                    g.Clear(color);
                    var border = symbolSettings.BorderColor;
                    if (!border.Contains("#"))
                        border = "#" + border;

                    using (var borderPen = new Pen(ColorTranslator.FromHtml(border), symbolSettings.BorderThickness))
                    {
                        // The pen keeps the full BorderThickness, but this derived value only sets
                        // the rectangle's inset.
                        var borderThickness = (symbolSettings.BorderThickness/2);
                        // A half of zero or above 4 becomes 1, and any other half is rounded up to
                        // even. For BorderThickness 6 the half is 3, giving 4, so a 32-pixel icon
                        // draws its rectangle at (2,2) with size 28×28.
                        borderThickness = borderThickness == 0 || borderThickness > 4 ? 1 : borderThickness + borderThickness%2;
                        g.DrawRectangle(borderPen, borderThickness/2, borderThickness/2, size - borderThickness, size - borderThickness);
                    }
                }
            }
            return bitmap;
        }

        public static Bitmap GetBitmapIcon(this SymbolSettings symbolSettings)
        {
            return GetBitmapIcon(symbolSettings, symbolSettings.SymbolSize);
        }

        public static Bitmap GetBitmapIcon(this SymbolSettings symbolSettings, GeometryType geometryType)
        {
            return GetBitmapIcon(symbolSettings, symbolSettings.SymbolSize, geometryType);
        }

        /// <summary>
        /// A Custom type with an image is resized. An Icon type is read from the icon pack by
        /// IconIndex. Any other type, or a lookup that yields null, falls through to drawing a
        /// simple shape in the fill colour.
        /// </summary>
        public static Bitmap GetBitmapIcon(SymbolSettings symbolSettings, IconSize iconSize)
        {
            Bitmap returnBitmap = null;

            if (symbolSettings.SymbolType == SymbolType.Custom && symbolSettings.UserDefinedImage != null)
            {
                returnBitmap = GetResizedCustomImage(symbolSettings.UserDefinedImage.Image, iconSize);
            }
            else if (symbolSettings.SymbolType == SymbolType.Icon)
            {
                // The icon pack reader is resolved from the application's Ninject kernel on every
                // call.
                returnBitmap = App.Kernel.Get<IconPackReader>().GetIcon(IconType.Icon, iconSize, symbolSettings.IconIndex);
            }
            if (returnBitmap == null)
            {
                var size = ConvertIconSizeToInt(iconSize);
                returnBitmap = new Bitmap(size, size);

                var colorHex = (symbolSettings.Fill);
                if (!colorHex.Contains("#"))
                    colorHex = "#" + colorHex;

                var color = ColorTranslator.FromHtml(colorHex);
                // Circle draws a circle, and Square or any other SimpleSymbolType value draws a
                // square.
                switch (symbolSettings.SimpleSymbolType)
                {
                    case SimpleSymbolType.Circle:
                        using (var g = Graphics.FromImage(returnBitmap))
                        {
                            var brush = new SolidBrush(color);
                            g.SmoothingMode = SmoothingMode.HighQuality;
                            if (symbolSettings.BorderThickness > 0)
                            {
                                // With a border, the fill ellipse is inset by the full thickness
                                // on every side. For thickness 2 and size 32 it covers (2,2) to
                                // (30,30).
                                g.FillEllipse(brush, symbolSettings.BorderThickness, symbolSettings.BorderThickness, size - (2 * symbolSettings.BorderThickness), size - (2 * symbolSettings.BorderThickness));
                                float solidThickessRadius = symbolSettings.BorderThickness;
                                // The centre dot's radius equals the border thickness, capped at a
                                // sixth of the icon size. For size 32 and thickness 8, 8/32 = 0.25
                                // exceeds 1/6, so the radius becomes 5.33.
                                if (solidThickessRadius/size > (1f/6f))
                                    solidThickessRadius = size*(1f/6f);
                                // Despite its name, this is the dot's top-left offset, which
                                // centres it. With size 32 and radius 2 the offset is 14 and the
                                // diameter is 4, so the dot spans 14 to 18.
                                var smallRadius = (size/2f) - solidThickessRadius;
                                var smallDiameter = solidThickessRadius*2f;
                                g.FillEllipse(Brushes.Black, smallRadius, smallRadius, smallDiameter, smallDiameter);
                                // The black outline follows the same inset ellipse as the fill,
                                // and its stroke is BorderThickness wide.
                                g.DrawEllipse(new Pen(Brushes.Black, symbolSettings.BorderThickness), symbolSettings.BorderThickness, symbolSettings.BorderThickness, size - (2 * symbolSettings.BorderThickness), size - (2 * symbolSettings.BorderThickness));
                            }
                            else
                                g.FillEllipse(brush, 1, 1, size - 1, size - 1);

                        }
                        break;
                    case SimpleSymbolType.Square:
                    default:
                        using (var g = Graphics.FromImage(returnBitmap))
                        {
                            g.Clear(color);


                            if (symbolSettings.BorderThickness > 0)
                            {
                                // The black border is inset by half its thickness so the pen
                                // stroke, which is centred on the path, stays within the bitmap.
                                g.DrawRectangle(new Pen(Brushes.Black, symbolSettings.BorderThickness), symbolSettings.BorderThickness/2, symbolSettings.BorderThickness/2, size - symbolSettings.BorderThickness, size - symbolSettings.BorderThickness);
                                float solidThickessRadius = symbolSettings.BorderThickness;
                                // The square's centre block is capped at 3/16 of the size rather
                                // than 1/6. For size 32 the radius cap is 6, so the block is at
                                // most 12 pixels wide.
                                if (solidThickessRadius/size > (3f/16f))
                                    solidThickessRadius = size*(3f/16f);
                                var smallRadius = (size/2f) - solidThickessRadius;
                                var smallDiameter = solidThickessRadius*2f;
                                g.FillRectangle(Brushes.Black, smallRadius, smallRadius, smallDiameter, smallDiameter);
                            }

                        }
                        break;
                }
            }
            return returnBitmap;
        }

        public static Bitmap GetResizedCustomImage(System.Drawing.Image image, IconSize iconSize)
        {
            // The ratio is width over height, so it is above 1 for landscape images and below 1
            // for portrait ones.
            var ratio = ((double)image.Width) / ((double)image.Height);
            int width = ExtensionMethod.ParseIconSize(iconSize);
            int height = ExtensionMethod.ParseIconSize(iconSize);

            // For a 200×100 image at 16 pixels this gives 16×8, so the shorter side shrinks by the
            // ratio and the image keeps its shape within the icon size.
            if (image.Width > image.Height)
            {
                // The (int) cast truncates: a 300×200 image at 16 gives 16 / 1.5 = 10.67, so the
                // height is 10. A square image keeps the full size on both sides.
                height = (int)(height / ratio);
            }
            else if (image.Width < image.Height)
                width = (int)(width * ratio);

            // GetThumbnailImage requires an abort callback, and this one always returns true.
            image = image.GetThumbnailImage(width, height, ThumbnailCallback, IntPtr.Zero);
            return (Bitmap)image;
        }

        private static bool ThumbnailCallback()
        {
            return true;
        }

        /// <summary>
        /// Scales the element by scale, paints it over white, and encodes it as JPEG at the given
        /// quality. The JPEG is then decoded into a System.Drawing bitmap. An
        /// ArgumentOutOfRangeException is logged as a warning and yields null.
        /// </summary>
        public static Bitmap GetBitmapScreenShot(this UIElement source, double scale, int quality)
        {
            try
            {
                int actualHeight = (int)Math.Ceiling(source.RenderSize.Height);
                // Ten extra units are added to the width before rounding up, so the captured area
                // is wider than the element.
                int actualWidth = (int)Math.Ceiling(source.RenderSize.Width + 10);



                var renderHeight = (int)Math.Ceiling(actualHeight * scale);
                // A height below 1 after scaling, e.g. for an element not yet laid out, falls back
                // to 10. A width below 1 falls back to 100, which happens only when scale is zero
                // or near it.
                if (renderHeight < 1)
                    renderHeight = 10;

                var renderWidth = (int)Math.Ceiling(actualWidth * scale);
                if (renderWidth < 1)
                    renderWidth = 100;

                // TransformToDevice M11 and M22 are the device-pixel factors, e.g. 1.25 at 120
                // DPI, and they set the bitmap's DPI as 96 times the factor. A missing source or a
                // zero factor leaves 96. The pixel size stays renderWidth × renderHeight either
                // way.
                var presentationSource = PresentationSource.FromVisual(source);
                var dpiX = 1.0;
                var dpiY = 1.0;
                if ((presentationSource != null) && presentationSource.CompositionTarget != null)
                {
                    dpiX = presentationSource.CompositionTarget.TransformToDevice.M11;
                    dpiY = presentationSource.CompositionTarget.TransformToDevice.M22;
                }

                if (Math.Abs(dpiX - (0.0)) < Double.Epsilon)
                    dpiX = 1.0;

                if (Math.Abs(dpiY - (0.0)) < Double.Epsilon)
                    dpiY = 1.0;

                var renderTargetBitmap = new RenderTargetBitmap(renderWidth, renderHeight, 96 * dpiX, 96 * dpiY, PixelFormats.Pbgra32);
                var sourceBrush = new VisualBrush(source);
                var drawingVisual = new DrawingVisual();
                using (DrawingContext drawingContext = drawingVisual.RenderOpen())
                {
                    // The scale transform stretches the actualWidth × actualHeight rectangle to
                    // the render size. White is drawn first so transparent parts of the element
                    // come out white under the VisualBrush.
                    drawingContext.PushTransform(new ScaleTransform(scale, scale));
                    drawingContext.DrawRectangle(System.Windows.Media.Brushes.White, null, new Rect(0, 0, actualWidth, actualHeight));
                    drawingContext.DrawRectangle(sourceBrush, null, new Rect(0, 0, actualWidth, actualHeight));
                }

                renderTargetBitmap.Render(drawingVisual);

                var jpgEncoder = new JpegBitmapEncoder();
                // JpegBitmapEncoder accepts quality levels from 1 to 100.
                jpgEncoder.QualityLevel = quality;
                jpgEncoder.Frames.Add(BitmapFrame.Create(renderTargetBitmap));

                var tmpBitmap = new System.Drawing.Bitmap(renderWidth, renderHeight);
                using (var ms = new MemoryStream())
                {
                    jpgEncoder.Save(ms);
                    ms.Position = 0;
                    // The target is prefilled white, and the decoded JPEG is drawn at the origin
                    // at its own size.
                    Graphics tmpGraphics = Graphics.FromImage(tmpBitmap);
                    tmpGraphics.FillRectangle(System.Drawing.Brushes.White, 0, 0, renderWidth, renderHeight);
                    tmpGraphics.DrawImage(System.Drawing.Image.FromStream(ms), 0, 0);
                }
                return tmpBitmap;
            }
            catch (ArgumentOutOfRangeException ex)
            {
                ErrorLogger.Warn(ex.Message, ex);
                return null;
            }
        }

        /// <summary>
        /// Decodes encoded image bytes into a WPF BitmapImage. StreamSource has to be set between
        /// BeginInit and EndInit for the image to load from it.
        /// </summary>
        public static BitmapImage ImageFromBuffer(this byte[] bytes)
        {
            MemoryStream stream = new MemoryStream(bytes);
            BitmapImage image = new BitmapImage();
            image.BeginInit();
            image.StreamSource = stream;
            image.EndInit();
            return image;
        }

        public static Bitmap GetScaleBarSnapshot(ScaleLine scaleBar)
        {
            if (scaleBar == null)
                return null;

            // The scale bar's effect is removed only for the capture and then restored, so the
            // snapshot shows the bar without it.
            var tempEffect = scaleBar.Effect;
            scaleBar.Effect = null;
            System.Windows.Application.Current.Dispatcher.Invoke(new Action(scaleBar.InvalidateVisual));
            // The bar is captured at scale 1.0 with JPEG quality 96.
            Bitmap result = scaleBar.GetBitmapScreenShot(1.0, 96);
            scaleBar.Effect = tempEffect;

            return result;
        }

        /// <summary>
        /// If the map isn't visible, the snapshot might not work.
        /// </summary>
        internal static Bitmap GetMapSnapShot(Map map)
        {
            if (map == null)
                return null;

            // A map not attached to a presentation source yields null instead of a snapshot.
            var source = (HwndSource)PresentationSource.FromVisual(map);
            if (source == null)
                return null;

            RenderTargetBitmap rtb;
            using (var graphics = Graphics.FromHwnd(source.Handle))
            {
                // The window's DPI sets the pixel size, so a map 800 units wide at 120 DPI gives
                // 800 × 120 / 96 = 1000 pixels.
                rtb = new RenderTargetBitmap((int)(map.ActualWidth * graphics.DpiX / 96.0), (int)(map.ActualHeight * graphics.DpiY / 96.0), graphics.DpiX, graphics.DpiY, PixelFormats.Pbgra32);    
            }
                
            rtb.Render(map);

            // PNG is lossless and keeps the alpha channel of the Pbgra32 render.
            PngBitmapEncoder encoder = new PngBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(rtb));

            using (var stream = new MemoryStream())
            {
                encoder.Save(stream);
                stream.Position = 0;

                // Bitmap built from a stream needs the stream to stay open for the bitmap's
                // lifetime, so its pixels are copied to a bitmap of their own before return.
                using (var streamBitmap = new Bitmap(stream))
                {
                    var bitmap = new Bitmap(streamBitmap);
                    return bitmap;
                }
            }
        }


        /// <summary>
        /// Converts IconSize into int, on the library's scale (see ExtensionMethod.ParseIconSize).
        /// </summary>
        public static int ConvertIconSizeToInt(this IconSize iconSize)
        {
            return iconSize.ParseIconSize();
        }

        public static Bitmap GetIconForLayer(AttachedGeometryLayer layer)
        {
            // Only the first visible graphic is examined. Its settings and geometry are used when
            // it is an AttachedGeometryGraphic with settings, and otherwise the lookup by layer
            // key decides.
            if (layer.VisibleGraphics != null && layer.VisibleGraphics.Count > 0)
            {
                var visibles = new System.Collections.Generic.List<Graphic>(layer.VisibleGraphics.Values);
                var firstGraphic = visibles[0] as AttachedGeometryGraphic;
                if (firstGraphic != null)
                {
                    var settings = firstGraphic.GetSymbolSettings();
                    if (settings != null)
                    {
                        return LegendIconMaker.GetBitmapIcon(settings, IconSize.Normal, firstGraphic.GeometryType);
                    }
                }
            }
            return LegendIconMaker.GetIconForLayer(layer, layer.LayerKey);
        }

        public static Bitmap GetIconForLayer(SpatialFeatureLayer layer)
        {
            return GetIconForLayer(layer, layer.LayerKey);
        }

        public static Bitmap GetIconForLayer(FilterableLayer partGraphicsLayer, LayerKey layerKey)
        {
            // Project settings take priority. When there are none, the catalog settings are always
            // drawn as a polyline, whatever the graphics hold.
            SymbolSettings settings = LayerFactory.GetSymbolSettingsForProject(layerKey);
            if (settings == null)
            {
                settings = LayerFactory.GetSymbolSettingsForCatalog(layerKey);
                return LegendIconMaker.GetBitmapIcon(settings, IconSize.Normal, GeometryType.Polyline);
            }
            // Only the first visible graphic's geometry is checked. Polygons and polylines take
            // the shape path, and points, other types or an empty layer take the point-symbol
            // path.
            var graphics = new System.Collections.Generic.List<Graphic>(partGraphicsLayer.VisibleGraphics.Values);
            if (graphics.Count > 0 && graphics[0] is SpatialFeatureGraphic)
            {
                var spatialFeatureGraphic = (SpatialFeatureGraphic)graphics[0];
                GeometryType geometryType = spatialFeatureGraphic.SpatialFeature.FeatureType.GeometryType;
                if (geometryType == GeometryType.Polygon || geometryType == GeometryType.Polyline)
                {
                    return LegendIconMaker.GetBitmapIcon(settings, IconSize.Normal, geometryType);
                }
            }

            return LegendIconMaker.GetBitmapIcon(settings, IconSize.Normal);
        }
    }
}
