namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// The kind of data in an attribute.
    /// </summary>
    public enum AttributeDataType
    {
        /// <summary>
        /// Textual data.
        /// </summary>
        String,

        /// <summary>
        /// Integer numeric data.
        /// </summary>
        Int,

        /// <summary>
        /// A number with a decimal part.
        /// </summary>
        Double,

        /// <summary>
        /// Date and time.
        /// </summary>
        DateTime,

        /// <summary>
        /// A JPG image.
        /// </summary>
        JpgImage,

        /// <summary>
        /// A BMP image.
        /// </summary>
        BmpImage,

        /// <summary>
        /// A GIF image.
        /// </summary>
        GifImage,

        /// <summary>
        /// A PNG image.
        /// </summary>
        PngImage,

        /// <summary>
        /// Represents a location on the map.
        /// </summary>
        Geometry
    }
}
