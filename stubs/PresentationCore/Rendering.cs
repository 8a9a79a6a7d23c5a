// Stand-in of WPF (PresentationCore) rendering into images, for test runs under Mono: no element is
// shown in a native window (none has a presentation source) or drawn; the solid-colour rectangles of
// a drawing visual are painted with System.Drawing into a render target bitmap, which the encoders
// write as JPEG or PNG.
using System.Collections.Generic;
using System.IO;

namespace System.Windows
{
    public abstract class PresentationSource
    {
        /// <summary>
        /// Always null here, so no visual counts as shown; in WPF a visual in a window gives that
        /// window's source.
        /// </summary>
        public static PresentationSource FromVisual(Media.Visual visual) => null;
        public abstract Media.CompositionTarget CompositionTarget { get; }
    }
}

namespace System.Windows.Interop
{
    public sealed class HwndSource : PresentationSource
    {
        private HwndSource() { }
        /// <summary>
        /// Always IntPtr.Zero here, unlike WPF's native window handle.
        /// </summary>
        public IntPtr Handle => IntPtr.Zero;
        public override Media.CompositionTarget CompositionTarget => null;
    }
}

namespace System.Windows.Media
{
    public abstract class CompositionTarget
    {
        /// <summary>
        /// The identity matrix means 96 DPI with no scaling; WPF's window target gives the
        /// display's DPI scale.
        /// </summary>
        public virtual Matrix TransformToDevice => Matrix.Identity;
    }

    public struct PixelFormat { }

    public static class PixelFormats
    {
        public static PixelFormat Pbgra32 => new PixelFormat();
    }

    public sealed class ScaleTransform : Transform
    {
        public ScaleTransform() : this(1, 1) { }
        public ScaleTransform(double scaleX, double scaleY) { ScaleX = scaleX; ScaleY = scaleY; }
        public double ScaleX { get; set; }
        public double ScaleY { get; set; }
        protected override Freezable CreateInstanceCore() => new ScaleTransform();
    }

    public sealed class Pen : Animation.Animatable
    {
        protected override Freezable CreateInstanceCore() => new Pen();
    }

    /// <summary>Paints with an element's look: nothing, as elements are not drawn.</summary>
    public sealed class VisualBrush : Brush
    {
        public VisualBrush() { }
        public VisualBrush(Visual visual) { Visual = visual; }
        public Visual Visual { get; set; }
        protected override Freezable CreateInstanceCore() => new VisualBrush();
    }

    public class DrawingVisual : Visual
    {
        internal readonly List<Action<System.Drawing.Graphics>> Drawing = new List<Action<System.Drawing.Graphics>>();

        public DrawingContext RenderOpen() => new DrawingContext(this);
    }

    /// <summary>Records what is drawn into its visual, as System.Drawing calls.</summary>
    public sealed class DrawingContext : IDisposable
    {
        private readonly DrawingVisual _visual;

        internal DrawingContext(DrawingVisual visual)
        {
            _visual = visual;
            _visual.Drawing.Clear();
        }

        /// <summary>
        /// Only a ScaleTransform is recorded; WPF applies any transform. The recorded scale also
        /// applies to every later call on this visual.
        /// </summary>
        public void PushTransform(Transform transform)
        {
            var scale = transform as ScaleTransform;
            if (scale != null)
                _visual.Drawing.Add(g => g.ScaleTransform((float)scale.ScaleX, (float)scale.ScaleY));
        }

        /// <summary>
        /// Only SolidColorBrush fills are drawn, and the pen is ignored; WPF also strokes with the
        /// pen and fills with any brush.
        /// </summary>
        public void DrawRectangle(Brush brush, Pen pen, Rect rectangle)
        {
            var solid = brush as SolidColorBrush;
            if (solid == null)
                return;
            var color = System.Drawing.Color.FromArgb(solid.Color.A, solid.Color.R, solid.Color.G, solid.Color.B);
            _visual.Drawing.Add(g =>
            {
                using (var fill = new System.Drawing.SolidBrush(color))
                    g.FillRectangle(fill, (float)rectangle.X, (float)rectangle.Y, (float)rectangle.Width, (float)rectangle.Height);
            });
        }

        public void Dispose() { }
    }
}

namespace System.Windows.Media.Imaging
{
    public sealed class RenderTargetBitmap : BitmapSource
    {
        private readonly System.Drawing.Bitmap _image;

        /// <summary>
        /// The DPI and pixel format are ignored; the System.Drawing bitmap is created at its
        /// default format.
        /// </summary>
        public RenderTargetBitmap(int pixelWidth, int pixelHeight, double dpiX, double dpiY, PixelFormat pixelFormat)
        {
            _image = new System.Drawing.Bitmap(pixelWidth, pixelHeight);
        }

        public override double Width => _image.Width;
        public override double Height => _image.Height;

        /// <summary>
        /// Only a DrawingVisual's recorded calls are replayed onto the image; WPF renders any
        /// visual.
        /// </summary>
        public void Render(Visual visual)
        {
            var drawing = visual as DrawingVisual;
            if (drawing == null)
                return;
            using (var graphics = System.Drawing.Graphics.FromImage(_image))
                foreach (var draw in drawing.Drawing)
                    draw(graphics);
        }

        internal byte[] ToPng()
        {
            using (var png = new MemoryStream())
            {
                _image.Save(png, System.Drawing.Imaging.ImageFormat.Png);
                return png.ToArray();
            }
        }

        protected override Freezable CreateInstanceCore() => new RenderTargetBitmap(1, 1, 96, 96, new PixelFormat());
    }

    /// <summary>Writes its first frame's image in its format.</summary>
    public abstract class BitmapEncoder
    {
        public IList<BitmapFrame> Frames { get; } = new List<BitmapFrame>();

        internal abstract System.Drawing.Imaging.ImageFormat Format { get; }

        /// <summary>
        /// Writes Frames[0] only. Its cast throws for a frame that did not come from
        /// BitmapFrame.Create or a decoder.
        /// </summary>
        public void Save(Stream stream)
        {
            using (var image = System.Drawing.Image.FromStream(new MemoryStream(((BitmapFrame.StreamFrame)Frames[0]).Data)))
                image.Save(stream, Format);
        }
    }

    public sealed class JpegBitmapEncoder : BitmapEncoder
    {
        /// <summary>
        /// Stored but never read, so JPEG output uses System.Drawing's default quality.
        /// </summary>
        public int QualityLevel { get; set; } = 75;
        internal override System.Drawing.Imaging.ImageFormat Format => System.Drawing.Imaging.ImageFormat.Jpeg;
    }

    public sealed class PngBitmapEncoder : BitmapEncoder
    {
        internal override System.Drawing.Imaging.ImageFormat Format => System.Drawing.Imaging.ImageFormat.Png;
    }
}
