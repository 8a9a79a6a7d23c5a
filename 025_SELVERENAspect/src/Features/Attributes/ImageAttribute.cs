/*
 * Holds an image attribute's value in its own temporary file, with a lazily loaded Bitmap cached
 * over it. A value arrives either as an Image, which SetValue encodes in the chosen format and
 * writes to the file, or as chunks from an IBinaryChunker written to the same file, and
 * GetChunkerForValue streams the file back out. Dirty state is a flag rather than a comparison
 * with saved data. The cached bitmap is disposed before the file is overwritten or deleted.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.Features.Attributes
{
    public abstract class ImageAttribute : BinaryAttribute, IDisposable
    {
        public string FilePath { get; private set; }

        /// <summary>
        /// _fromStorage is the inverse of IsDirty; it starts false, so a new attribute reports
        /// dirty.
        /// </summary>
        private readonly ImageFormat _imageFormat;
        private Image _image;
        private bool _fromStorage;

        /// <summary>
        /// Creates an image attribute.
        /// </summary>
        /// <param name="name">The name of the column/property that 
        /// this image attribute will represent.</param>
        protected ImageAttribute(string name, ImageFormat imageFormat) : base(name)
        {
            var pathHelper = new PathEx();

            // A random temp name gives each attribute its own file, which is only created once a
            // value is written.
            FilePath = pathHelper.Combine(pathHelper.GetTempPath(), pathHelper.GetRandomFileName());

            _imageFormat = imageFormat;
        }

        /// <summary>
        /// Creates an Image atttribute.
        /// </summary>
        /// <param name="name">The name of the column/property that 
        /// this image attribute will represent.</param>
        /// <param name="filePath">The path to the image or null if no image.</param>
        /// <param name="imageFormat">The format of the image.</param>
        protected ImageAttribute(string name, string filePath, ImageFormat imageFormat)
            : base(name)
        {
            if (string.IsNullOrEmpty(filePath))
            {
                throw new ArgumentNullException("filePath");
            }

            // The source is copied rather than used in place, so later writes, and Dispose
            // deleting FilePath, leave the caller's file alone.
            if (!File.Exists(filePath))
            {
                throw new ArgumentException("The file does not exist.", "filePath");
            }

            var pathHelper = new PathEx();

            var tempPath = pathHelper.GetTempPath();

            FilePath = pathHelper.Combine(tempPath, pathHelper.GetRandomFileName());

            File.Copy(filePath, FilePath);

            _imageFormat = imageFormat;
        }

        /// <summary>
        /// Draws the image onto a white maxSize bitmap, scaled by the smaller of the two ratios and
        /// centered, saves it to a new temp file and returns that path; an empty string means there
        /// is no image file. Dispose deletes only FilePath, not the thumbnail.
        /// </summary>
        public string CreateThumbnail(Size maxSize)
        {
            if (!Exists)
            {
                return string.Empty;
            }

            using (var image = Image.FromFile(FilePath))
            {
                var pathHelper = new PathEx();
                var tempPath = pathHelper.GetTempPath();
                var thumbnailPath = pathHelper.Combine(tempPath, pathHelper.GetRandomFileName());
                using (var thumbnail = new Bitmap(maxSize.Width, maxSize.Height))
                {
                    using (var graphics = Graphics.FromImage(thumbnail))
                    {
                        graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
                        graphics.SmoothingMode = SmoothingMode.HighQuality;
                        graphics.PixelOffsetMode = PixelOffsetMode.HighQuality;
                        graphics.CompositingQuality = CompositingQuality.HighQuality;

                        var widthRatio = (double)maxSize.Width / image.Width;
                        var heightRatio = (double)maxSize.Height / image.Height;
                        var ratio = widthRatio < heightRatio ? widthRatio : heightRatio;
                        var height = Convert.ToInt32(image.Height * ratio);
                        var width = Convert.ToInt32(image.Width * ratio);
                        // Example: a 400x200 image in 100x100 gives ratios 0.25 and 0.5, so ratio
                        // 0.25 and a 100x50 draw at x 0, y 25, with white bands above and below.
                        var x = Convert.ToInt32((maxSize.Width - (image.Width * ratio)) / 2);
                        var y = Convert.ToInt32((maxSize.Height - (image.Height * ratio)) / 2);

                        graphics.Clear(Color.White);
                        graphics.DrawImage(image,
                                           x,
                                           y,
                                           width,
                                           height);

                        var encoders = ImageCodecInfo.GetImageEncoders();
                        var encoderParameters = new EncoderParameters(1);
                        encoderParameters.Param[0] = new EncoderParameter(Encoder.Quality, 100L);
                        thumbnail.Save(thumbnailPath, encoders[1], encoderParameters);
                    }
                }

                return thumbnailPath;
            }
        }

        /// <summary>
        /// IsDirty reads _fromStorage instead of comparing with SavedData, so the saved copy is
        /// only an empty array.
        /// </summary>
        protected override object GetCleanCopy()
        {
            return new byte[0];
        }

        #region Public Properties

        public bool Exists
        {
            get { return !string.IsNullOrEmpty(FilePath) && File.Exists(FilePath); }
        }

        public Image Value
        {
            get
            {
                if (File.Exists(FilePath))
                {
                    return _image ?? (_image = new Bitmap(FilePath));
                }

                // If the file is gone, any image still cached is returned.
                return _image;
            }
        }
        #endregion

        #region IBinaryTransfer Members

        /// <summary>
        /// Gets a chunker to read from the local value.
        /// </summary>
        /// <returns>A chunker to read the local value.</returns>
        public override IBinaryChunker GetChunkerForValue()
        {
            // When the file is missing, a byte-array chunker over null is returned instead of a
            // file chunker.
            return !File.Exists(FilePath) ? GetChunkerForByteArray(null) : new FileBinaryChunker(FilePath);
        }

        /// <summary>
        /// Initiates a receive of the value from another environment.
        /// </summary>
        /// <param name="chunker">Byte array representing the value from the other environment.</param>
        public override void SetValueFromChunker(IBinaryChunker chunker)
        {
            // The bitmap is released first, as in SetValue, and FileMode.Create then truncates
            // earlier content; the loop writes pieces of up to ChunkSize bytes until the chunker
            // returns 0 or less.
            DisposeImage();
            using (var fileStream = new FileStream(FilePath, FileMode.Create, FileAccess.Write, FileShare.Read))
            {
                var buffer = new byte[ChunkSize];
                var len = chunker.FillNextChunk(buffer);
                while (len > 0)
                {
                    fileStream.Write(buffer, 0, len);
                    len = chunker.FillNextChunk(buffer);
                }
            }

            // Data received by chunks counts as stored, so IsDirty becomes false.
            _fromStorage = true;
        }

        #endregion

        public override object GetValue()
        {
            return Value;
        }

        /// <summary>
        /// Only an Image changes anything: null or any other type, including the empty array from
        /// GetCleanCopy that Revert passes, leaves the file and flag as they were.
        /// </summary>
        protected override void SetValue(object value)
        {
            var image = value as Image;
            if (image != null)
            {
                using (var stream = new MemoryStream())
                {
                    image.Save(stream, _imageFormat);
                    // The cached bitmap holds the file open, so it is released before the write.
                    DisposeImage();
                    File.WriteAllBytes(FilePath, stream.ToArray());
                }

                _fromStorage = false;
            }
        }

        /// <summary>
        /// Disposes the cached image.
        /// </summary>
        void DisposeImage()
        {
            if (_image != null)
            {
                _image.Dispose();
                _image = null;
            }
        }

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposing flag is not consulted: the bitmap is released, then the temp file is
        /// deleted if present.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            DisposeImage();

            if (File.Exists(FilePath))
            {
                File.Delete(FilePath);
            }
        }

        #endregion

        // Images are never dirty after they are in storage
        public override void MakeClean()
        {
            _fromStorage = true;
        }

        /// <summary>
        /// True from construction until MakeClean or a chunked load, and again after each SetValue
        /// with an Image.
        /// </summary>
        public override bool IsDirty
        {
            get
            {
                return !_fromStorage;
            }
        }

        /// <summary>
        /// Copies the temp file when it exists, and File.Copy throws if the target exists and
        /// overwrite is false; otherwise it re-encodes a still-cached image, and with neither it
        /// throws.
        /// </summary>
        public void Save(string filepath, bool overwrite)
        {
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
