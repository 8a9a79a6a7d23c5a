/*
 * An image attribute fixed to the BMP format: both constructors, one with only a name and one also
 * with a file path, pass ImageFormat.Bmp to the base and set the data type to BmpImage.
 */
using System.Drawing.Imaging;

namespace SELVEREN.Aspect.Features.Attributes
{
    public sealed class BmpImageAttribute : ImageAttribute
    {
        public BmpImageAttribute(string name)
            : base(name, ImageFormat.Bmp)
        {
            DataType = AttributeDataType.BmpImage;
        }

        public BmpImageAttribute(string name, string filePath)
            : base(name, filePath, ImageFormat.Bmp)
        {
            DataType = AttributeDataType.BmpImage;
        }
    }
}
