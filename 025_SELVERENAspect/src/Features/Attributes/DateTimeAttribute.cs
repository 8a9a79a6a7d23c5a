/*
 * Feature attribute that holds an optional date and time. Both constructors tag it with the
 * DateTime data type, and it compares by value.
 */
namespace SELVEREN.Aspect.Features.Attributes
{
    public class DateTimeAttribute : FeatureAttribute
    {
        public DateTimeAttribute(string name)
            : base(name)
        {
            DataType = AttributeDataType.DateTime;
        }

        public DateTimeAttribute(string name, System.DateTime value)
            : base(name, value)
        {
            DataType = AttributeDataType.DateTime;
        }

        public System.DateTime? Value { get; set; }

        public override object GetValue()
        {
            return Value;
        }

        /// <summary>
        /// Returns null for an unset value instead of passing it to DeepClone.
        /// </summary>
        protected override object GetCleanCopy()
        {
            if (Value == null)
                return null;

            return DeepClone(Value);
        }

        protected override void SetValue(object value)
        {
            // Any input that is not a boxed DateTime, such as a date written as a string, leaves
            // Value null instead of being converted.
            if (value == null || !(value is System.DateTime))
                Value = null;
            else
                Value = (System.DateTime)value;
        }

        public override bool Equals(object obj)
        {
            if (System.Object.ReferenceEquals(null, obj)) return false;
            if (System.Object.ReferenceEquals(this, obj)) return true;
            // Because of the exact-type check, an instance of any subclass never equals a
            // DateTimeAttribute.
            if (obj.GetType() != typeof(DateTimeAttribute)) return false;
            return Equals((DateTimeAttribute)obj);
        }

        public bool Equals(DateTimeAttribute other)
        {
            if (System.Object.ReferenceEquals(null, other)) return false;
            if (System.Object.ReferenceEquals(this, other)) return true;
            // Comparing the nullable values makes two unset attributes equal, while an unset value
            // and a set value differ.
            return base.Equals(other) && other.Value.Equals(Value);
        }

        public override int GetHashCode()
        {
            // Hashing a null Nullable<DateTime> yields 0, so for an unset attribute only the base
            // hash is mixed.
            return (base.GetHashCode() * 397) ^ Value.GetHashCode();
        }

        public static bool operator ==(DateTimeAttribute left, DateTimeAttribute right)
        {
            return System.Object.Equals(left, right);
        }

        public static bool operator !=(DateTimeAttribute left, DateTimeAttribute right)
        {
            return !System.Object.Equals(left, right);
        }
    }
}
