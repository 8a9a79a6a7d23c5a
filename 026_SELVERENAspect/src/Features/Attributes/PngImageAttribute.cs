namespace SELVEREN.Aspect.Features.Attributes
{
    using System.Drawing.Imaging;

    /// <summary>
    /// PngImageAttribute is an Image Attribute that will store the Image in a Png Image Format.
    /// </summary>
    public sealed class PngImageAttribute : ImageAttribute
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PngImageAttribute"/> class.
        /// </summary>
        /// <param name="name">The name of the attribute.</param>
        public PngImageAttribute(string name)
            : base(name, ImageFormat.Png)
        {
            // The data type decides which storage table holds the attribute.
            DataType = AttributeDataType.PngImage;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PngImageAttribute"/> class.
        /// </summary>
        /// <param name="name">The name of the attribute.</param>
        /// <param name="filePath">The file path.</param>
        public PngImageAttribute(string name, string filePath)
            : base(name, filePath, ImageFormat.Png)
        {
            // filePath must name an existing file; it is copied to a temporary file, and the
            // original is left untouched.
            DataType = AttributeDataType.PngImage;
        }
    }
}
