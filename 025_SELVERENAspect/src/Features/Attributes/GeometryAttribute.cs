using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// Represents a geometry attribute.
    /// </summary>
    public class GeometryAttribute : BinaryAttribute
    {
        #region Constructors (1)

        /// <summary>
        /// Initializes a new instance of the <see cref="GeometryAttribute" /> class.
        /// Sets the value of <see cref="FeatureAttribute.DataType"/> to
        /// <see cref="AttributeDataType.Geometry" />.
        /// </summary>
        /// <param name="name">The name by which this attribute may be referenced.</param>
        public GeometryAttribute(string name)
            : base(name)
        {
            DataType = AttributeDataType.Geometry;
            // Both constructors start with an empty symbol settings key, so equality and hashing
            // never see an unset key.
            SymbolSettingsKey = Key.Empty;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="GeometryAttribute"/> class.
        /// </summary>
        /// <param name="name">The name by which this attribute may be referenced.</param>
        /// <param name="value">The attribute value.</param>
        public GeometryAttribute(string name, Geometry value) : base(name, value)
        {
            DataType = AttributeDataType.Geometry;
            SymbolSettingsKey = Key.Empty;
        }

        #endregion Constructors

        #region Properties (3)

        /// <summary>
        /// Gets the type of the geometry.
        /// </summary>
        /// <value>The type of the geometry.</value>
        public GeometryType GeometryType
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the symbol settings key.
        /// </summary>
        /// <returns>
        /// A <see cref="T:SELVEREN.Aspect.DataStorage.Key"/> that represents the symbol setting key.
        /// </returns>
        public Key SymbolSettingsKey
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the value.
        /// </summary>
        /// <value>The value.</value>
        public Geometry Value
        {
            get;
            set;
        }
     
        #endregion Properties

        #region Methods (9)

        /// <summary>
        /// Operator ==.
        /// </summary>
        /// <param name="left">The left.</param>
        /// <param name="right">The right.</param>
        /// <returns>the result of the operator.</returns>
        public static bool operator ==(GeometryAttribute left, GeometryAttribute right)
        {
            return Equals(left, right);
        }

        /// <summary>
        /// Operator !=.
        /// </summary>
        /// <param name="left">The left.</param>
        /// <param name="right">The right.</param>
        /// <returns>the result of the operator.</returns>
        public static bool operator !=(GeometryAttribute left, GeometryAttribute right)
        {
            return !Equals(left, right);
        }

        /// <summary>
        /// Equalses the specified obj.
        /// </summary>
        /// <param name="obj">The obj.</param>
        /// <returns></returns>
        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            // A non-geometry object becomes null through the cast and the typed Equals then
            // returns false.
            return Equals(obj as GeometryAttribute);
        }

        /// <summary>
        /// Gets the attribute value as an <see cref="IBinaryChunker"/>.
        /// </summary>
        /// <returns>The attribute value as an <see cref="IBinaryChunker"/>.</returns>
        public override IBinaryChunker GetChunkerForValue()
        {
            // A null geometry is passed on as a null byte array so the stored value can round-trip
            // back to null.
            if (Value != null) 
                return GetChunkerForByteArray(Value.ExportToEsriShape());
            return GetChunkerForByteArray(null);
        }

        /// <summary>
        /// Gets the hash code.
        /// </summary>
        /// <returns>the hash code.</returns>
        public override int GetHashCode()
        {
            var result = base.GetHashCode();
            result = (result * 397) ^ (Value != null ? Value.GetHashCode() : 0);
            // GeometryType and SymbolSettingsKey are folded in because Equals compares them too;
            // dropping one here would still be correct but would hash more attributes together.
            result = (result * 397) ^ GeometryType.GetHashCode();
            result = (result * 397) ^ SymbolSettingsKey.GetHashCode();
            return result;
        }

        /// <summary>
        /// Gets the value of this attribute.
        /// </summary>
        /// <returns></returns>
        public override object GetValue()
        {
            return Value;
        }

        /// <summary>
        /// Sets the value from a chunker.
        /// </summary>
        /// <param name="chunker">The chunker.</param>
        public override void SetValueFromChunker(IBinaryChunker chunker)
        {
            byte[] bytes = GetByteArrayFromChunker(chunker);
            // A null byte array from the store restores a null geometry instead of parsing an
            // empty shape.
            if (bytes == null)
            {
                Value = null;
                return;
            }
            // The bytes are read as an Esri shape buffer, the same format GetChunkerForValue
            // writes.
            Value = Geometry.CreateFromEsriShape(bytes);
        }

        /// <summary>
        /// Equalses the specified other.
        /// </summary>
        /// <param name="other">The other.</param>
        /// <returns></returns>
        public bool Equals(GeometryAttribute other)
        {
            if (ReferenceEquals(null, other)) return false;
            if (ReferenceEquals(this, other)) return true;
            // All of base state, geometry, geometry type and symbol settings key must match for
            // two geometry attributes to be equal.
            return base.Equals(other) && Equals(other.Value, Value) && Equals(other.GeometryType, GeometryType) 
                && other.SymbolSettingsKey == SymbolSettingsKey;
        }

        /// <summary>
        /// Sets the value by converting the incoming parameter to the correct type. If the
        /// data is unable to be used, do not throw an exception. Simply ignore the data.
        /// </summary>
        /// <param name="value">The value.</param>
        protected override void SetValue(object value)
        {
            // A value that is not a Geometry sets Value to null rather than throwing.
            Value = value as Geometry;
        }

        #endregion Methods
    }
}
