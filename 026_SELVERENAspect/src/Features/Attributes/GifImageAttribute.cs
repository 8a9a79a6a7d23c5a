/*
 * An image attribute fixed to GIF: both constructors pass ImageFormat.Gif to the base and tag the
 * data type as GifImage.
 */
using System.Drawing.Imaging;

namespace SELVEREN.Aspect.Features.Attributes
{
    public sealed class GifImageAttribute : ImageAttribute
    {
        public GifImageAttribute(string name)
            : base(name, ImageFormat.Gif)
        {
            DataType = AttributeDataType.GifImage;
        }

        public GifImageAttribute(string name, string filePath)
            : base(name, filePath, ImageFormat.Gif)
        {
            DataType = AttributeDataType.GifImage;
        }
    }
}
