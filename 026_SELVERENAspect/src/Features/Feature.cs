namespace SELVEREN.Aspect.Features
{
    using DataStorage;

    /// <summary>
    /// A Feature is a GenericFeatureType/GeometryType combination (example: Building Outline/Polygon)
    /// </summary>
    public class Feature<T> 
        where T : FeatureType
    {
        /// <summary>
        /// Instantiates a Feature given a T feature type.
        /// </summary>
        /// <param name="catalogFeature"></param>
        public Feature(T catalogFeature)
        {
            // The feature starts with Key.Empty, so features of the same type compare equal until
            // a real key is assigned.
            FeatureType = catalogFeature;
            Key = Key.Empty;
        }

        /// <summary>
        /// Gets the unique key for the Feature.
        /// </summary>
        public Key Key { get; set; }

        /// <summary>
        /// Gets the feature type associated with this feature.
        /// </summary>
        public T FeatureType { get; protected set; }        

        #region Equality Members
        /// <summary>
        /// Compares to Features for equality and returns true if they are equal
        /// </summary>
        /// <param name="left">The left operant for the compare</param>
        /// <param name="right">The right operant for the compare</param>
        /// <returns>true if the Features are equal,otherwise false</returns>
        public static bool operator ==(Feature<T> left, Feature<T> right)
        {
            // The static object.Equals handles two nulls as equal and one null as unequal before
            // calling the virtual Equals.
            return Equals(left, right);
        }

        /// <summary>
        /// Compares two features for equality and return false if they are equal.
        /// </summary>
        /// <param name="left">The left operant for the compare.</param>
        /// <param name="right">The right operant for the compare.</param>
        /// <returns>true if the Features are equal, otherwise false.</returns>
        public static bool operator !=(Feature<T> left, Feature<T> right)
        {
            return !Equals(left, right);
        }

        /// <summary>
        /// Compares two Feature objects for equality.
        /// </summary>
        /// <param name="obj">The object to compare to this Feature object.</param>
        /// <returns>true if the objects are equal, otherwise false</returns>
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

            // If obj is a Feature of another T, or another type entirely, the cast gives null and
            // the typed Equals returns false.
            return Equals(obj as Feature<T>);
        }

        /// <summary>
        /// Gets a cross platform hashcode for this object
        /// </summary>
        /// <returns>a hashcode for this Feature object</returns>
        public override int GetHashCode()
        {
            unchecked
            {
                // Multiplying by 397 before the XOR keeps swapped key and type hashes from
                // colliding; unchecked lets the product wrap instead of throwing.
                return ((Key != null ? Key.GetHashCode() : 0) * 397) ^ (FeatureType != null ? FeatureType.GetHashCode() : 0);
            }
        }

        /// <summary>
        /// Compares two Feature objects for equality.
        /// </summary>
        /// <param name="other">Another Feature object to compare to this Feature object.</param>
        /// <returns>true if the Feature objects are equal, otherwise false</returns>
        public bool Equals(Feature<T> other)
        {
            if (ReferenceEquals(null, other))
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // Equality rests only on Key and FeatureType, matching the fields GetHashCode mixes,
            // so equal features hash alike.
            return Equals(other.Key, Key) && Equals(other.FeatureType, FeatureType);
        }
        
        #endregion
    }
}
