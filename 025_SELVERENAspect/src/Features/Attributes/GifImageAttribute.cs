using System;
using System.Drawing.Imaging;

namespace SELVEREN.Aspect.Features.Attributes {

    /// <summary>Stores a GIF image.</summary>
    public sealed class GifImageAttribute : ImageAttribute {
        /// <summary>Initializes a new instance of the <see cref="GifImageAttribute">GifImageAttribute</see> class.</summary>
        /// <param name="name">The name.</param>
        public GifImageAttribute(string name) : base(name, ImageFormat.Gif) {
            // The base constructor receives the GIF format, but the data type tag is set here so
            // storage code can tell this attribute apart from other image attributes.
            DataType = AttributeDataType.GifImage;
        }

        /// <summary>Initializes a new instance of the <see cref="GifImageAttribute">GifImageAttribute</see> class.</summary>
        /// <param name="name">The name.</param>
        /// <param name="filePath">
        ///     Full path to the file containing the image.
        ///     <para>If the file does not exist, a <see cref="ArgumentException"/> exception will be thrown</para>
        /// </param>
        public GifImageAttribute(string name, string filePath) : base(name, filePath, ImageFormat.Gif) {
            // The same tag is set in both constructors, so either way of building the attribute
            // stores as a GIF image.
            DataType = AttributeDataType.GifImage;
        }
    }
}
