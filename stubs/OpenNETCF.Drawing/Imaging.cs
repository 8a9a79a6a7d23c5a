// Stand-in for OpenNETCF.Drawing.Imaging, the wrapper of the Windows CE imaging library: an image
// made from a stream tells its size, read from the image header through System.Drawing.
using System;
using System.Drawing;
using System.IO;

namespace OpenNETCF.Drawing.Imaging
{
    public struct ImageInfo
    {
        public uint Width;
        public uint Height;
    }

    public interface IImage
    {
        void GetImageInfo(out ImageInfo info);
    }

    public interface ImagingFactory
    {
        void CreateImageFromStream(StreamOnFile stream, out IImage image);
    }

    public class ImagingFactoryClass : ImagingFactory
    {
        public void CreateImageFromStream(StreamOnFile stream, out IImage image)
        {
            image = new StreamImage(stream.Stream);
        }

        private sealed class StreamImage : IImage
        {
            private readonly ImageInfo _info;

            public StreamImage(Stream stream)
            {
                // Reads the header only: no validation of the image data.
                using (var picture = Image.FromStream(stream, false, false))
                {
                    _info = new ImageInfo { Width = (uint)picture.Width, Height = (uint)picture.Height };
                }
            }

            public void GetImageInfo(out ImageInfo info)
            {
                info = _info;
            }
        }
    }

    public class StreamOnFile : IDisposable
    {
        public StreamOnFile(Stream stream)
        {
            if (stream == null)
                throw new ArgumentNullException("stream");
            Stream = stream;
        }

        public Stream Stream { get; private set; }

        public void Dispose()
        {
        }
    }
}
