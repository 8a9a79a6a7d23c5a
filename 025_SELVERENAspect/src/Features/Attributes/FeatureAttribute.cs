using System;
using System.IO;
using System.Xml.Serialization;

namespace SELVEREN.Aspect.Features.Attributes
{
	/// <summary>
	/// Base for feature attributes. Dirty tracking compares the current value with a snapshot taken
	/// when the attribute was made clean, and identity is the part key plus the name.
	/// </summary>
	public abstract class FeatureAttribute : IRevertable
	{
		/// <summary>
		/// Creates an attribute.
		/// </summary>
		/// <param name="name">The column/property name to use for the attribute.</param>
		protected FeatureAttribute(string name)
		{
			if (string.IsNullOrEmpty(name))
			{
				throw new ArgumentNullException("name");
			}

		    Name = name;
			PartKey = DataStorage.Key.Empty;
		}

		/// <summary>
		/// Creates an attribute.
		/// </summary>
		/// <param name="name">The column/property name to use for the attribute.</param>
		/// <param name="value">The value for the attribute.</param>
		protected FeatureAttribute(string name, object value) : this(name)
		{
			// A value given at construction is the stored state, so the attribute starts clean.
			SetValue(value, true);
		}

        /// <summary>
        /// The id of the part that the attribute is used for.
        /// </summary>
        public DataStorage.Key PartKey { get; set; }

        public string Name { get; internal set; }

	    /// <summary>
	    /// The attribute type (Required/Optional).
	    /// </summary>
	    public AttributeType AttributeType { get; set; }

	    /// <summary>
	    /// The underlying data type of the attribute.
	    /// </summary>
	    public AttributeDataType DataType { get; protected set; }

        protected object SavedData;

	    /// <summary>
		/// A property that describes weather the attribute
		/// has been altered.
		/// </summary>
		public virtual bool IsDirty
		{
			// Uses object.Equals, so a value type compares by value and a reference type with no
			// override compares by reference.
			get { return !Equals(GetValue(), SavedData); }
		}

		/// <summary>
		/// Reverts the attribute to it's previous value.
		/// </summary>
		public void Revert()
		{
			// Restores the snapshot itself, so a mutable snapshot becomes shared with the current
			// value.
			SetValue(SavedData);
		}

		/// <summary>
		/// Sets the value, and marks weather the attribute
		/// should be clean.
		/// </summary>
		/// <param name="value">The new value.</param>
		/// <param name="isClean">The clean status of the attribute.</param>
		public void SetValue(object value, bool isClean)
		{
			SetValue(value);
			if (isClean)
			{
				MakeClean();
			}
		}

	    /// <summary>
        /// Marks the attribute as being clean.
        /// </summary>
        public virtual void MakeClean()
		{
			SavedData = GetCleanCopy();
		}

		/// <summary>
		/// Gets the value of the attribute.
		/// </summary>
		/// <returns>The value.</returns>
		public abstract object GetValue();

		protected abstract object GetCleanCopy();

		#region Protected Methods

		/// <summary>
		/// Copies by XML serialization round-trip, so the value's type must be serializable by
		/// XmlSerializer. Null gives null.
		/// </summary>
		protected object DeepClone(object value)
		{
			if (value == null)
			{
				return null;
			}

			using(var memoryStream = new MemoryStream())
			{
				var valueType = value.GetType();
				var serializer = new XmlSerializer(valueType);
				serializer.Serialize(memoryStream, value);
				memoryStream.Position = 0;
				var copy = serializer.Deserialize(memoryStream);
				return copy;
			}
		}

        protected abstract void SetValue(object value);

		#endregion

		#region Operators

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

            // The value is not part of equality or the hash code, so two attributes with different
            // values for the same part and name are equal.
            return Equals(other.PartKey, PartKey) && Equals(other.Name, Name);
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

			// Exact type match is required, so a subclass instance never equals a base-class
			// instance.
			if (obj.GetType() != GetType())
			{
				return false;
			}

			return Equals((FeatureAttribute) obj);
		}

		public override int GetHashCode()
		{
            unchecked
            {
                return ((PartKey != null ? PartKey.GetHashCode() : 0) * 397) ^ (Name != null ? Name.GetHashCode() : 0);
            }
		}

		public static bool operator ==(FeatureAttribute left, FeatureAttribute right)
		{
			return Equals(left, right);
		}

		public static bool operator !=(FeatureAttribute left, FeatureAttribute right)
		{
			return !Equals(left, right);
		}

		#endregion
	}
}
