// Stand-in for ESRIMobileCore.dll (the native map renderer and cache engine of ESRI.ArcGIS.Mobile):
// the canvas, image, pen, brush, font and polygon objects the older map's Display draws with,
// drawn with System.Drawing.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// An image of the core: a bitmap.
    /// </summary>
    internal sealed class CoreImage : IDisposable
    {
        internal Bitmap Bitmap;

        internal CoreImage(Bitmap bitmap)
        {
            Bitmap = bitmap;
        }

        public void Dispose()
        {
            if (Bitmap != null)
            {
                Bitmap.Dispose();
                Bitmap = null;
            }
        }
    }

    internal sealed class CorePen
    {
        internal Color Color;
        internal float Width;
    }

    internal sealed class CoreFont
    {
        internal string Face;
        internal float Height;
        internal FontStyle Style;
        internal float Angle;
    }

    internal sealed class CoreSuperPolygon
    {
        internal readonly List<Point[]> Parts = new List<Point[]>();

        internal GraphicsPath ToPath()
        {
            GraphicsPath path = new GraphicsPath(FillMode.Alternate);
            foreach (Point[] part in Parts)
            {
                if (part.Length > 1)
                {
                    path.AddPolygon(part);
                }
            }
            return path;
        }
    }

    /// <summary>
    /// A canvas over a bitmap: drawing with the pen, brush and font set last.
    /// </summary>
    internal sealed class CoreCanvas : IDisposable
    {
        private static readonly Dictionary<IntPtr, CoreCanvas> DeviceContexts = new Dictionary<IntPtr, CoreCanvas>();

        private readonly bool _ownsBitmap;
        private Graphics _graphics;
        private Graphics _deviceGraphics;
        private IntPtr _deviceContext;

        internal Bitmap Bitmap;
        internal CorePen Pen;
        internal Color? Brush;
        internal CoreFont Font;
        internal Color TextColor = Color.Black;
        internal Color EdgeColor = Color.Empty;

        internal CoreCanvas(Bitmap bitmap, bool ownsBitmap)
        {
            Bitmap = bitmap;
            _ownsBitmap = ownsBitmap;
            _graphics = Graphics.FromImage(bitmap);
            _graphics.SmoothingMode = SmoothingMode.AntiAlias;
        }

        internal Graphics Graphics
        {
            get { return _graphics; }
        }

        /// <summary>
        /// A device context of the canvas's bitmap, as Graphics.FromHdc and the blit take it.
        /// </summary>
        internal IntPtr DeviceContext
        {
            get
            {
                if (_deviceContext == IntPtr.Zero)
                {
                    _deviceGraphics = Graphics.FromImage(Bitmap);
                    _deviceContext = _deviceGraphics.GetHdc();
                    lock (DeviceContexts)
                    {
                        DeviceContexts[_deviceContext] = this;
                    }
                }
                return _deviceContext;
            }
        }

        /// <summary>
        /// The canvas whose device context this is; null for any other device context.
        /// </summary>
        internal static CoreCanvas FromDeviceContext(IntPtr deviceContext)
        {
            lock (DeviceContexts)
            {
                CoreCanvas canvas;
                return DeviceContexts.TryGetValue(deviceContext, out canvas) ? canvas : null;
            }
        }

        internal System.Drawing.Pen CreatePen()
        {
            if (Pen == null || Pen.Color.A == 0)
            {
                return null;
            }
            return new System.Drawing.Pen(Pen.Color, Math.Max(1f, Pen.Width));
        }

        internal SolidBrush CreateBrush()
        {
            return Brush.HasValue && Brush.Value.A != 0 ? new SolidBrush(Brush.Value) : null;
        }

        internal System.Drawing.Font CreateFont()
        {
            CoreFont font = Font ?? new CoreFont { Face = "Arial", Height = 12 };
            return new System.Drawing.Font(font.Face ?? "Arial", Math.Max(1f, Math.Abs(font.Height)), font.Style, GraphicsUnit.Pixel);
        }

        internal bool Stroke(Action<System.Drawing.Pen> draw)
        {
            using (System.Drawing.Pen pen = CreatePen())
            {
                if (pen == null)
                {
                    return false;
                }
                draw(pen);
                return true;
            }
        }

        internal bool Fill(Action<Brush> fill)
        {
            using (SolidBrush brush = CreateBrush())
            {
                if (brush == null)
                {
                    return false;
                }
                fill(brush);
                return true;
            }
        }

        public void Dispose()
        {
            if (_deviceGraphics != null)
            {
                lock (DeviceContexts)
                {
                    DeviceContexts.Remove(_deviceContext);
                }
                _deviceGraphics.ReleaseHdc(_deviceContext);
                _deviceGraphics.Dispose();
                _deviceGraphics = null;
                _deviceContext = IntPtr.Zero;
            }
            if (_graphics != null)
            {
                _graphics.Dispose();
                _graphics = null;
            }
            if (_ownsBitmap && Bitmap != null)
            {
                Bitmap.Dispose();
            }
            Bitmap = null;
        }
    }

    /// <summary>
    /// Places of labels already drawn, so that labels do not overlap.
    /// </summary>
    internal sealed class CoreLabelTracker
    {
        internal readonly List<Rectangle> Barriers = new List<Rectangle>();
        internal Rectangle Bounds;

        internal bool IsFree(Rectangle rectangle)
        {
            if (!Bounds.IsEmpty && !Bounds.Contains(rectangle))
            {
                return false;
            }
            foreach (Rectangle barrier in Barriers)
            {
                if (barrier.IntersectsWith(rectangle))
                {
                    return false;
                }
            }
            return true;
        }
    }
}
