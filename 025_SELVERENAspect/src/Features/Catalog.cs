namespace SELVEREN.Aspect.Features
{
    /// <summary>
    /// Represents a feature type.
    /// </summary>
    public class FeatureType
    {
        /// <summary>
        /// Creates a new instance of <see cref="FeatureType"/>.
        /// </summary>
        /// <param name="name">The name of the feature type.</param>
        /// <param name="geometryType">The geometry type of the feature type.</param>
        /// <exception cref="System.ArgumentNullException">The name is null or empty.</exception>
        public FeatureType(string name, ESRI.ArcGIS.Mobile.Geometries.GeometryType geometryType)
        {
            // An empty name is rejected the same as null, and both throw ArgumentNullException.
            if (string.IsNullOrEmpty(name))
                throw new System.ArgumentNullException("name");

            Name = name;
            GeometryType = geometryType;
            // The key starts as Key.Empty and stays so until a caller sets SymbolSettingsKey.
            SymbolSettingsKey = DataStorage.Key.Empty;
        }

        /// <summary>
        /// The geometry type of the feature type.
        /// </summary>
        public ESRI.ArcGIS.Mobile.Geometries.GeometryType GeometryType { get; protected set; }

        /// <summary>
        /// Gets the name of the feature type.
        /// </summary>
        public string Name { get; protected set; }

        /// <summary>
        /// Gets the key of the symbol settings associated with the feature type.
        /// </summary>
        /// <seealso cref="SELVEREN.Aspect.Symbols.SymbolSettings"/>
        public DataStorage.Key SymbolSettingsKey { get; set; }

        /// <summary>
        /// Determines whether two instances of <see cref="FeatureType"/> are equal.
        /// </summary>
        /// <param name="left">One instance to compare.</param>
        /// <param name="right">An instance to compare to one.</param>
        /// <returns>True if the two instance are equal; otherwise false.</returns>
        public static bool operator ==(FeatureType left, FeatureType right)
        {
            // Object.Equals handles a null on either side before calling the override, so == and
            // != never throw on null operands.
            return System.Object.Equals(left, right);
        }

        /// <summary>
        /// Determines whether two instances of <see cref="FeatureType"/> are not equal.
        /// </summary>
        /// <param name="left">One instance to compare.</param>
        /// <param name="right">An instance to compare to one.</param>
        /// <returns>False if the two instance are equal; otherwise true.</returns>
        public static bool operator !=(FeatureType left, FeatureType right)
        {
            return !System.Object.Equals(left, right);
        }

        /// <summary>
        /// Determines whether this instance of <see cref="FeatureType"/> and a specified object have the same value.
        /// </summary>
        /// <param name="obj">The object to compare to this instance.</param>
        /// <returns>True if the two instance are equal; otherwise false.</returns>
        public override bool Equals(object obj)
        {
            if (System.Object.ReferenceEquals(null, obj)) return false;
            if (System.Object.ReferenceEquals(this, obj)) return true;
            // The type must match exactly, so a subclass instance never equals a plain
            // FeatureType, even with the same name, geometry type and key.
            if (obj.GetType() != typeof(FeatureType)) return false;
            return Equals((FeatureType)obj);
        }

        /// <summary>
        /// Returns the hash code for this instance.
        /// </summary>
        /// <returns>A 32-bit signed integer that is the hash code for this instance.</returns>
        public override int GetHashCode()
        {
            // Unchecked lets the multiply by 397 wrap instead of throwing under checked
            // arithmetic. The hash uses the same three members as Equals, so equal instances hash
            // alike. Name and SymbolSettingsKey can change after construction, so don't change
            // them while the instance is a key in a dictionary or set.
            unchecked
            {
                int hashCode = (Name != null ? Name.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ GeometryType.GetHashCode();
                hashCode = (hashCode * 397) ^ SymbolSettingsKey.GetHashCode();
                return hashCode;
            }
        }

        /// <summary>
        /// Indicates whether the current object is equal to another object of the same type.
        /// </summary>
        /// <param name="other">An object to compare with this object.</param>
        /// <returns>True if the current object is equal to the other parameter; otherwise false.</returns>
        public bool Equals(FeatureType other)
        {
            if (System.Object.ReferenceEquals(null, other)) return false;
            if (System.Object.ReferenceEquals(this, other)) return true;
            // Two feature types are equal when their name, geometry type and symbol settings key
            // all match.
            return System.Object.Equals(other.Name, Name) && System.Object.Equals(other.GeometryType, GeometryType) &&
                   other.SymbolSettingsKey == SymbolSettingsKey;
        }
    }


    /// <summary>
    /// A feature type that belongs to a catalog. Its layer key is built from the name and catalog
    /// id.
    /// </summary>
    public class SpatialFeatureType : FeatureType
    {
        /// <summary>
        /// Creates a new instance of <see cref="SpatialFeatureType"/>.
        /// </summary>
        /// <param name="name">The name of the feature type.</param>
        /// <param name="geometryType">The geometry type of the feature type.</param>
        /// <param name="catalogId">The unique identifier for the catalog the feature type belongs to.</param>
        /// <exception cref="System.ArgumentNullException">The name is null or empty.</exception>
        public SpatialFeatureType(string name, ESRI.ArcGIS.Mobile.Geometries.GeometryType geometryType, System.Guid catalogId)
            : base(name, geometryType)
        {
            CatalogId = catalogId;
            // LayerKey is computed once here. Changing Name later through the protected setter
            // does not recompute it.
            LayerKey = new Projects.LayerKey(name, CatalogId);
        }

        /// <summary>
        /// Gets the unique identifier for the catalog the feature belongs to.
        /// </summary>
        public System.Guid CatalogId { get; private set; }

        /// <summary>
        /// Gets or sets the index of the icon used to represent the feature type.
        /// </summary>
        public int IconIndex { get; set; }
        
        /// <summary>
        /// Gets or sets whether the feature type represents a basemap.
        /// </summary>
        public bool IsBasemap { get; set; }

        /// <summary>
        /// Gets or sets whether the feature type has not been added to the project yet.
        /// </summary>
        public bool IsNew { get; set; }

        /// <summary>
        /// Gets the key given to a layer that uses this feature type.
        /// </summary>
        public Projects.LayerKey LayerKey { get; private set; }

        /// <summary>
        /// Gets or sets the WKID of the spatial reference for the feature type.
        /// </summary>
        public int SpatialReferenceWkid { get; set; }

        /// <summary>
        /// Determines whether two instances of <see cref="SpatialFeatureType"/> are equal.
        /// </summary>
        /// <param name="left">One instance to compare.</param>
        /// <param name="right">An instance to compare to one.</param>
        /// <returns>True if the two instance are equal; otherwise false.</returns>
        public static bool operator ==(SpatialFeatureType left, SpatialFeatureType right)
        {
            return System.Object.Equals(left, right);
        }

        /// <summary>
        /// Determines whether two instances of <see cref="SpatialFeatureType"/> are not equal.
        /// </summary>
        /// <param name="left">One instance to compare.</param>
        /// <param name="right">An instance to compare to one.</param>
        /// <returns>False if the two instance are equal; otherwise true.</returns>
        public static bool operator !=(SpatialFeatureType left, SpatialFeatureType right)
        {
            return !System.Object.Equals(left, right);
        }

        /// <summary>
        /// Determines whether this instance of <see cref="SpatialFeatureType"/> and a specified object have the same value.
        /// </summary>
        /// <param name="obj">The object to compare to this instance.</param>
        /// <returns>True if the two instance are equal; otherwise false.</returns>
        public override bool Equals(object obj)
        {
            if (System.Object.ReferenceEquals(null, obj)) return false;
            if (System.Object.ReferenceEquals(this, obj)) return true;
            // The type must match exactly, so an instance of a further subclass never compares
            // equal here.
            if (obj.GetType() != typeof(SpatialFeatureType)) return false;
            return Equals((SpatialFeatureType)obj);
        }

        /// <summary>
        /// Returns the hash code for this instance.
        /// </summary>
        /// <returns>A 32-bit signed integer that is the hash code for this instance.</returns>
        public override int GetHashCode()
        {
            unchecked
            {
                // The WKID, icon index and name feed the hash, and Equals compares all three, so
                // equal instances still hash alike.
                int hashCode = (SpatialReferenceWkid * 397) ^ IconIndex;
                return (hashCode * 397) ^ (Name != null ? Name.GetHashCode() : 0);
            }
        }

        /// <summary>
        /// Indicates whether the current object is equal to another object of the same type.
        /// </summary>
        /// <param name="other">An object to compare with this object.</param>
        /// <returns>True if the current object is equal to the other parameter; otherwise false.</returns>
        public bool Equals(SpatialFeatureType other)
        {
            if (System.Object.ReferenceEquals(null, other)) return false;
            if (System.Object.ReferenceEquals(this, other)) return true;
            // Equality considers only the spatial reference WKID, icon index, catalog id and name.
            // Geometry type, basemap flag and layer key are not compared.
            return other.SpatialReferenceWkid == SpatialReferenceWkid && other.IconIndex == IconIndex && other.CatalogId == CatalogId &&
                   System.Object.Equals(other.Name, Name);
        }

        /// <summary>
        /// Stores the type, adding it when IsNew is set and modifying it otherwise.
        /// </summary>
        public void Save(Projects.IProjectStorage storage)
        {
            if (storage == null)
                throw new System.ArgumentNullException("storage");

            if (IsNew)
            {
                try
                {
                    // A type flagged new may already have a stored record.
                    // DuplicateRecordException falls back to Modify, so saving it updates the
                    // record instead of failing.
                    storage.Add(this);
                }
                catch (Common.Data.SqlCe.Exceptions.DuplicateRecordException)
                {
                    storage.Modify(this);
                }

                // IsNew is cleared only after Add or Modify returns. If Modify throws, the flag
                // stays set and the next Save tries Add again.
                IsNew = false;
            }
            else
                storage.Modify(this);
        }
    }
}
