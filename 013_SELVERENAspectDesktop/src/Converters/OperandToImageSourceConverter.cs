/*
 * Picks a 16-pixel icon path for a filter comparison operator, which may be either an equality
 * comparison or a string comparison. Null input, other types and enum values without a case all
 * give null, so the binding gets no image rather than an exception. ConvertBack throws, so the
 * binding must be one-way.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Desktop.Converters
{
    public class OperandToImageSourceConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value == null)
            {
                return null;
            }
            // Equals shares the Is-Exactly icon with the string comparison IsExactly, so the two
            // operator kinds show the same picture.
            if (value is EqualityFilterComparison)
            {
                var type = (EqualityFilterComparison)value;
                switch (type)
                {
                    case EqualityFilterComparison.Equals:
                        return "/Images/Icons/16/Is-Exactly.png";
                    case EqualityFilterComparison.IsGreaterThan:
                        return "/Images/Icons/16/Greater-Than.png";
                    case EqualityFilterComparison.IsLessThan:
                        return "/Images/Icons/16/Less-Than.png";
                    case EqualityFilterComparison.IsGreaterThanOrEqualTo:
                        return "/Images/Icons/16/Greater-Than-or-Equal.png";
                    case EqualityFilterComparison.IsLessThanOrEqualTo:
                        return "/Images/Icons/16/Less-Than-or-Equal.png";
                }
            }
            if (value is StringFilterComparison)
            {
                var type = (StringFilterComparison)value;
                switch (type)
                {
                    case StringFilterComparison.IsExactly:
                        return "/Images/Icons/16/Is-Exactly.png";
                    case StringFilterComparison.Contains:
                        return "/Images/Icons/16/Contains.png";
                    case StringFilterComparison.DoesNotContain:
                        return "/Images/Icons/16/Does-Not-Contain.png";
                    // IsNotEmpty and IsEmpty use the null icons, so emptiness is shown in the same
                    // way as a missing value.
                    case StringFilterComparison.IsNotEmpty:
                        return "/Images/Icons/16/Is-Not-Null.png";
                    case StringFilterComparison.IsEmpty:
                        return "/Images/Icons/16/Null.png";
                    case StringFilterComparison.IsNot:
                        return "/Images/Icons/16/Does-Not-Equal.png";
                }
            }

            // Reached for any other type and for values of these two enums that have no case
            // above.
            return null;
        }

        public object ConvertBack(object value, Type targetType,
             object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
