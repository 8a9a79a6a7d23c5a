using System;

namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// Provides convenience methods for creating featureAttributes.
    /// </summary>
    public static class DataTagFactory
    {
        /// <summary>
        /// Creates a feature attribute given there data type.
        /// </summary>
        /// <param name="attributeDataType">The data type of the object to create.</param>
        /// <param name="name">The name of the featureAttribute.</param>
        /// <param name="fieldType">The type of field this attribute appears in.</param>
        /// <returns>A new IMetaDataTagObject of the specified data type.</returns>
        public static FeatureAttribute CreateDataTag(AttributeDataType attributeDataType, string name, AttributeType fieldType)
        {
            // Every created attribute gets the given field type.
            switch (attributeDataType)
            {
                case AttributeDataType.String:
                return new StringAttribute(name)
                {
                    AttributeType = fieldType
                };

                case AttributeDataType.Int:
                return new IntegerAttribute(name)
                {
                    AttributeType = fieldType
                };

                case AttributeDataType.Double:
                return new DoubleAttribute(name)
                {
                    AttributeType = fieldType
                };

                case AttributeDataType.DateTime:
                return new DateTimeAttribute(name)
                {
                    AttributeType = fieldType
                };

                case AttributeDataType.JpgImage:
                return new JpegImageAttribute(name)
                {
                    AttributeType = fieldType
                };

                case AttributeDataType.BmpImage:
                return new BmpImageAttribute(name)
                {
                    AttributeType = fieldType
                };

                case AttributeDataType.GifImage:
                return new GifImageAttribute(name)
                {
                    AttributeType = fieldType
                };

                case AttributeDataType.PngImage:
                return new PngImageAttribute(name)
                {
                    AttributeType = fieldType
                };

                case AttributeDataType.Geometry:
                return new GeometryAttribute(name)
                {
                    AttributeType = fieldType
                };

                // An unlisted data type gives null rather than an exception, so callers must check
                // the result.
                default:
                return null;
            }
        }

        /// <summary>
        /// Gets the metaDataTagDataType associated with a featureAttribute's type.
        /// </summary>
        /// <param name="metaTagObjectType">The type of the IMetaDataTagObject</param>
        /// <returns>The metaDataTagDataType associated with the data type.</returns>
        public static AttributeDataType GetDataTagDataType(Type metaTagObjectType)
        {
            // Exact type matching: a subclass of a listed attribute type is not recognized and
            // falls through to the exception.
            if (metaTagObjectType == typeof(StringAttribute)) { return AttributeDataType.String; }
            if (metaTagObjectType == typeof(IntegerAttribute)) { return AttributeDataType.Int; }
            if (metaTagObjectType == typeof(DoubleAttribute)) { return AttributeDataType.Double; }
            if (metaTagObjectType == typeof(DateTimeAttribute)) { return AttributeDataType.DateTime; }
            if (metaTagObjectType == typeof(PngImageAttribute)) { return AttributeDataType.PngImage; }
            if (metaTagObjectType == typeof(BmpImageAttribute)) { return AttributeDataType.BmpImage; }
            if (metaTagObjectType == typeof(GifImageAttribute)) { return AttributeDataType.GifImage; }
            if (metaTagObjectType == typeof(JpegImageAttribute)) { return AttributeDataType.JpgImage; }
            if (metaTagObjectType == typeof(GeometryAttribute)) { return AttributeDataType.Geometry; }

            // Unlike CreateDataTag, an unknown type throws here instead of returning a default.
            throw new InvalidOperationException("Unsupported meta tag type.");
        }
    }
}
