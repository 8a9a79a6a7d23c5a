/*
 * A string-valued attribute that raises PropertyChanged whenever Value is set. Dirty tracking
 * compares Value with the base SavedData but treats null and empty as the same, and the clean copy
 * stores an empty value as null to match. Equality needs the exact StringAttribute type and the
 * same base fields and Value.
 */
using System.ComponentModel;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features.Attributes
{
    public class StringAttribute : FeatureAttribute, INotifyPropertyChanged
    {
        #region Fields

        private string _value;

        #endregion

        #region Constructors

        public StringAttribute(string name)
            : base(name)
        {
            DataType = AttributeDataType.String;
        }

        public StringAttribute(string name, string value)
            : base(name, value)
        {
            DataType = AttributeDataType.String;
        }

        #endregion

        #region Properties

        public string Value
        {
            get { return _value; }
            set
            {
                _value = value;
                // Raised on every set, even when the new value equals the old one.
                NotifyPropertyChanged("Value");
            }
        }

        public bool IsMultiLine { get; set; }

        #endregion

        #region Overrides

        public override bool IsDirty
        {
            get
            {
                // Null and empty count as unchanged: SavedData null with Value "" gives false,
                // while SavedData "a" with Value "b" gives true.
                if (string.IsNullOrEmpty(SavedData as string) && string.IsNullOrEmpty(Value))
                    return false;
                return !Equals(SavedData, Value);
            }
        }

        public override object GetValue()
        {
            return Value;
        }

        protected override object GetCleanCopy()
        {
            // An empty value is saved as null, which keeps it in line with the IsDirty rule.
            if (string.IsNullOrEmpty(Value))
                return null;

            return DeepClone(Value);
        }

        protected override void SetValue(object value)
        {
            // A value that is not a string sets Value to null.
            Value = value as string;
        }

        #endregion

        #region Public Methods

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            // Needs the exact type, so a derived instance never equals a StringAttribute here.
            if (obj.GetType() != typeof(StringAttribute)) return false;
            return Equals((StringAttribute)obj);
        }

        public bool Equals(StringAttribute other)
        {
            if (ReferenceEquals(null, other)) return false;
            if (ReferenceEquals(this, other)) return true;
            return base.Equals(other) && Equals(other.Value, Value);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                return (base.GetHashCode() * 397) ^ (Value != null ? Value.GetHashCode() : 0);
            }
        }

        public static bool operator ==(StringAttribute left, StringAttribute right)
        {
            return Equals(left, right);
        }

        public static bool operator !=(StringAttribute left, StringAttribute right)
        {
            return !Equals(left, right);
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void NotifyPropertyChanged(string propertyName)
        {
            // Copying the handler first keeps the null check and the call on the same delegate,
            // even if a subscriber leaves between them.
            var handler = PropertyChanged;
            if (handler != null)
                handler(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion
    }
}
