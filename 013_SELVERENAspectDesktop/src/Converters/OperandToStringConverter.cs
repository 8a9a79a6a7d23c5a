/*
 * Turns a filter comparison operator into the sentence-case label shown to the user, handling both
 * equality comparisons and string comparisons. Any other non-null value falls back to its ToString
 * text, while null stays null. ConvertBack throws, so the binding must be one-way.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Desktop.Converters
{
    public class OperandToStringConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value == null)
            {
                return null;
            }
            if (value is EqualityFilterComparison)
            {
                var type = (EqualityFilterComparison)value;
                switch (type)
                {
                    case EqualityFilterComparison.Equals:
                        return "Equals";
                    case EqualityFilterComparison.IsGreaterThan:
                        return "Is greater than";
                    case EqualityFilterComparison.IsLessThan:
                        return "Is less than";
                    case EqualityFilterComparison.IsGreaterThanOrEqualTo:
                        return "Is greater than or equal to";
                    case EqualityFilterComparison.IsLessThanOrEqualTo:
                        return "Is less than or equal to";
                    // An undefined equality value throws here, while the icon converter returns
                    // null for the same input.
                    default:
                        throw new ArgumentOutOfRangeException();
                }
            }
            if (value is StringFilterComparison)
            {
                var type = (StringFilterComparison)value;
                switch (type)
                {
                    case StringFilterComparison.IsExactly:
                        return "Is exactly";
                    case StringFilterComparison.Contains:
                        return "Contains";
                    case StringFilterComparison.DoesNotContain:
                        return "Does not contain";
                    case StringFilterComparison.IsNotEmpty:
                        return "Is not empty";
                    case StringFilterComparison.IsEmpty:
                        return "Is empty";
                    case StringFilterComparison.IsNot:
                        return "Is not";
                    // An integer cast to StringFilterComparison that has no named member also
                    // throws here instead of falling through to ToString.
                    default:
                        throw new ArgumentOutOfRangeException();
                }
            }

            // An enum of any other type comes back as its member name, so
            // FilterCombinationType.And gives "And".
            return value.ToString();
        }

        public object ConvertBack(object value, Type targetType,
             object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
