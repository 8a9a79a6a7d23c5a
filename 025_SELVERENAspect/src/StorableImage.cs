/*
 * Holds one image together with a chosen storage format and turns it into bytes. An image comes
 * either from a caller-supplied Image or from a byte array; in the byte case the bytes are kept in
 * a MemoryStream that stays open as long as the decoded bitmap. GetBytes returns those original
 * bytes when present, otherwise encodes the Image in the chosen format. Setting a new image or
 * disposing releases the current image and stream.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace SELVEREN.Aspect
{
    [Serializable]
    public class StorableImage : IDisposable
    {
        #region Constructors

        /// <summary>
        /// Leaves the format at the enum's default value; ImageFormat throws unless that value is
        /// one of the four mapped cases.
        /// </summary>
        public StorableImage()
        {
        }

        public StorableImage(StorableImageFormat storableImageFormat)
        {
            this._storableImageFormat = storableImageFormat;
        }

        public StorableImage(Image image,StorableImageFormat storableImageFormat) : this(storableImageFormat)
        {
            // Takes over the given image; it is disposed when replaced or when this object is
            // disposed.
            SetImage(image);
        }

        public StorableImage(byte[] imageBytes,StorableImageFormat storableImageFormat) : this(storableImageFormat)
        {
            SetImage(imageBytes);
        }

        #endregion

        #region Public Properties

        public Image Image
        {
            get { return _image; }
        }

        public ImageFormat ImageFormat
        {
            get
            {
                // Only Bmp, Gif, Jpeg and Png map to a format; any other value throws
                // InvalidOperationException, which also comes out of GetBytes when it has to
                // encode.
                switch (_storableImageFormat)
                {
                    case StorableImageFormat.Bmp:
                        return System.Drawing.Imaging.ImageFormat.Bmp;
                    case StorableImageFormat.Gif:
                        return System.Drawing.Imaging.ImageFormat.Gif;
                    case StorableImageFormat.Jpeg:
                        return System.Drawing.Imaging.ImageFormat.Jpeg;
                    case StorableImageFormat.Png:
                        return System.Drawing.Imaging.ImageFormat.Png;
                    default:
                        throw new InvalidOperationException("The storable image format is not compatible.");
                }
            }
        }

        public StorableImageFormat StorableImageFormat
        {
            get
            {
                return _storableImageFormat;
            }
        }
        #endregion

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        public byte[] GetBytes()
        {
            // Image set from bytes: the stored bytes are returned as given, not re-encoded into
            // the chosen format.
            if (_imageStream != null)
            {
                return _imageStream.ToArray();
            }

            // No image at all gives a zero-length array rather than null.
            if (_image == null)
            {
                // No image set... default to empty byte array
                return new byte[0];
            }

            using (var memoryStream = new MemoryStream())
            {
                // Image set as an object: encoded fresh on every call using the mapped format.
                _image.Save(memoryStream, ImageFormat);
                return memoryStream.ToArray();
            }
        }


        /// <summary>
        /// Sets the image based on bytes directly.
        /// </summary>
        /// <param name="imageBytes">The bytes of the image.</param>
        public void SetImage(byte[] imageBytes)
        {
            // Frees the previous image and stream before replacing them.
            DisposeImage();
            
            // The stream is kept in a field because a Bitmap made from a stream needs that stream
            // open for the bitmap's whole lifetime.
            _imageStream = new MemoryStream(imageBytes);
            _image = new Bitmap(_imageStream);
        }

        /// <summary>
        /// Sets the image based on a regular image object.
        /// </summary>
        /// <param name="image">The image.</param>
        public void SetImage(Image image)
        {
            // Also clears any old stream, so GetBytes will encode this image instead of returning
            // stale bytes.
            DisposeImage();
            _image = image;
        }

        private void DisposeImage()
        {
            if (_image != null)
            {
                _image.Dispose();
                _image = null;
            }

            if(_imageStream != null)
            {
                _imageStream.Dispose();
                _imageStream = null;
            }
        }

        #region Dispose Pattern

        /// <summary>
        /// Only managed resources are held, so with disposing false nothing is released.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                DisposeImage();
            }
        }
        #endregion

        #region Private Fields
        /// <summary>
        /// Readonly, so the format is fixed at construction and cannot change with SetImage.
        /// </summary>
        private readonly StorableImageFormat _storableImageFormat;
        private Image _image;
        private MemoryStream _imageStream;
        #endregion
    }
}
