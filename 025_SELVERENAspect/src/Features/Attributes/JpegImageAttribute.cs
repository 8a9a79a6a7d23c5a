using System.Drawing.Imaging;

namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// Represents an image in JPEG format.
    /// </summary>
    public sealed class JpegImageAttribute : ImageAttribute
    {
        /// <summary>
        /// DataType is set after the base constructor so that it reads JpgImage for this class.
        /// </summary>
        public JpegImageAttribute(string name) : base(name, ImageFormat.Jpeg)
        {
            DataType = AttributeDataType.JpgImage;
        }

        /// <summary>
        /// Creates a new image data tag from a file on disk.
        /// </summary>
        /// <param name="name">The name of the image data tag to create.</param>
        /// <param name="filePath">The path to the JPG image file.</param>
        public JpegImageAttribute(string name, string filePath) : base(name, filePath, ImageFormat.Jpeg)
        {
            // Set here as well because this constructor does not go through the other one.
            DataType = AttributeDataType.JpgImage;
        }
    }
}
