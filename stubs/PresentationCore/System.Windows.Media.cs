// Stand-in of WPF (PresentationCore, System.Windows.Media and below) for test runs under Mono: images,
// brushes, colours, transforms and animations hold their values; nothing is decoded, drawn or animated.
// An element's parent is the one the framework's stand-in placed it under (Application.LoadComponent).
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;

namespace System.Windows.Media
{
    public abstract class Visual : DependencyObject
    {
        internal DependencyObject VisualParent { get; set; }
    }

    public static class VisualTreeHelper
    {
        public static DependencyObject GetParent(DependencyObject reference) => (reference as Visual)?.VisualParent;
        public static int GetChildrenCount(DependencyObject reference) => 0;
        public static DependencyObject GetChild(DependencyObject reference, int childIndex) => throw new ArgumentOutOfRangeException(nameof(childIndex));
    }

    public abstract class ImageSource : Animation.Animatable
    {
        /// <summary>The image's width: none for an image the stand-in does not decode.</summary>
        public virtual double Width => 0;
        public virtual double Height => 0;
    }

    /// <summary>A font's family, as a text symbol keeps it; the stand-in draws no text.</summary>
    public class FontFamily { }

    public abstract class Brush : Animation.Animatable
    {
        public double Opacity { get; set; } = 1.0;
    }

    public sealed class SolidColorBrush : Brush
    {
        public SolidColorBrush() { }
        public SolidColorBrush(Color color) { Color = color; }
        public Color Color { get; set; }
        protected override Freezable CreateInstanceCore() => new SolidColorBrush();
    }

    public abstract class GradientBrush : Brush { }

    public sealed class LinearGradientBrush : GradientBrush
    {
        public LinearGradientBrush() { }
        /// <summary>
        /// The colours and angle are kept as internal values only; WPF's constructor turns them
        /// into GradientStops and an EndPoint.
        /// </summary>
        public LinearGradientBrush(Color startColor, Color endColor, double angle) { StartColor = startColor; EndColor = endColor; Angle = angle; }
        internal Color StartColor { get; }
        internal Color EndColor { get; }
        internal double Angle { get; }
        protected override Freezable CreateInstanceCore() => new LinearGradientBrush();
    }

    /// <summary>
    /// Each read returns a new, unfrozen brush; WPF returns shared, frozen instances.
    /// </summary>
    public static class Brushes
    {
        public static SolidColorBrush Black => new SolidColorBrush(Color.FromRgb(0, 0, 0));
        public static SolidColorBrush White => new SolidColorBrush(Color.FromRgb(255, 255, 255));
        public static SolidColorBrush Red => new SolidColorBrush(Color.FromRgb(255, 0, 0));
        public static SolidColorBrush SteelBlue => new SolidColorBrush(Color.FromRgb(70, 130, 180));
        public static SolidColorBrush Transparent => new SolidColorBrush(Color.FromArgb(0, 255, 255, 255));
    }

    public sealed class DoubleCollection : Freezable, IList<double>
    {
        private readonly List<double> _values;
        public DoubleCollection() { _values = new List<double>(); }
        public DoubleCollection(IEnumerable<double> collection) { _values = new List<double>(collection); }
        public double this[int index] { get => _values[index]; set => _values[index] = value; }
        public int Count => _values.Count;
        /// <summary>
        /// Always false here; WPF's collection reports true once it is frozen.
        /// </summary>
        public bool IsReadOnly => false;
        public void Add(double value) => _values.Add(value);
        public void Clear() => _values.Clear();
        public bool Contains(double value) => _values.Contains(value);
        public void CopyTo(double[] array, int arrayIndex) => _values.CopyTo(array, arrayIndex);
        public IEnumerator<double> GetEnumerator() => _values.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _values.GetEnumerator();
        public int IndexOf(double value) => _values.IndexOf(value);
        public void Insert(int index, double value) => _values.Insert(index, value);
        public bool Remove(double value) => _values.Remove(value);
        public void RemoveAt(int index) => _values.RemoveAt(index);
        protected override Freezable CreateInstanceCore() => new DoubleCollection();
    }

    public abstract class GeneralTransform : Animation.Animatable { }

    public abstract class Transform : GeneralTransform { }

    public sealed class RotateTransform : Transform
    {
        public static readonly DependencyProperty AngleProperty = DependencyProperty.Register("Angle", typeof(double), typeof(RotateTransform), new PropertyMetadata(0.0));
        public RotateTransform() { }
        public RotateTransform(double angle) { Angle = angle; }
        public double Angle { get => (double)GetValue(AngleProperty); set => SetValue(AngleProperty, value); }
        protected override Freezable CreateInstanceCore() => new RotateTransform();
    }
}

namespace System.Windows.Media.Animation
{
    public abstract class Animatable : Freezable
    {
        /// <summary>The stand-in does not animate: the property keeps its value.</summary>
        public void BeginAnimation(DependencyProperty dp, AnimationTimeline animation) { }
    }

    public struct RepeatBehavior
    {
        private readonly bool _forever;
        private RepeatBehavior(bool forever) { _forever = forever; Count = 0; }
        public RepeatBehavior(double count) { _forever = false; Count = count; }
        public static RepeatBehavior Forever => new RepeatBehavior(true);
        /// <summary>
        /// Reading Count on Forever gives 0 here; WPF throws InvalidOperationException.
        /// </summary>
        public double Count { get; }
        public bool HasCount => !_forever;
    }

    public abstract class Timeline : Animatable
    {
        public RepeatBehavior RepeatBehavior { get; set; } = new RepeatBehavior(1.0);
        public Duration Duration { get; set; }
    }

    public abstract class AnimationTimeline : Timeline { }

    public abstract class DoubleAnimationBase : AnimationTimeline { }

    public class DoubleAnimation : DoubleAnimationBase
    {
        public DoubleAnimation() { }
        public DoubleAnimation(double fromValue, double toValue, Duration duration) { From = fromValue; To = toValue; Duration = duration; }
        public double? From { get; set; }
        public double? To { get; set; }
        protected override Freezable CreateInstanceCore() => new DoubleAnimation();
    }
}

namespace System.Windows.Media.Imaging
{
    [Flags] public enum BitmapCreateOptions { None = 0, PreservePixelFormat = 1, DelayCreation = 2, IgnoreColorProfile = 4, IgnoreImageCache = 8 }

    public enum BitmapCacheOption { Default = 0, OnDemand = 0, OnLoad = 1, None = 2 }

    public abstract class BitmapSource : ImageSource { }

    /// <summary>An image given by its address; the stand-in keeps the address and loads nothing.</summary>
    public sealed class BitmapImage : BitmapSource, ISupportInitialize
    {
        public BitmapImage() { }
        public BitmapImage(Uri uriSource) { UriSource = uriSource; }
        public Uri UriSource { get; set; }
        public void BeginInit() { }
        public void EndInit() { }
        protected override Freezable CreateInstanceCore() => new BitmapImage();
    }

    /// <summary>An image read from a stream; the stand-in keeps the bytes and decodes nothing.</summary>
    public abstract class BitmapFrame : BitmapSource
    {
        /// <summary>
        /// Copies the rest of the stream and ignores both options. Bad data therefore fails only
        /// when Width or Height is read, not here, as WPF would.
        /// </summary>
        public static BitmapFrame Create(Stream bitmapStream, BitmapCreateOptions createOptions, BitmapCacheOption cacheOption)
        {
            var copy = new MemoryStream();
            bitmapStream.CopyTo(copy);
            return new StreamFrame(copy.ToArray());
        }

        /// <summary>A frame of a rendered image (kept as PNG bytes) or of another frame.</summary>
        public static BitmapFrame Create(BitmapSource source)
        {
            // Any source other than a frame from this class or a RenderTargetBitmap fails the cast
            // with InvalidCastException; WPF accepts any BitmapSource.
            return source as StreamFrame ?? new StreamFrame(((RenderTargetBitmap)source).ToPng());
        }

        internal sealed class StreamFrame : BitmapFrame
        {
            internal StreamFrame(byte[] data) { Data = data; }
            internal byte[] Data { get; }

            /// <summary>The width and height the image's header gives (read by System.Drawing).</summary>
            public override double Width => Size.Width;
            public override double Height => Size.Height;

            /// <summary>
            /// Decodes the whole image on every read. System.Drawing's ArgumentException for
            /// undecodable data becomes FileFormatException, the type WPF raises.
            /// </summary>
            private System.Drawing.Size Size
            {
                get
                {
                    try
                    {
                        using (var image = System.Drawing.Image.FromStream(new MemoryStream(Data)))
                            return image.Size;
                    }
                    catch (ArgumentException ex)
                    {
                        throw new FileFormatException(ex.Message, ex);
                    }
                }
            }
            protected override Freezable CreateInstanceCore() => new StreamFrame(new byte[0]);
        }
    }
}

namespace System.Windows.Media.Imaging
{
    /// <summary>Reads an image file into its frames (the stand-in: the whole file as one frame).</summary>
    public abstract class BitmapDecoder
    {
        public static BitmapDecoder Create(Uri bitmapUri, BitmapCreateOptions createOptions, BitmapCacheOption cacheOption)
        {
            // Reads the URI's local path as a file and ignores the options. A multi-frame file
            // such as a GIF or TIFF still yields a single frame here, whereas WPF picks a decoder
            // by format and lists each frame.
            return new FileDecoder(File.ReadAllBytes(bitmapUri.LocalPath));
        }

        public System.Collections.ObjectModel.ReadOnlyCollection<BitmapFrame> Frames { get; protected set; }

        private sealed class FileDecoder : BitmapDecoder
        {
            internal FileDecoder(byte[] data)
            {
                Frames = new System.Collections.ObjectModel.ReadOnlyCollection<BitmapFrame>(new BitmapFrame[] { new BitmapFrame.StreamFrame(data) });
            }
        }
    }
}

namespace System.Windows.Media.Imaging
{
    public class BitmapSizeOptions
    {
        private BitmapSizeOptions() { }
        public static BitmapSizeOptions FromEmptyOptions() => new BitmapSizeOptions();
    }
}

namespace System.Windows.Interop
{
    /// <summary>Makes an image from a GDI bitmap handle (read through System.Drawing, kept as PNG bytes).</summary>
    public static class Imaging
    {
        public static Media.Imaging.BitmapSource CreateBitmapSourceFromHBitmap(IntPtr bitmap, IntPtr palette, Int32Rect sourceRect, Media.Imaging.BitmapSizeOptions sizeOptions)
        {
            // The palette, source rectangle and size options are ignored; the whole bitmap is
            // converted.
            using (var image = System.Drawing.Image.FromHbitmap(bitmap))
            using (var png = new MemoryStream())
            {
                image.Save(png, System.Drawing.Imaging.ImageFormat.Png);
                return new Media.Imaging.BitmapFrame.StreamFrame(png.ToArray());
            }
        }
    }
}

namespace System.Windows.Input
{
    public sealed class Cursor
    {
        internal Cursor(string name) { Name = name; }
        internal string Name { get; }
        public override string ToString() => Name;
    }

    public static class Cursors
    {
        public static Cursor Arrow { get; } = new Cursor("Arrow");
        public static Cursor Wait { get; } = new Cursor("Wait");
        public static Cursor Hand { get; } = new Cursor("Hand");
    }

    public static class Mouse
    {
        /// <summary>
        /// Only stored here; no cursor is shown.
        /// </summary>
        public static Cursor OverrideCursor { get; set; }
    }

    /// <summary>Input events: declared for the handlers that take them; no input device raises them.</summary>
    public class InputEventArgs : RoutedEventArgs { }

    public class MouseEventArgs : InputEventArgs { }

    public class MouseButtonEventArgs : MouseEventArgs { }

    public class KeyEventArgs : InputEventArgs { }

    public delegate void MouseEventHandler(object sender, MouseEventArgs e);

    public delegate void MouseButtonEventHandler(object sender, MouseButtonEventArgs e);

    public delegate void KeyEventHandler(object sender, KeyEventArgs e);

    /// <summary>Whether a command can run, as a command binding's handler answers it.</summary>
    public sealed class CanExecuteRoutedEventArgs : RoutedEventArgs
    {
        public bool CanExecute { get; set; }
    }

    public delegate void CanExecuteRoutedEventHandler(object sender, CanExecuteRoutedEventArgs e);

    /// <summary>A command's handlers, as the markup gives them.</summary>
    public class CommandBinding
    {
        public ICommand Command { get; set; }
        public event CanExecuteRoutedEventHandler CanExecute;
    }
}

namespace System.Windows.Media.Effects
{
    /// <summary>A drawing effect; the stand-in draws nothing.</summary>
    public abstract class Effect : Animation.Animatable { }

    public sealed class DropShadowEffect : Effect
    {
        protected override Freezable CreateInstanceCore() => new DropShadowEffect();
    }
}
