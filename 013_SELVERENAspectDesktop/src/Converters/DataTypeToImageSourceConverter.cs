/*
 * Maps a feature attribute, a bare attribute data type or a filter combination type to the
 * relative path of a 16-pixel icon. The input's type is tested in turn, and a value that matches
 * none of the cases returns null. The path is returned as a string, so the binding target must
 * accept or convert one. ConvertBack throws, so only one-way conversion is supported.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Desktop.Converters
{
    public class DataTypeToImageSourceConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // An attribute whose data type has no case here falls through the later type checks,
            // none of which match a FeatureAttribute, and yields null.
            var attribute = value as FeatureAttribute;
            if (attribute != null)
            {
                switch (attribute.DataType)
                {
                    case AttributeDataType.Discreet:
                        // Only a discreet attribute whose attribute type is a pick list gets the
                        // selectable-text icon; other discreet attributes get the plain text icon.
                        if (attribute.AttributeType == AttributeType.DiscreetPickList)
                            return "/Images/Icons/16/Selectable-Text.png";
                        return "/Images/Icons/16/Text (2).png";
                    case AttributeDataType.Integer:
                        return "/Images/Icons/16/Number.png";
                    case AttributeDataType.Decimal:
                        return "/Images/Icons/16/Decimal.png";
                    case AttributeDataType.DateTime:
                        return "/Images/Icons/16/Date-&-Time.png";
                }
            }
            // A bare data type carries no attribute type, so Discreet maps to the plain text icon
            // here.
            if (value is AttributeDataType)
            {
                var type = (AttributeDataType)value;
                switch (type)
                {
                    case AttributeDataType.Discreet:
                        return "/Images/Icons/16/Text (2).png";
                    case AttributeDataType.Integer:
                        return "/Images/Icons/16/Number.png";
                    case AttributeDataType.Decimal:
                        return "/Images/Icons/16/Decimal.png";
                    case AttributeDataType.DateTime:
                        return
                            "/Images/Icons/16/Date-&-Time.png";
                }
            }

            if (value is FilterCombinationType)
            {
                var type = (FilterCombinationType)value;
                switch (type)
                {
                    case FilterCombinationType.And:
                        return "/Images/Icons/16/And.png";
                    case FilterCombinationType.Or:
                        return "/Images/Icons/16/Or.png";
                    // Unlike the data type switches, an unknown combination value throws instead
                    // of returning null.
                    default:
                        throw new ArgumentOutOfRangeException();
                }
            }
            return null;
        }

        public object ConvertBack(object value, Type targetType,
             object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
