// Stand-in for ESRIMobileCore.dll (the native map renderer and cache engine of ESRI.ArcGIS.Mobile):
// the native map behind both map controls. Its state (size, extent, scale, rotation) and the
// conversions between screen and map are computed here for real; its image is a System.Drawing
// bitmap that layers draw on through the callbacks the map controls hand over. A layer the
// native renderer drew itself (a cache layer with its symbols, a street map) is not drawn.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using System.Threading;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Native;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// A layer of the native map: it draws itself on the map's image, or (when the renderer was
    /// the native one's) not at all.
    /// </summary>
    internal class CoreMapLayer
    {
        internal bool Visible = true;
        internal short Transparency;
        internal double MinScale;
        internal double MaxScale;
        internal bool PartialRedraw = true;
        internal string DisplayExpression = string.Empty;

        /// <summary>
        /// The 10.x form: the layer draws on the map's offscreen image itself.
        /// </summary>
        internal NativeMethods.DrawCallback Draw;

        /// <summary>
        /// The older form: the layer draws on a canvas over the map's image.
        /// </summary>
        internal NativeMethods.ExternalMapLayerDrawHandler DrawOnCanvas;

        /// <summary>
        /// A layer that covers the map with one color.
        /// </summary>
        internal Color? Color;

        /// <summary>
        /// The cache layer this map layer shows, for the layers made from a cache.
        /// </summary>
        internal CoreLayer Source;

        internal List<CoreMapLayer> Children;

        internal bool InScaleRange(double scale)
        {
            // Zero stands for no limit; the minimum scale is the largest denominator shown.
            return (MinScale <= 0 || scale <= MinScale) && (MaxScale <= 0 || scale >= MaxScale);
        }
    }

    internal sealed class CoreMap
    {
        private readonly NativeMethods.MapRenderProgressCallback _progress;
        private readonly NativeMethods.MapRenderingGraphicLayersCallback _graphics;
        private readonly NativeMethods.MapRenderProgressHandler _olderProgress;
        private readonly SynchronizationContext _context;

        internal readonly List<CoreMapLayer> Layers = new List<CoreMapLayer>();
        internal readonly List<CoreMapLayer> GraphicLayers = new List<CoreMapLayer>();

        private Size _size;
        private double _centerX;
        private double _centerY;
        /// <summary>Map units per pixel; 0 until an extent is set.</summary>
        private double _resolution;
        private double _rotation;
        private double _inchUnitFactor = 1;
        private Envelope _fullExtent = new Envelope();
        /// <summary>An extent set while the map had no size, applied once it has one.</summary>
        private Envelope _pendingExtent;

        internal Color BackgroundColor = System.Drawing.Color.White;
        internal bool DrawingEnabled = true;
        internal bool RefreshEnabled = true;
        internal bool Antialiased = true;
        internal bool PanMode;

        private Bitmap _image;
        private Bitmap _layersImage;
        private bool _dirty = true;
        private bool _rendering;
        private bool _posted;
        private bool _repaint;
        private readonly IntPtr _canceled = Marshal.AllocHGlobal(sizeof(int));

        internal CoreMap(NativeMethods.MapRenderProgressCallback progress, NativeMethods.MapRenderingGraphicLayersCallback graphics)
        {
            _progress = progress;
            _graphics = graphics;
            _context = SynchronizationContext.Current;
            Marshal.WriteInt32(_canceled, 0);
        }

        internal CoreMap(NativeMethods.MapRenderProgressHandler progress)
            : this(null, null)
        {
            _olderProgress = progress;
        }

        ~CoreMap()
        {
            Marshal.FreeHGlobal(_canceled);
        }

        #region State

        internal Size Size
        {
            get { return _size; }
        }

        internal Rectangle Rectangle
        {
            get { return new Rectangle(Point.Empty, _size); }
        }

        internal double InchUnitFactor
        {
            get { return _inchUnitFactor; }
            set
            {
                _inchUnitFactor = value > 0 ? value : 1;
            }
        }

        internal double Rotation
        {
            get { return _rotation; }
            set
            {
                _rotation = value % 360;
                Invalidate();
            }
        }

        internal Envelope FullExtent
        {
            get { return new Envelope(_fullExtent); }
            set { _fullExtent = value == null ? new Envelope() : new Envelope(value); }
        }

        private bool HasView
        {
            get { return _size.Width > 0 && _size.Height > 0 && _resolution > 0; }
        }

        /// <summary>
        /// The ratio of the map, from the size of a pixel on the screen.
        /// </summary>
        internal double Scale
        {
            get { return _resolution * _inchUnitFactor * NativeMethods.GetDPI(); }
            set
            {
                if (value <= 0 || double.IsNaN(value) || double.IsInfinity(value))
                {
                    return;
                }
                _resolution = value / (_inchUnitFactor * NativeMethods.GetDPI());
                Invalidate();
            }
        }

        /// <summary>
        /// The size changes; the center and the scale stay, so the extent grows or shrinks with the
        /// window. Returns whether the extent changed.
        /// </summary>
        internal bool SetSize(Size size)
        {
            if (size.Width < 0 || size.Height < 0 || size == _size)
            {
                return false;
            }
            _size = size;
            if (_pendingExtent != null && _size.Width > 0 && _size.Height > 0)
            {
                Envelope pending = _pendingExtent;
                _pendingExtent = null;
                SetExtent(pending);
            }
            Invalidate();
            return _resolution > 0;
        }

        /// <summary>
        /// The envelope is fitted into the window: its center becomes the map's center and the
        /// scale is that which shows all of it. Returns whether the extent changed.
        /// </summary>
        internal bool SetExtent(Envelope extent)
        {
            if (extent == null || extent.IsEmpty || extent.Width <= 0 || extent.Height <= 0)
            {
                return false;
            }
            if (_size.Width <= 0 || _size.Height <= 0)
            {
                _pendingExtent = new Envelope(extent);
                _centerX = (extent.XMin + extent.XMax) / 2;
                _centerY = (extent.YMin + extent.YMax) / 2;
                return true;
            }
            double resolution = Math.Max(extent.Width / _size.Width, extent.Height / _size.Height);
            double centerX = (extent.XMin + extent.XMax) / 2;
            double centerY = (extent.YMin + extent.YMax) / 2;
            if (resolution == _resolution && centerX == _centerX && centerY == _centerY)
            {
                return false;
            }
            _resolution = resolution;
            _centerX = centerX;
            _centerY = centerY;
            Invalidate();
            return true;
        }

        /// <summary>
        /// The extent shown, not rotated: the window's size in map units around the center.
        /// </summary>
        internal Envelope Extent
        {
            get
            {
                if (!HasView)
                {
                    return _pendingExtent != null ? new Envelope(_pendingExtent) : new Envelope();
                }
                double halfWidth = _size.Width * _resolution / 2;
                double halfHeight = _size.Height * _resolution / 2;
                return new Envelope(_centerX - halfWidth, _centerY - halfHeight, _centerX + halfWidth, _centerY + halfHeight);
            }
        }

        /// <summary>
        /// The envelope of the map area the rotated window covers.
        /// </summary>
        internal Envelope RotatedExtent
        {
            get
            {
                if (!HasView)
                {
                    return Extent;
                }
                Envelope envelope = new Envelope();
                foreach (Point corner in new[] { Point.Empty, new Point(_size.Width, 0), new Point(0, _size.Height), new Point(_size.Width, _size.Height) })
                {
                    Coordinate coordinate = ToMap(corner.X, corner.Y, true);
                    envelope.Union(new Envelope(coordinate.X, coordinate.Y, coordinate.X, coordinate.Y));
                }
                return envelope;
            }
        }

        /// <summary>
        /// Moves the map with the mouse: the map point under (x, y) moves to (x + dx, y + dy).
        /// </summary>
        internal bool Pan(int dx, int dy)
        {
            if (!HasView || (dx == 0 && dy == 0))
            {
                return false;
            }
            Coordinate from = ToMap(0, 0, true);
            Coordinate to = ToMap(dx, dy, true);
            _centerX -= to.X - from.X;
            _centerY -= to.Y - from.Y;
            Invalidate();
            return true;
        }

        internal void Reset()
        {
            _resolution = 0;
            _rotation = 0;
            _pendingExtent = null;
            _fullExtent = new Envelope();
            Invalidate();
        }

        #endregion

        #region Conversions

        internal Coordinate ToMap(int x, int y, bool useRotation)
        {
            double dx = (x - _size.Width / 2.0) * _resolution;
            double dy = (_size.Height / 2.0 - y) * _resolution;
            if (useRotation && _rotation != 0)
            {
                // The map is turned clockwise on the screen, so a screen offset turns back
                // counterclockwise.
                double angle = _rotation * Math.PI / 180;
                double cos = Math.Cos(angle);
                double sin = Math.Sin(angle);
                double rx = dx * cos - dy * sin;
                double ry = dx * sin + dy * cos;
                dx = rx;
                dy = ry;
            }
            return new Coordinate(_centerX + dx, _centerY + dy);
        }

        internal Point ToScreen(double x, double y, bool useRotation)
        {
            if (_resolution <= 0)
            {
                return Point.Empty;
            }
            double dx = x - _centerX;
            double dy = y - _centerY;
            if (useRotation && _rotation != 0)
            {
                double angle = _rotation * Math.PI / 180;
                double cos = Math.Cos(angle);
                double sin = Math.Sin(angle);
                double rx = dx * cos + dy * sin;
                double ry = -dx * sin + dy * cos;
                dx = rx;
                dy = ry;
            }
            return new Point((int)Math.Round(_size.Width / 2.0 + dx / _resolution), (int)Math.Round(_size.Height / 2.0 - dy / _resolution));
        }

        internal Rectangle ToScreen(Envelope extent, bool useRotation)
        {
            if (extent == null || extent.IsEmpty || _resolution <= 0)
            {
                return Rectangle.Empty;
            }
            int left = int.MaxValue, top = int.MaxValue, right = int.MinValue, bottom = int.MinValue;
            foreach (Coordinate corner in new[] { new Coordinate(extent.XMin, extent.YMin), new Coordinate(extent.XMax, extent.YMin), new Coordinate(extent.XMin, extent.YMax), new Coordinate(extent.XMax, extent.YMax) })
            {
                Point point = ToScreen(corner.X, corner.Y, useRotation);
                left = Math.Min(left, point.X);
                top = Math.Min(top, point.Y);
                right = Math.Max(right, point.X);
                bottom = Math.Max(bottom, point.Y);
            }
            return Rectangle.FromLTRB(left, top, right, bottom);
        }

        internal Envelope ToMap(Rectangle rectangle, bool useRotation)
        {
            Envelope envelope = new Envelope();
            foreach (Point corner in new[] { new Point(rectangle.Left, rectangle.Top), new Point(rectangle.Right, rectangle.Top), new Point(rectangle.Left, rectangle.Bottom), new Point(rectangle.Right, rectangle.Bottom) })
            {
                Coordinate coordinate = ToMap(corner.X, corner.Y, useRotation);
                envelope.Union(new Envelope(coordinate.X, coordinate.Y, coordinate.X, coordinate.Y));
            }
            return envelope;
        }

        internal double ToMap(int distance)
        {
            return distance * _resolution;
        }

        internal int ToScreen(double distance)
        {
            return _resolution > 0 ? (int)Math.Round(distance / _resolution) : 0;
        }

        #endregion

        #region Drawing

        internal IntPtr CanceledReference
        {
            get { return _canceled; }
        }

        internal bool Canceled
        {
            get { return Marshal.ReadInt32(_canceled) != 0; }
        }

        internal void Cancel()
        {
            if (_rendering)
            {
                Marshal.WriteInt32(_canceled, 1);
            }
        }

        internal bool Repaint
        {
            get
            {
                bool repaint = _repaint;
                _repaint = false;
                return repaint;
            }
        }

        /// <summary>
        /// The image is out of date: it is drawn again once the control's thread gets to it (the
        /// native renderer drew on a thread of its own and reported back the same way), or when
        /// the image is asked for.
        /// </summary>
        internal void Invalidate()
        {
            _dirty = true;
            if (!DrawingEnabled || _posted || _rendering)
            {
                return;
            }
            if (_context == null)
            {
                return;
            }
            _posted = true;
            _context.Post(delegate
            {
                _posted = false;
                Render();
            }, null);
        }

        internal void InvalidateGraphicLayers(Rectangle area)
        {
            if (_dirty || _layersImage == null || _rendering)
            {
                Invalidate();
                return;
            }
            using (Graphics graphics = Graphics.FromImage(_image))
            {
                graphics.DrawImageUnscaled(_layersImage, 0, 0);
            }
            _rendering = true;
            try
            {
                DrawGraphicLayers();
            }
            finally
            {
                _rendering = false;
            }
            Report(RenderProgress.Finished, area.IsEmpty ? Rectangle : area);
        }

        /// <summary>
        /// Draws the layers (when the image is out of date and drawing is on) and tells the
        /// control where the image changed.
        /// </summary>
        internal void Render()
        {
            if (!_dirty || _rendering || !DrawingEnabled || _size.Width <= 0 || _size.Height <= 0)
            {
                return;
            }
            _rendering = true;
            Marshal.WriteInt32(_canceled, 0);
            bool canceled;
            try
            {
                _dirty = false;
                Report(RenderProgress.Started, Rectangle.Empty);
                EnsureImages();
                using (Graphics graphics = Graphics.FromImage(_image))
                {
                    graphics.Clear(BackgroundColor.A == 0 ? System.Drawing.Color.White : BackgroundColor);
                }
                if (HasView)
                {
                    double scale = Scale;
                    // Index 0 of the map's layers is the top one, as 001 means it (it asks for their
                    // data from the last layer up) and 008 adds its basemaps last: the last is drawn
                    // first.
                    CoreMapLayer[] layers = Layers.ToArray();
                    Array.Reverse(layers);
                    foreach (CoreMapLayer layer in layers)
                    {
                        if (Canceled)
                        {
                            break;
                        }
                        DrawLayer(layer, scale);
                    }
                }
                using (Graphics graphics = Graphics.FromImage(_layersImage))
                {
                    graphics.Clear(System.Drawing.Color.Transparent);
                    graphics.DrawImageUnscaled(_image, 0, 0);
                }
                if (HasView && !Canceled)
                {
                    DrawGraphicLayers();
                }
                canceled = Canceled;
            }
            finally
            {
                _rendering = false;
            }
            _repaint = true;
            Report(canceled ? RenderProgress.Canceled : RenderProgress.Finished, Rectangle);
        }

        private void DrawLayer(CoreMapLayer layer, double scale)
        {
            if (!layer.Visible || !layer.InScaleRange(scale))
            {
                return;
            }
            if (layer.Children != null)
            {
                foreach (CoreMapLayer child in layer.Children)
                {
                    DrawLayer(child, scale);
                }
                return;
            }
            if (layer.Draw != null)
            {
                layer.Draw(IntPtr.Zero);
            }
            else if (layer.DrawOnCanvas != null)
            {
                DrawOnCanvas(layer.DrawOnCanvas);
            }
            else if (layer.Color.HasValue)
            {
                using (Graphics graphics = Graphics.FromImage(_image))
                using (SolidBrush brush = new SolidBrush(WithTransparency(layer.Color.Value, layer.Transparency)))
                {
                    graphics.FillRectangle(brush, Rectangle);
                }
            }
        }

        private void DrawGraphicLayers()
        {
            if (_graphics != null)
            {
                _graphics(IntPtr.Zero);
            }
            foreach (CoreMapLayer layer in GraphicLayers.ToArray())
            {
                if (layer.Visible && layer.DrawOnCanvas != null)
                {
                    DrawOnCanvas(layer.DrawOnCanvas);
                }
            }
        }

        private void DrawOnCanvas(NativeMethods.ExternalMapLayerDrawHandler draw)
        {
            IntPtr canvas = CoreHandles.New(new CoreCanvas(_image, false));
            try
            {
                draw(canvas);
            }
            finally
            {
                CoreHandles.Release(canvas);
            }
        }

        private void Report(RenderProgress progress, Rectangle area)
        {
            if (_progress != null)
            {
                CoreRectangle rectangle = new CoreRectangle { XOrigin = area.X, YOrigin = area.Y, Width = area.Width, Height = area.Height };
                _progress(IntPtr.Zero, progress, rectangle);
            }
            else if (_olderProgress != null)
            {
                // The older control counts 1 as started and anything else as the end of a pass.
                _olderProgress(progress == RenderProgress.Started ? 1 : 0, new CoreEnvelope(area));
            }
        }

        private static Color WithTransparency(Color color, int transparency)
        {
            int alpha = color.A * (100 - Math.Max(0, Math.Min(100, transparency))) / 100;
            return System.Drawing.Color.FromArgb(alpha, color);
        }

        private void EnsureImages()
        {
            if (_image != null && _image.Size == _size)
            {
                return;
            }
            if (_image != null)
            {
                _image.Dispose();
                _layersImage.Dispose();
            }
            _image = new Bitmap(_size.Width, _size.Height, PixelFormat.Format32bppArgb);
            _layersImage = new Bitmap(_size.Width, _size.Height, PixelFormat.Format32bppArgb);
        }

        /// <summary>
        /// The map's image, drawn first when out of date; null while the map has no size.
        /// </summary>
        internal Bitmap Image
        {
            get
            {
                if (_size.Width <= 0 || _size.Height <= 0)
                {
                    return null;
                }
                if (!_rendering)
                {
                    Render();
                }
                EnsureImages();
                return _image;
            }
        }

        /// <summary>
        /// Copies the image into rows at the address: 32-bit ARGB, or 24-bit blue-green-red (the
        /// WPF map's back buffer). Without drawing, the image as drawn last is copied and a drawing
        /// still due is posted: drawing reports progress to the control, whose repaint would come
        /// back into this copy while the caller holds the rows locked.
        /// </summary>
        internal bool CopyTo(IntPtr scan0, int stride, int width, int height, PixelFormat format = PixelFormat.Format32bppArgb, bool draw = true)
        {
            Bitmap image = draw ? Image : _image;
            if (!draw && _dirty)
            {
                Invalidate();
            }
            if (image == null)
            {
                return false;
            }
            Rectangle area = new Rectangle(0, 0, Math.Min(width, image.Width), Math.Min(height, image.Height));
            BitmapData data = image.LockBits(area, ImageLockMode.ReadOnly, format);
            try
            {
                byte[] row = new byte[Math.Min(area.Width * System.Drawing.Image.GetPixelFormatSize(format) / 8, Math.Min(stride, data.Stride))];
                for (int y = 0; y < area.Height; y++)
                {
                    Marshal.Copy(data.Scan0 + y * data.Stride, row, 0, row.Length);
                    Marshal.Copy(row, 0, scan0 + y * stride, row.Length);
                }
            }
            finally
            {
                image.UnlockBits(data);
            }
            return true;
        }

        /// <summary>
        /// Puts 32-bit ARGB rows from the address over the image, with the transparency given
        /// (0 opaque to 100 invisible).
        /// </summary>
        internal void ReplaceFrom(IntPtr scan0, int stride, int width, int height, int transparency)
        {
            if (_image == null || transparency >= 100)
            {
                return;
            }
            using (Bitmap source = new Bitmap(width, height, stride, PixelFormat.Format32bppArgb, scan0))
            using (Graphics graphics = Graphics.FromImage(_image))
            {
                if (transparency <= 0)
                {
                    graphics.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy;
                    graphics.DrawImageUnscaled(source, 0, 0);
                    return;
                }
                ColorMatrix matrix = new ColorMatrix { Matrix33 = (100 - transparency) / 100f };
                using (ImageAttributes attributes = new ImageAttributes())
                {
                    attributes.SetColorMatrix(matrix);
                    graphics.DrawImage(source, new Rectangle(0, 0, width, height), 0, 0, width, height, GraphicsUnit.Pixel, attributes);
                }
            }
        }

        #endregion
    }
}
