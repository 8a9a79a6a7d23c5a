namespace SELVEREN.Aspect
{
    using System;
    using System.Drawing;
    using System.Drawing.Imaging;
    using System.IO;

    /// <summary>
    /// A representation of an image that can be saved to disk and loaded later.
    /// </summary>
    [Serializable]
    public class StorableImage : IDisposable
    {
        #region Fields

        private readonly StorableImageFormat _storableImageFormat;

        // caching
        private Image _image;
        /// <summary>
        /// The stream is kept open as long as the Bitmap built from it, since a stream-based Bitmap
        /// may read from its stream later.
        /// </summary>
        private MemoryStream _imageStream;

        #endregion

        /// <summary>
        /// Initialize with the default format.
        /// </summary>
        public StorableImage()
        {
            
        }

        /// <summary>
        /// Initializes with a format type.
        /// </summary>
        public StorableImage(StorableImageFormat storableImageFormat)
        {
            _storableImageFormat = storableImageFormat;
        }

        /// <summary>
        /// Instantiates with the given ImageFormat and an Image.
        /// </summary>
        /// <param name="image">The image.</param>
        /// <param name="storableImageFormat">The format type.</param>
        public StorableImage(Image image, StorableImageFormat storableImageFormat)
            : this(storableImageFormat)
        {
            SetImage(image);
        }

        /// <summary>
        /// Instantiates a Storable Image with the given ImageFormat and a byte array.
        /// </summary>
        public StorableImage(byte[] imageBytes, StorableImageFormat storableImageFormat)
            : this(storableImageFormat)
        {
            SetImage(imageBytes);
        }

        /// <summary>
        /// The underlying image.
        /// </summary>
        public Image Image
        {
            get
            {
                return _image;
            }
        }

        /// <summary>
        /// The ImageFormat that will be used when an Image is returned as a byte array in the GetBytes method
        /// </summary>
        public ImageFormat ImageFormat
        {
            get
            {
                switch (_storableImageFormat)
                {
                    case StorableImageFormat.Bmp:
                        return ImageFormat.Bmp;
                    case StorableImageFormat.Gif:
                        return ImageFormat.Gif;
                    case StorableImageFormat.Jpeg:
                        return ImageFormat.Jpeg;
                    case StorableImageFormat.Png:
                        return ImageFormat.Png;
                    default:
                        // The parameterless constructor leaves the format at the enum's default
                        // value; if that value has no case here, GetBytes throws.
                        throw new InvalidOperationException("The storable image format is not compatible.");
                }
            }
        }

        /// <summary>
        /// Gets the format type.
        /// </summary>
        public StorableImageFormat StorableImageFormat
        {
            get
            {
                return _storableImageFormat;
            }
        }


        /// <summary>
        /// Dispose of underlying managed resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);

            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Gets the image as a byte array.
        /// </summary>
        /// <returns>The underlying image as a byte array.</returns>
        public byte[] GetBytes()
        {
            if (_imageStream != null)
            {
                // When the image came from bytes, those bytes are returned as-is, without
                // re-encoding to ImageFormat.
                return _imageStream.ToArray();
            }

            if (_image == null)
            {
                // With no image set, GetBytes returns an empty array rather than null.
                return new byte[0];
            }

            using (var stream = new MemoryStream())
            {
                _image.Save(stream, ImageFormat);
                return stream.ToArray();
            }
        }

        /// <summary>
        /// Sets the image that this object encapsulates by using a byte array.
        /// </summary>
        /// <param name="imageBytes">The image represented as a byte array.</param>
        public void SetImage(byte[] imageBytes)
        {
            // The previous image and stream are disposed first so replacing the image does not
            // leak them.
            DisposeImage();
            
            _imageStream = new MemoryStream(imageBytes);
            _image = new Bitmap(_imageStream);
        }

        /// <summary>
        /// Sets the image that this object encapuslates.
        /// </summary>
        /// <param name="image">The image.</param>
        public void SetImage(Image image)
        {
            DisposeImage();

            // This object takes ownership of the image, and Dispose or the next SetImage call
            // disposes it.
            _image = image;
        }

        private void DisposeImage()
        {
            if (_image != null)
            {
                _image.Dispose();
                _image = null;
            }

            if (_imageStream != null)
            {
                _imageStream.Dispose();
                _imageStream = null;
            }
        }

        /// <summary>
        /// The internal dispose method.
        /// </summary>
        /// <param name="disposing">true if called by the Dispose method.</param>
        protected virtual void Dispose(bool disposing)
        {
            // The type has no finalizer, so disposing is false only if a subclass passes false.
            if (disposing)
            {
                DisposeImage();
            }
        }
    }
}
