/*
 * Translates between AttributeDataType values and the concrete FeatureAttribute subclasses.
 * CreateDataTag builds an empty attribute of the matching class and stamps the given AttributeType
 * on it, and GetDataTagDataType maps a class back to its data type. The two mappings cover the
 * same nine types, so a data type sent through one and back comes out unchanged.
 */
using System;

namespace SELVEREN.Aspect.Features.Attributes
{
    public static class DataTagFactory
    {
        public static FeatureAttribute CreateDataTag(
            AttributeDataType attributeDataType, 
            string name, AttributeType fieldType)
        {
            switch (attributeDataType)
            {
                case AttributeDataType.String:
                    // The object initializer runs after the constructor, so the given field type
                    // overrides any AttributeType the constructor set.
                    return new StringAttribute(name) { AttributeType = fieldType };
                case AttributeDataType.Int:
                    return new IntegerAttribute(name) { AttributeType = fieldType };
                case AttributeDataType.Double:
                    return new DoubleAttribute(name) { AttributeType = fieldType };
                case AttributeDataType.DateTime:
                    return new DateTimeAttribute(name) { AttributeType = fieldType };
                case AttributeDataType.JpgImage:
                    return new JpegImageAttribute(name) { AttributeType = fieldType };
                case AttributeDataType.BmpImage:
                    return new BmpImageAttribute(name) { AttributeType = fieldType };
                case AttributeDataType.GifImage:
                    return new GifImageAttribute(name) { AttributeType = fieldType };
                case AttributeDataType.PngImage:
                    return new PngImageAttribute(name) { AttributeType = fieldType };
                case AttributeDataType.Geometry:
                    return new GeometryAttribute(name) { AttributeType = fieldType };
                // A data type outside the nine listed yields null rather than an exception, so
                // callers must check the result.
                default:
                    return null;
            }
        }

        public static AttributeDataType GetDataTagDataType(Type metaTagObjectType)
        {
            // Matching is by exact Type equality, so a subclass of one of these attribute classes
            // is not recognized and reaches the exception below.
            if (metaTagObjectType == typeof(StringAttribute))
                return AttributeDataType.String;
            if (metaTagObjectType == typeof(IntegerAttribute))
                return AttributeDataType.Int;
            if (metaTagObjectType == typeof(DoubleAttribute))
                return AttributeDataType.Double;
            if (metaTagObjectType == typeof(DateTimeAttribute))
                return AttributeDataType.DateTime;
            if (metaTagObjectType == typeof(PngImageAttribute))
                return AttributeDataType.PngImage;
            if (metaTagObjectType == typeof(BmpImageAttribute))
                return AttributeDataType.BmpImage;
            if (metaTagObjectType == typeof(GifImageAttribute))
                return AttributeDataType.GifImage;
            if (metaTagObjectType == typeof(JpegImageAttribute))
                return AttributeDataType.JpgImage;
            if (metaTagObjectType == typeof(GeometryAttribute))
                return AttributeDataType.Geometry;

            // Unlike CreateDataTag, an unknown input here throws instead of returning a default.
            throw new InvalidOperationException("Unsupported meta tag type.");
        }
    }
}
