namespace SELVEREN.Aspect.Features.Attributes
{
    using System.Drawing.Imaging;

    /// <summary>
    /// An ImageInformation that represents a bitmap image.
    /// </summary>
    public sealed class BmpImageAttribute : ImageAttribute
    {
        /// <summary>
        /// Initializes a new instance of the ImageInformation class.
        /// </summary>
        /// <param name="name">The ImageInformation name.</param>
        public BmpImageAttribute(string name)
            : base(name, ImageFormat.Bmp)
        {
            // DataType is set after the base constructor runs, so it overrides whatever the base
            // assigned.
            DataType = AttributeDataType.BmpImage;
        }

        /// <summary>
        /// Initializes a new instance of the ImageInformation class.
        /// </summary>
        /// <param name="name">The ImageInformation name</param>
        /// <param name="filePath">The fully qualified file path to the ImageInformation on disk.</param>
        public BmpImageAttribute(string name, string filePath)
            : base(name, filePath, ImageFormat.Bmp)
        {
            DataType = AttributeDataType.BmpImage;
        }
    }
}
