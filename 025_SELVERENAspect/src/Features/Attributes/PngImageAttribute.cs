using System.Drawing.Imaging;

namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// A display friendly image.
    /// </summary>
    public sealed class PngImageAttribute : ImageAttribute
    {
        /// <summary>
        /// Creates a PNG image attribute defined by the given name.
        /// </summary>
        /// <param name="name">The attribute name.</param>
        public PngImageAttribute(string name) : base(name, ImageFormat.Png)
        {
            // The data type is set after the base constructor runs, so it is unset while the base
            // constructors execute.
            DataType = AttributeDataType.PngImage;
        }

        /// <summary>
        /// Creates a PNG image attribute defined by the given name with the given image value.
        /// </summary>
        /// <param name="name">The attribute name.</param>
        /// <param name="filePath">The file path of the image file.</param>
        public PngImageAttribute(string name, string filePath) : base(name, filePath, ImageFormat.Png)
        {
            DataType = AttributeDataType.PngImage;
        }
    }
}
