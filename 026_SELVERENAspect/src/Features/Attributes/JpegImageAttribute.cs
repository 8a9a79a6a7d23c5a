/*
 * JPEG flavor of ImageAttribute: both constructors pass ImageFormat.Jpeg to the base class and
 * then set DataType to JpgImage, with or without a file path.
 */
namespace SELVEREN.Aspect.Features.Attributes
{
    public sealed class JpegImageAttribute : ImageAttribute
    {
        #region Constructors

        public JpegImageAttribute(string name)
            : base(name, System.Drawing.Imaging.ImageFormat.Jpeg)
        {
            DataType = AttributeDataType.JpgImage;
        }

        public JpegImageAttribute(string name, string filePath)
            : base(name, filePath, System.Drawing.Imaging.ImageFormat.Jpeg)
        {
            DataType = AttributeDataType.JpgImage;
        }

        #endregion
    }
}
