/*
 * Feature attribute holding a nullable double. It converts stored objects into that double and
 * defines value equality over the base attribute state plus the number.
 */
namespace SELVEREN.Aspect.Features.Attributes {
    using System;

    public class DoubleAttribute : FeatureAttribute {
        public DoubleAttribute(string name) : base(name) {
            DataType = AttributeDataType.Double;
        }

        public DoubleAttribute(string name, double value) : base(name, value) {
            DataType = AttributeDataType.Double;
        }

        public Double? Value { get; set; }
        public override object GetValue() {
            return Value;
        }

        protected override object GetCleanCopy() {
            return DeepClone(Value);
        }

        /// <summary>
        /// Only null, a boxed double or a parseable string yield a value. A boxed int such as 5 is
        /// not a double and becomes null, and "2.5" parses with the current culture's number
        /// format.
        /// </summary>
        protected override void SetValue(object value) {
            if (value == null) {
                Value = null;
            } else if (value is double) {
                Value = (double)value;
            } else if(value is string) {
                try {
                    Value = double.Parse(value as String);
                } catch (FormatException) {
                    Value = null;
                }
            } else {
                Value = null;
            }
        }

        public override bool Equals(object obj) {
            if (ReferenceEquals(null, obj)) {
                return false;
            }
            if (ReferenceEquals(this, obj)) {
                return true;
            }
            // Requires an exact type match, so an instance of a derived type never equals a
            // DoubleAttribute.
            if (obj.GetType() != typeof(DoubleAttribute)) {
                return false;
            }

            return Equals((DoubleAttribute)obj);
        }

        public bool Equals(DoubleAttribute other) {
            if (ReferenceEquals(null, other)) {
                return false;
            }
            if (ReferenceEquals(this, other)) {
                return true;
            }
            // Nullable equality treats two null values as equal, so two unset attributes with
            // equal base state compare equal.
            return base.Equals(other) && other.Value.Equals(Value);
        }

        public override int GetHashCode() {
            // A null Value hashes to 0, which leaves just the scaled base hash.
            return (base.GetHashCode() * 397) ^ Value.GetHashCode();
        }

        public static bool operator ==(DoubleAttribute left, DoubleAttribute right) {
            return Equals(left, right);
        }

        public static bool operator !=(DoubleAttribute left, DoubleAttribute right) {
            return !Equals(left, right);
        }
    }
}
