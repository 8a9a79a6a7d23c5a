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
        Geometry,

        // Names the programs use; the image and geometry names stand for the stored types above.
        // Kinds with no storage of their own follow them.
        Text = String,
        Character = String,
        Integer = Int,
        Numeric = Double,
        Float = Double,
        Date = DateTime,
        Jpeg = JpgImage,
        JPEGImageFile = JpgImage,
        Bmp = BmpImage,
        BitmapImageFile = BmpImage,
        Gif = GifImage,
        GIFImageFile = GifImage,
        Png = PngImage,
        PNGImageFile = PngImage,
        GeometryGdb = Geometry,
        Boolean = 9,
        Decimal = 10,
        Image = 11,
        Note = 12,
        List = 13,
        Lookup = List,
        Discreet = List,
        Audio = 14,
        File = 15,
        Header = 16,
        Url = 17,
    }
}
