/*
 * Attribute holding an optional date and time. SetValue accepts only a DateTime and clears the
 * value for anything else, and equality adds the value to the base comparison.
 */
using System;

namespace SELVEREN.Aspect.Features.Attributes
{
    public class DateTimeAttribute : FeatureAttribute
    {
        public DateTimeAttribute(string name)
            : base(name)
        {
            // Both constructors tag the attribute as DateTime after the base constructor has run.
            DataType = AttributeDataType.DateTime;
        }

        public DateTimeAttribute(string name, DateTime value)
            : base(name, value)
        {
            DataType = AttributeDataType.DateTime;
        }

        public DateTime? Value { get; set; }

        public override object GetValue()
        {
            return Value;
        }

        protected override object GetCleanCopy()
        {
            return Value == null ? null : DeepClone(Value);
        }

        protected override void SetValue(object value)
        {
            // Any other type, such as a string holding a date, clears the value to null instead of
            // being parsed.
            if (value != null && value is DateTime)
            {
                Value = (DateTime) value;
            }
            else
            {
                Value = null;
            }
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj))
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // Only exact DateTimeAttribute instances compare, so a subclass instance is never
            // equal to this one.
            if (obj.GetType() != typeof (DateTimeAttribute))
            {
                return false;
            }

            return Equals((DateTimeAttribute) obj);
        }

        public bool Equals(DateTimeAttribute other)
        {
            if (ReferenceEquals(null, other))
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            if (base.Equals(other))
            {
                // Nullable Equals treats two empty values as equal, so two attributes without a
                // value that pass the base check match.
                return other.Value.Equals(Value);
            }

            return false;
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // An empty value hashes to 0, and * binds tighter than ^, so the result is (base
                // hash * 397) XOR the value's hash.
                return base.GetHashCode()*397 ^ Value.GetHashCode();
            }
        }

        public static bool operator ==(DateTimeAttribute left, DateTimeAttribute right)
        {
            return Equals(left, right);
        }

        public static bool operator !=(DateTimeAttribute left, DateTimeAttribute right)
        {
            return !Equals(left, right);
        }
    }
}
