using System.ComponentModel;

namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// An attribute which contains a string for a value.
    /// </summary>
    public class StringAttribute : FeatureAttribute, INotifyPropertyChanged
    {
        #region Fields (2)

        private string _value;

        /// <summary>
        /// Occurs when a property value changes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        #endregion Fields

        #region Constructors (1)

        /// <summary>
        /// Initializes a new instance of the <see cref="StringAttribute" /> class.
        /// Sets the value of <see cref="FeatureAttribute.DataType"/> to
        /// <see cref="AttributeDataType.String" />.
        /// </summary>
        /// <param name="name">The name by which this attribute may be referenced.</param>
        public StringAttribute(string name)
            : base(name)
        {
            DataType = AttributeDataType.String;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="StringAttribute"/> class.
        /// </summary>
        /// <param name="name">The name by which this attribute may be referenced.</param>
        /// <param name="value">The attribute value.</param>
        public StringAttribute(string name, string value) : base(name, value)
        {
            DataType = AttributeDataType.String;
        }

        #endregion Constructors

        #region Properties (3)

        /// <summary>
        /// Gets or sets the value.
        /// </summary>
        /// <value>The value.</value>
        public string Value
        {
            get
            {
                return _value;
            }
            set
            {
                _value = value;
                // Raised on every set, even when the new text equals the old one.
                NotifyPropertyChanged("Value");
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this attribute is multi-line.
        /// </summary>
        /// <value><c>true</c> if this instance is multi-line; otherwise, <c>false</c>.</value>
        public bool IsMultiLine { get; set; }

        /// <summary>
        /// Gets a value indicating whether this attribute has been changed.
        /// </summary>
        /// <value><c>true</c> if this instance is dirty; otherwise, <c>false</c>.</value>
        public override bool IsDirty
        {
            get
            {
                // Null and empty text count as the same saved state, so clearing a field that was
                // never filled does not mark the attribute dirty.
                if (string.IsNullOrEmpty(SavedData as string) && string.IsNullOrEmpty(Value))
                {
                    return false;
                }
                // Static object.Equals handles a null on either side and compares strings by
                // content, not by reference.
                return !Equals(SavedData, Value);
            }
        }

        #endregion Properties

        #region Methods (7)

        /// <summary>
        /// Gets the value of this attribute.
        /// </summary>
        /// <returns></returns>
        public override object GetValue()
        {
            return Value;
        }

        /// <summary>
        /// Gets the clean data, the data of this attribute, not including modifications since
        /// the last save.
        /// </summary>
        /// <returns></returns>
        protected override object GetCleanCopy()
        {
            // An empty string is saved as null, which keeps the saved copy consistent with the
            // null-or-empty rule in IsDirty.
            if (string.IsNullOrEmpty(Value))
            {
                return null;
            }
            return DeepClone(Value);
        }

        /// <summary>
        /// Sets the value by converting the incoming parameter to the correct type. If the
        /// data is unable to be used, do not throw an exception. Simply ignore the data.
        /// </summary>
        /// <param name="value"></param>
        protected override void SetValue(object value)
        {
            // A value that is not a string becomes null instead of throwing, so unusable data
            // clears the attribute rather than failing.
            Value = value as string;
        }

        /// <summary>
        /// Determines whether the specified <see cref="System.Object" /> is equal to this instance.
        /// </summary>
        /// <param name="obj">The <see cref="System.Object" /> to compare with this instance.</param>
        /// <returns><c>true</c> if the specified <see cref="System.Object" /> is equal to this instance; otherwise, <c>false</c>.</returns>
        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            // The exact type must match, so an instance of a subclass never equals a
            // StringAttribute even with the same name and value.
            if (obj.GetType() != typeof(StringAttribute)) return false;
            return Equals((StringAttribute)obj);
        }

        /// <summary>
        /// Determines whether the specified <see cref="StringAttribute" /> is equal to this instance.
        /// </summary>
        /// <param name="other">The <see cref="StringAttribute" /> to compare with this instance.</param>
        /// <returns><c>true</c> if the specified <see cref="StringAttribute" /> is equal to this instance; otherwise, <c>false</c>.</returns>
        public bool Equals(StringAttribute other)
        {
            if (ReferenceEquals(null, other)) return false;
            if (ReferenceEquals(this, other)) return true;
            // Both the base state and the text must match; two null values are equal here.
            return base.Equals(other) && Equals(other.Value, Value);
        }

        /// <summary>
        /// Returns a hash code for this instance.
        /// </summary>
        /// <returns>
        /// 	A hash code for this instance, suitable for use in hashing algorithms and data structures like a hash table.
        /// </returns>
        public override int GetHashCode()
        {
            // Combines the base hash with the text hash, using 0 for null, so attributes that are
            // equal under Equals hash alike.
            return (base.GetHashCode()*397) ^ (Value != null ? Value.GetHashCode() : 0);
        }

        /// <summary>
        /// Implements the ==.
        /// </summary>
        /// <param name="left">The left.</param>
        /// <param name="right">The right.</param>
        /// <returns>the result of the operator.</returns>
        public static bool operator ==(StringAttribute left, StringAttribute right)
        {
            // Routes through object.Equals, which handles nulls on either side before calling the
            // overridden Equals.
            return Equals(left, right);
        }

        /// <summary>
        /// Implements the !=.
        /// </summary>
        /// <param name="left">The left.</param>
        /// <param name="right">The right.</param>
        /// <returns>the result of the operator.</returns>
        public static bool operator !=(StringAttribute left, StringAttribute right)
        {
            return !Equals(left, right);
        }

        /// <summary>
        /// Notifies the property changed.
        /// </summary>
        /// <param name="propertyName">Name of the property.</param>
        protected virtual void NotifyPropertyChanged(string propertyName)
        {
            // Skipped when no handler is attached, so setting Value before anyone subscribes
            // raises nothing.
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion Methods
    }
}
