// Stand-in for OpenNETCF.Drawing.Imaging (the Windows CE imaging factory): images are decoded
// with System.Drawing, which reads the same formats.
using System;
using System.Drawing;
using System.IO;

namespace OpenNETCF.Drawing.Imaging
{
    /// <summary>
    /// Size of an image as read from its header.
    /// </summary>
    public struct ImageInfo
    {
        public uint Width;
        public uint Height;
    }

    public interface IImage
    {
        uint GetImageInfo(out ImageInfo info);
    }

    public interface IBitmapImage
    {
        Bitmap Bitmap { get; }
    }

    public interface IImagingFactory
    {
        uint CreateImageFromStream(StreamOnFile stream, out IImage image);
    }

    public interface ImagingFactory : IImagingFactory
    {
    }

    /// <summary>
    /// Wraps an open stream for the imaging factory; the stream stays the caller's.
    /// </summary>
    public class StreamOnFile : IDisposable
    {
        public StreamOnFile(Stream stream)
        {
            if (stream == null)
            {
                throw new ArgumentNullException("stream");
            }
            Stream = stream;
        }

        public Stream Stream { get; private set; }

        public void Dispose()
        {
        }
    }

    public class ImagingFactoryClass : ImagingFactory
    {
        /// <summary>
        /// Reads the image's header only (no pixel data is decoded).
        /// </summary>
        public uint CreateImageFromStream(StreamOnFile stream, out IImage image)
        {
            using (var decoded = Image.FromStream(stream.Stream, false, false))
            {
                image = new HeaderImage(new ImageInfo { Width = (uint)decoded.Width, Height = (uint)decoded.Height });
            }
            return 0;
        }

        private sealed class HeaderImage : IImage
        {
            private readonly ImageInfo _info;

            public HeaderImage(ImageInfo info)
            {
                _info = info;
            }

            public uint GetImageInfo(out ImageInfo info)
            {
                info = _info;
                return 0;
            }
        }
    }

    public static class ImageUtils
    {
        /// <summary>
        /// Scales the image in the stream to fit within <paramref name="size"/>, keeping its
        /// aspect ratio.
        /// </summary>
        public static IBitmapImage CreateThumbnail(Stream stream, Size size)
        {
            using (var source = Image.FromStream(stream))
            {
                var scale = Math.Min((double)size.Width / source.Width, (double)size.Height / source.Height);
                var width = Math.Max(1, (int)Math.Round(source.Width * scale));
                var height = Math.Max(1, (int)Math.Round(source.Height * scale));
                var thumbnail = new Bitmap(width, height);
                using (var graphics = Graphics.FromImage(thumbnail))
                {
                    graphics.DrawImage(source, 0, 0, width, height);
                }
                return new BitmapImage(thumbnail);
            }
        }

        public static Bitmap IBitmapImageToBitmap(IBitmapImage image)
        {
            return image.Bitmap;
        }

        private sealed class BitmapImage : IBitmapImage
        {
            public BitmapImage(Bitmap bitmap)
            {
                Bitmap = bitmap;
            }

            public Bitmap Bitmap { get; private set; }
        }
    }
}
