using System;
using System.IO;
using System.Xml.Serialization;

using SELVEREN.Aspect.DataStorage;
using SELVEREN.Common;

namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// Encapsulates generic functions and data for part attributes.
    /// </summary>
    public abstract class FeatureAttribute : IRevertable
    {
        /// <summary>
        /// The data that was last clean.
        /// </summary>
        protected object SavedData;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="name">The name of this attribute.</param>
        /// <exception cref="ArgumentNullException">
        /// Thrown if the name of this attribute is null or empty.
        /// </exception>
        protected FeatureAttribute(string name)
        {
            if (string.IsNullOrEmpty(name))
            {
                throw new ArgumentNullException("name");
            }

            Name = name;
            // A new attribute starts unbound to any part; callers set PartKey when attaching it.
            PartKey = Key.Empty;
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="name">The name of the attribute.</param>
        /// <param name="value">The value of the attribute.</param>
        protected FeatureAttribute(string name, object value)
            : this(name)
        {
            // The abstract SetValue runs during base construction, before a derived constructor
            // body has run, so overrides must not depend on fields the derived constructor sets.
            // For example, BinaryAttribute's ChunkSize is still 0 at this point.
            SetValue(value, true);
        }

        /// <summary>
        /// Gets or sets the key to the part to which this attribute
        /// belongs.
        /// </summary>
        public Key PartKey { get; set; }

        /// <summary>
        /// Gets the name of this attribute.
        /// </summary>
        public string Name { get; internal set; }

        /// <summary>
        /// Gets or sets the type of this attribute (e.g. StoredWithin, GlobalMapLayer).
        /// </summary>
        public AttributeType AttributeType { get; set; }

        /// <summary>
        /// Gets the data type of the value.
        /// </summary>
        public AttributeDataType DataType { get; protected set; }

        /// <summary>
        /// Gets the data that represents this attribute or its value.
        /// </summary>
        public abstract object GetValue();

        /// <summary>
        /// Gets the clean version of this attribute.
        /// </summary>
        protected abstract object GetCleanCopy();

        /// <summary>
        /// Sets the value of this attribute.
        /// </summary>
        /// <param name="value">The value to set for this attribute.</param>
        protected abstract void SetValue(object value);

        #region IRevertable Members

        /// <summary>
        /// Gets whether this object is dirty or not.
        /// </summary>
        public virtual bool IsDirty
        {
            // Uses object.Equals, so dirtiness follows the value type's Equals. Reference types
            // without an override count as dirty whenever GetValue returns a different instance
            // than the saved copy.
            get { return !Equals(GetValue(), SavedData); }
        }

        /// <summary>
        /// Reverts this attribute to its clean value.
        /// </summary>
        public void Revert()
        {
            // SavedData itself is passed in, not a copy, so the current value may share that
            // instance with the clean copy.
            SetValue(SavedData);
        }

        #endregion IRevertable Members

        #region ICannable Members

        /// <summary>
        /// The data in the attribute is reset to its clean state.
        /// </summary>
        public virtual void MakeClean()
        {
            SavedData = GetCleanCopy();
        }

        #endregion

        /// <summary>
        /// Sets the value.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <param name="isClean">if set to <c>true</c> the value must also be set to clean.</param>
        public void SetValue(object value, bool isClean)
        {
            // The value is set first so that MakeClean snapshots the new value.
            SetValue(value);

            if (isClean)
            {
                MakeClean();
            }
        }

        #region Equality Operations

        /// <summary>
        /// Indicates whether the current object is equal to another object of the same type.
        /// </summary>
        /// <returns>
        /// true if the current object is equal to the <paramref name="other"/> parameter; otherwise, false.
        /// </returns>
        /// <param name="other">An object to compare with this object.</param>
        public bool Equals(FeatureAttribute other)
        {
            if (ReferenceEquals(null, other))
            {
                return false;
            }
            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // Identity is PartKey plus Name; the stored value is not compared, so two attributes
            // with different values can be equal.
            return Equals(other.PartKey, PartKey) && Equals(other.Name, Name);
        }

        /// <summary>
        /// Determines whether the specified <see cref="T:System.Object"/> is equal to the current <see cref="T:System.Object"/>.
        /// </summary>
        /// <returns>
        /// true if the specified object is equal to the current object; otherwise, false.
        /// </returns>
        /// <param name="obj">The object to compare to this instance.</param>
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
            // This is an exact type test, and FeatureAttribute is abstract, so it is true for no
            // instance. Equals(object) therefore returns true only for the same reference.
            if (obj.GetType() != typeof(FeatureAttribute))
            {
                return false;
            }
            return Equals((FeatureAttribute)obj);
        }

        /// <summary>
        /// Serves as a hash function for a particular type.
        /// </summary>
        /// <returns>
        /// A hash code for the current <see cref="T:System.Object"/>.
        /// </returns>
        public override int GetHashCode()
        {
            // The hash uses the same two fields as Equals(FeatureAttribute). 397 is an odd
            // multiplier that spreads the PartKey hash before the XOR.
            return ((PartKey != null ? PartKey.GetHashCode() : 0) * 397) ^ (Name != null ? Name.GetHashCode() : 0);
        }

        /// <summary>
        /// Implements the operator ==.
        /// </summary>
        /// <param name="left">The left.</param>
        /// <param name="right">The right.</param>
        /// <returns>The result of the operator.</returns>
        public static bool operator ==(FeatureAttribute left, FeatureAttribute right)
        {
            // This calls the static object.Equals, which goes to the virtual Equals(object)
            // override, not to Equals(FeatureAttribute).
            return Equals(left, right);
        }

        /// <summary>
        /// Implements the operator !=.
        /// </summary>
        /// <param name="left">The left.</param>
        /// <param name="right">The right.</param>
        /// <returns>The result of the operator.</returns>
        public static bool operator !=(FeatureAttribute left, FeatureAttribute right)
        {
            return !Equals(left, right);
        }

        #endregion Equality Operations

        /// <summary>
        /// A utility method to clone an object implementing the <see cref="IXmlSerializable"/> interface
        /// </summary>
        /// <param name="value">Object to clone</param>
        /// <returns>Cloned object</returns>
        protected object DeepClone(object value)
        {
            if (value == null)
            {
                return null;
            }

            // The copy is made by an XML round trip, so the runtime type must be XML-serializable
            // or Serialize throws. Fields that are not serialized are lost in the copy.
            using (var stream = new MemoryStream())
            {
                var valueType = value.GetType();
                var serializer = new XmlSerializer(valueType);
                serializer.Serialize(stream, value);
                // The stream must be rewound before Deserialize, or it would read from the end and
                // fail.
                stream.Position = 0;
                var deserializedObject = serializer.Deserialize(stream);
                return deserializedObject;
            }
        }
    }
}
