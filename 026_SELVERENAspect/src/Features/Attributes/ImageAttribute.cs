namespace SELVEREN.Aspect.Features.Attributes
{
    using System;
    using System.Drawing;
    using System.Drawing.Imaging;
    using System.IO;
    using SELVEREN.Common.Storage;
    using OpenNETCF.Drawing.Imaging;

    /// <summary>
    /// Base for image attributes whose bytes live in a private temporary file; disposing deletes
    /// that file, so callers must dispose each instance.
    /// </summary>
    public abstract class ImageAttribute : BinaryAttribute, IDisposable
    {
        private readonly ImageFormat _imageFormat;
        private Image _image;
        private bool _fromStorage;

        /// <summary>
        /// Initializes a new instance of the <see cref="ImageAttribute"/> class.
        /// </summary>
        /// <param name="name">The name.</param>
        /// <param name="imageFormat">The image format.</param>
        protected ImageAttribute(string name, ImageFormat imageFormat)
            : base(name)
        {
            var pathEx = new PathEx();
            // The file is only named here, not created, so Exists stays false and Value stays null
            // until an image is set or loaded.
            FilePath = pathEx.Combine(pathEx.GetTempPath(), pathEx.GetRandomFileName());
            _imageFormat = imageFormat;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ImageAttribute"/> class.
        /// </summary>
        /// <param name="name">The name.</param>
        /// <param name="filePath">The file path.</param>
        /// <param name="imageFormat">The image format.</param>
        protected ImageAttribute(string name, string filePath, ImageFormat imageFormat)
            : base(name)
        {
            if (string.IsNullOrEmpty(filePath))
            {
                throw new ArgumentNullException("filePath");
            }

            // Checked up front so a bad path fails with a clear argument error rather than inside
            // File.Copy.
            if (!File.Exists(filePath))
            {
                throw new ArgumentException("The file does not exist.", "filePath");
            }

            var pathEx = new PathEx();
            string tempPath = pathEx.GetTempPath();
            FilePath = pathEx.Combine(tempPath, pathEx.GetRandomFileName());
            // Works on a private copy, so disposing this attribute deletes the copy and never the
            // caller's file.
            File.Copy(filePath, FilePath);

            using (var fileStream = new FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                IImagingFactory imgFactory = new ImagingFactoryClass();
                using (var stream = new StreamOnFile(fileStream))
                {
                    IImage img;
                    // Only the header is read to get the dimensions; the full bitmap is decoded
                    // later, on first access to Value.
                    imgFactory.CreateImageFromStream(stream, out img);
                    ImageInfo imgInfo;
                    img.GetImageInfo(out imgInfo);
                    Width = (int)imgInfo.Width;
                    Height = (int)imgInfo.Height;
                }
            }

            _imageFormat = imageFormat;
        }

        protected override object GetCleanCopy()
        {
            return new byte[0];
        }

        /// <summary>
        /// Gets whether the image exists or not.
        /// </summary>
        public bool Exists
        {
            get { return !string.IsNullOrEmpty(FilePath) && File.Exists(FilePath); }
        }

        /// <summary>
        /// Gets the image for this instance
        /// </summary>
        public Image Value
        {
            get
            {
                // The decoded bitmap is cached and reused until DisposeImage runs; with no file on
                // disk, the image given to SetValue is returned instead.
                return File.Exists(FilePath)
                           ? _image ?? (_image = new Bitmap(FilePath))
                           : _image;
            }
        }

        /// <summary>
        /// Gets the width.
        /// </summary>
        /// <value>The width.</value>
        public int Width { get; private set; }

        /// <summary>
        /// Gets the height.
        /// </summary>
        /// <value>The height.</value>
        public int Height { get; private set; }

        /// <summary>
        /// Gets the thumbnail.
        /// </summary>
        /// <param name="size">The size.</param>
        /// <returns></returns>
        public Image GetThumbnail(Size size)
        {
            // Throws if the temporary file has not been written yet; check Exists first.
            using (var fileStream = new FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                IBitmapImage thumbnail = ImageUtils.CreateThumbnail(fileStream, size);
                return ImageUtils.IBitmapImageToBitmap(thumbnail);
            }
        }

        /// <summary>
        /// Gets the chunker for value.
        /// </summary>
        /// <returns></returns>
        public override IBinaryChunker GetChunkerForValue()
        {
            // With no file, an empty chunker is returned so storage writes no image bytes instead
            // of failing.
            if (!File.Exists(FilePath))
                return GetChunkerForByteArray(null);
            return new FileBinaryChunker(FilePath);
        }

        /// <summary>
        /// Sets the value using chunker.
        /// </summary>
        /// <param name="chunker">The chunker.</param>
        public override void SetValueFromChunker(IBinaryChunker chunker)
        {
            // Drops the cached bitmap so Value re-reads the file after it is rewritten.
            DisposeImage();

            // Create truncates any existing file, so no bytes of the old image remain.
            using (var fileStream = new FileStream(FilePath, FileMode.Create, FileAccess.Write, FileShare.Read))
            {
                var bytes = new byte[ChunkSize];
                int count = chunker.FillNextChunk(bytes);
                while (count > 0)
                {
                    fileStream.Write(bytes, 0, count);
                    count = chunker.FillNextChunk(bytes);
                }
            }

            // Dimensions are refreshed from the bytes just written, since they may describe a
            // different image.
            using (var fileStream = new FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                IImagingFactory imgFactory = new ImagingFactoryClass();
                using (var stream = new StreamOnFile(fileStream))
                {
                    IImage img;
                    imgFactory.CreateImageFromStream(stream, out img);
                    ImageInfo imgInfo;
                    img.GetImageInfo(out imgInfo);
                    Width = (int)imgInfo.Width;
                    Height = (int)imgInfo.Height;
                }
            }

            // Data just loaded from storage counts as unchanged.
            _fromStorage = true;
        }

        /// <summary>
        /// Gets the raw value.
        /// </summary>
        /// <returns></returns>
        public override object GetValue()
        {
            return Value;
        }

        /// <summary>
        /// Sets the value.
        /// </summary>
        /// <param name="value">The value.</param>
        protected override void SetValue(object value)
        {
            // Anything that is not an Image is ignored. The image is written to FilePath and the
            // attribute is marked as changed.
            var image = value as Image;
            if (image != null)
            {
                if (!ReferenceEquals(image, _image))
                    DisposeImage();
                _image = image;
                image.Save(FilePath, _imageFormat);
                Width = image.Width;
                Height = image.Height;
                _fromStorage = false;
            }
        }

        /// <summary>
        /// Gets the path of the image file.
        /// </summary>
        /// <value>The path.</value>
        public string FilePath { get; private set; }

        private void DisposeImage()
        {
            if (_image != null)
            {
                _image.Dispose();
                _image = null;
            }
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources
        /// </summary>
        /// <param name="disposing">
        ///   <c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only
        ///   unmanaged resources.
        /// </param>
        protected virtual void Dispose(bool disposing)
        {
            // Deletes the temporary file, so a later Value or Save sees only an image set in
            // memory.
            DisposeImage();
            if (File.Exists(FilePath))
            {
                File.Delete(FilePath);
            }
        }

        /// <summary>
        /// Makes this field "clean".
        /// </summary>
        public override void MakeClean()
        {
            _fromStorage = true;
        }

        /// <summary>
        /// Returns whether the value has been changed.
        /// </summary>
        public override bool IsDirty
        {
            get { return !_fromStorage; }
        }

        /// <summary>
        /// Saves this image to the specified filepath.
        /// </summary>
        /// <param name="filepath">The filepath.</param>
        /// <param name="overwrite">if set to <c>true</c> [overwrite].</param>
        /// <exception cref="InvalidOperationException">No image found to save</exception>
        public void Save(string filepath, bool overwrite)
        {
            // Prefers a byte copy of the stored file; re-encoding with the attribute's format
            // happens only when the image exists just in memory.
            if (File.Exists(FilePath))
            {
                File.Copy(FilePath, filepath, overwrite);
            }
            else if (Value != null)
            {
                Value.Save(filepath, _imageFormat);
            }
            else
            {
                throw new InvalidOperationException("No image found to save");
            }
        }
    }
}
