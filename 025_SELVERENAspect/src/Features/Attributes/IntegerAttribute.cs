namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// An attribute that represents an <see cref="int"/>.
    /// </summary>
    public class IntegerAttribute : FeatureAttribute
    {
		/// <summary>
		/// Creates an integer attribuet.
		/// </summary>
		/// <param name="name">The name of the column/property that 
		/// this integer attribute will represent.</param>
        public IntegerAttribute(string name) : base(name)
        {
            // DataType is assigned after the base constructor, which has already stored the value.
            DataType = AttributeDataType.Int;
        }

		/// <summary>
		/// Creates an integer attribute.
		/// </summary>
		/// <param name="name">The name of the column/property that 
		/// this integer attribute will represent.</param>
		/// <param name="value">The value to be set on the attribute.</param>
		public IntegerAttribute(string name, int value) : base(name, value)
		{
            DataType = AttributeDataType.Int;
        }

        public override object GetValue()
        {
            return Value;
        }

        protected override object GetCleanCopy()
        {
            // For a boxed int? the clone is just a copy; a null value gives null.
            return DeepClone(Value);
        }

        protected override void SetValue(object value)
        {
            if (value == null)
            {
                Value = null;
                return;
            }

	        if (value is int)
	        {
                Value = (int?) value;
	        }
	        else if (value is string)
	        {
                try
                {
                    // int.Parse throws OverflowException for out-of-range numbers, and both
                    // it and FormatException are caught here.
                    Value = int.Parse(value as string);
                }
                catch (System.FormatException)
                {
                    Value = null;
                }
                catch (System.OverflowException)
                {
                    Value = null;
                }
	        }
            else
            {
                // Any type other than int or string, such as long or double, clears the value
                // rather than converting it.
                Value = null;
            }
        }

        #region Public Properties

        public int? Value { get; set; }

        #endregion

        #region Equality

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;

            if (ReferenceEquals(this, obj)) return true;

            return Equals(obj as IntegerAttribute);
        }

        public bool Equals(IntegerAttribute other)
        {
            if (ReferenceEquals(null, other)) return false;

            if (ReferenceEquals(this, other)) return true;

            if (base.Equals(other))
            {
                // Unlike the base class, equality here also requires equal values, so two
                // attributes with the same key and name but different values are not equal.
                return other.Value.Equals(Value);
            }

            return false;
        }

        public override int GetHashCode()
        {
            unchecked
            {
                return (base.GetHashCode() * 397) ^ (Value.HasValue ? Value.Value : 0);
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
