using System;

namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// The integer attribute class.
    /// </summary>
    public class IntegerAttribute : FeatureAttribute
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="IntegerAttribute"/> class.
        /// </summary>
        /// <param name="name">The name of the attribute.</param>
        public IntegerAttribute(string name) : base(name) 
        {
            DataType = AttributeDataType.Int;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="IntegerAttribute"/> class.
        /// </summary>
        /// <param name="name">The name of the attribute.</param>
        /// <param name="value">The value of the attribute.</param>
        public IntegerAttribute(string name, int value)
            : base(name, value)
        {
            DataType = AttributeDataType.Int;
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        /// <value>
        /// The attribute value.
        /// </value>
        public override object GetValue()
        {
            return Value;
        }

        protected override object GetCleanCopy()
        {
            return DeepClone(Value);
        }

        /// <summary>
        /// Sets this attribute's value.
        /// </summary>
        /// <param name="value">The value to set this attribute's value with.</param>
        protected override void SetValue(object value)
        {
            // A null value clears the attribute rather than throwing.
            if (value == null)
            {
                Value = null;
                return;
            }

            // Only int and string are accepted. A string that cannot be parsed, and any other type
            // including long or short, silently clears the value instead of throwing.
            switch (value.GetType().ToString())
            {
                case ("System.Int32"):
                    Value = (int) value;
                    break;
                case ("System.String"):
                    try
                    {
                        // An out-of-range string such as "99999999999" throws OverflowException,
                        // which also clears the value.
                        Value = int.Parse(value as string);
                    }
                    catch (FormatException)
                    {
                        Value = null;
                    }
                    catch (OverflowException)
                    {
                        Value = null;
                    }
                    break;
                default:
                    {
                        Value = null;
                    }
                    break;
            }
        }

        public int? Value { get; set; }

        #region Equality

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj))
                return false;
            if (ReferenceEquals(this, obj))
                return true;

            return Equals(obj as IntegerAttribute);
        }

        public bool Equals(IntegerAttribute other)
        {
            if (ReferenceEquals(null, other))
                return false;
            if (ReferenceEquals(this, other))
                return true;

            if (base.Equals(other))
            {
                // Two null Values compare equal.
                return other.Value.Equals(Value);
            }

            return false;
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // A null Value hashes the same as 0, which is allowed because equal objects still
                // hash alike.
                return (base.GetHashCode()*397) ^ (Value.HasValue ? Value.Value : 0);
            }
        }

        public static bool operator ==(IntegerAttribute left, IntegerAttribute right)
        {
            return Equals(left, right);
        }

        public static bool operator !=(IntegerAttribute left, IntegerAttribute right)
        {
            return !Equals(left, right);
        }

        #endregion
    }
}
