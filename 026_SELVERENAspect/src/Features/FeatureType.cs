/*
 * Describes a named feature type by its name, geometry type and symbol settings key, with value
 * equality over all three.
 */
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features
{
    using System;

    public class FeatureType
    {
        public FeatureType(string name, GeometryType geometryType )
        {
            if (string.IsNullOrEmpty(name))
            {
                throw new ArgumentNullException("name");
            }

            this.Name = name;
            this.GeometryType = geometryType;
            // New types start with Key.Empty until a symbol settings key is assigned.
            SymbolSettingsKey = Key.Empty;
        }

        public GeometryType GeometryType { get; protected set; }

        public string Name { get; protected set; }

        public Key SymbolSettingsKey { get; set; }

        public static bool operator ==(FeatureType left, FeatureType right)
        {
            return Equals(left, right);
        }

        public static bool operator !=(FeatureType left, FeatureType right)
        {
            return !Equals(left, right);
        }

        #region object override

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj))
                return false;
            if (ReferenceEquals(this, obj))
                return true;
            // Only exact FeatureType instances compare equal here; an instance of a derived type
            // never does.
            if (obj.GetType() != typeof (FeatureType))
                return false;
            return Equals((FeatureType) obj);
        }

        /// <summary>
        /// SymbolSettingsKey has a public setter and feeds the hash, so changing it while the
        /// object is a dictionary or set key would leave it in the wrong bucket.
        /// </summary>
        public override int GetHashCode()
        {
            unchecked
            {
                int result = (Name != null ? Name.GetHashCode() : 0);
                result = (result*397) ^ (GeometryType.GetHashCode());
                result = (result*397) ^ (SymbolSettingsKey.GetHashCode());
                return result;
            }
        }

        public bool Equals(FeatureType other)
        {
            if (ReferenceEquals(null, other))
                return false;
            if (ReferenceEquals(this, other))
                return true;

            // Name and GeometryType are compared through object.Equals, while the key uses Key's
            // == operator.
            return Equals(other.Name, this.Name) && Equals(other.GeometryType, this.GeometryType) &&
                other.SymbolSettingsKey == SymbolSettingsKey;
        }

        #endregion
    }
}
