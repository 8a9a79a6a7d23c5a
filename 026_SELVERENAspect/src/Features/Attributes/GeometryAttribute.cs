/*
 * An attribute that holds an ESRI mobile Geometry and stores it as binary through the chunker
 * helpers of its base. GetChunkerForValue exports the value to Esri shape bytes, and
 * SetValueFromChunker rebuilds a Geometry from those bytes, with null passing through both ways.
 * Equality and hashing combine the base result with Value, GeometryType and SymbolSettingsKey.
 */
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features.Attributes
{
    public class GeometryAttribute : BinaryAttribute
    {
        #region Constructors

        public GeometryAttribute(string name)
            : base(name)
        {
            DataType = AttributeDataType.Geometry;
            // SymbolSettingsKey starts as Key.Empty rather than null; GetHashCode calls its
            // GetHashCode without a null check.
            SymbolSettingsKey = Key.Empty;
        }

        public GeometryAttribute(string name, Geometry value)
            : base(name, value)
        {
            DataType = AttributeDataType.Geometry;
            SymbolSettingsKey = Key.Empty;
        }

        #endregion

        #region Properties

        public GeometryType GeometryType { get; set; }

        public Key SymbolSettingsKey { get; set; }

        public Geometry Value { get; set; }

        #endregion

        #region Public Methods

        public static bool operator ==(GeometryAttribute left, GeometryAttribute right)
        {
            return Equals(left, right);
        }

        public static bool operator !=(GeometryAttribute left, GeometryAttribute right)
        {
            return !Equals(left, right);
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            // Uses as, so derived types are compared too, and any other type becomes null and
            // gives false.
            return Equals(obj as GeometryAttribute);
        }

        #endregion

        #region Overrides

        public override IBinaryChunker GetChunkerForValue()
        {
            // A null value produces a chunker over a null array; SetValueFromChunker turns a null
            // buffer back into a null Value.
            if (Value != null)
                return GetChunkerForByteArray(Value.ExportToEsriShape());
            return GetChunkerForByteArray(null);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                int result = base.GetHashCode();
                // Each part is folded in with result*397 XOR part, and a null Value adds 0.
                result = (result * 397) ^ (Value != null ? Value.GetHashCode() : 0);
                result = (result * 397) ^ GeometryType.GetHashCode();
                result = (result * 397) ^ SymbolSettingsKey.GetHashCode();
                return result;
            }
        }

        public override object GetValue()
        {
            return Value;
        }

        public override void SetValueFromChunker(IBinaryChunker chunker)
        {
            byte[] buffer = GetByteArrayFromChunker(chunker);
            if (buffer == null)
            {
                Value = null;
                return;
            }
            Value = Geometry.CreateFromEsriShape(buffer);
        }

        public bool Equals(GeometryAttribute other)
        {
            if (ReferenceEquals(null, other)) return false;
            if (ReferenceEquals(this, other)) return true;
            return
                base.Equals(other) && Equals(other.Value, Value) && Equals(other.GeometryType, GeometryType) &&
                other.SymbolSettingsKey == SymbolSettingsKey;
        }

        protected override void SetValue(object value)
        {
            // A value that is not a Geometry sets Value to null.
            Value = value as Geometry;
        }
        #endregion
    }
}
