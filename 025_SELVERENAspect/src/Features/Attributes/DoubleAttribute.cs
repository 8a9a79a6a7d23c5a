/*
 * Holds a nullable double attribute value and converts an untyped object into it. SetValue accepts
 * null, a boxed double, or a string parsed by double.Parse; anything else, including a boxed int
 * or an unparsable string, leaves the value null. Equality combines the base class comparison with
 * the value.
 */
using System;
using SELVEREN.Common;

namespace SELVEREN.Aspect.Features.Attributes
{
    public class DoubleAttribute : FeatureAttribute
    {
        public DoubleAttribute(string name)
            : base(name)
        {
            // DataType is assigned after the base constructor has run, so this assignment is the
            // one that stays.
            DataType = AttributeDataType.Double;
        }

        public DoubleAttribute(string name, double value)
            : base(name, value)
        {
            DataType = AttributeDataType.Double;
        }

        public double? Value { get; set; }

        public override object GetValue()
        {
            return Value;
        }

        protected override object GetCleanCopy()
        {
            return DeepClone(Value);
        }

        protected override void SetValue(object value)
        {
            if (value == null)
            {
                Value = null;
                return;
            }

            // Only a boxed double matches here. A boxed int 5 fails this test, is not a string,
            // and so ends with Value set to null.
            if (value is double)
            {
                Value = (double)value;
                return;
            }

            if (value is string)
            {
                try
                {
                    // double.Parse uses the current culture, so "1.5" gives 1.5 only where '.' is
                    // the decimal separator; a FormatException clears the value instead of
                    // escaping.
                    Value = double.Parse(value as string);
                }
                catch (FormatException)
                {
                    Value = null;
                }
            }
            else
                Value = null;
        }

        #region Equality Members

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            // The type must match exactly, so an instance of a subclass is never equal to a
            // DoubleAttribute.
            if (obj.GetType() != typeof(DoubleAttribute)) return false;
            return Equals((DoubleAttribute)obj);
        }

        public bool Equals(DoubleAttribute other)
        {
            if (ReferenceEquals(null, other)) return false;
            if (ReferenceEquals(this, other)) return true;
            // Nullable Equals treats two null values as equal, but null and 0.0 as different.
            if (base.Equals(other))
                return other.Value.Equals(Value);

            return false;
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // The base hash is multiplied by 397 before the XOR so the two hashes mix; a null
                // Value hashes to 0.
                return (base.GetHashCode() * 397) ^ Value.GetHashCode();
            }
        }

        public static bool operator ==(DoubleAttribute left, DoubleAttribute right)
        {
            // This calls the static object.Equals, which handles a null on either side before it
            // dispatches to the overridden Equals.
            return Equals(left, right);
        }

        public static bool operator !=(DoubleAttribute left, DoubleAttribute right)
        {
            return !Equals(left, right);
        }

        #endregion
    }
}
