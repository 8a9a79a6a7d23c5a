/*
 * A feature typed by its catalog feature type, identified by a storage key. Two features are equal
 * when both their keys and their feature types are equal, and the == and != operators use the same
 * rule, so two unsaved features with the empty key and the same type compare equal.
 */
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features
{
    public class Feature<T> where T : FeatureType
    {
        public Feature(T catalogFeature)
        {
            FeatureType = catalogFeature;
            // Starts with the empty key until storage assigns one.
            Key = Key.Empty;
        }

        public Key Key { get; set; }

        public T FeatureType { get; protected set; }

        /// <summary>
        /// Goes through static object.Equals, which handles null on either side and otherwise calls
        /// the Equals override.
        /// </summary>
        public static bool operator ==(Feature<T> left, Feature<T> right)
        {
            return Equals(left, right);
        }

        public static bool operator !=(Feature<T> left, Feature<T> right)
        {
            return !Equals(left, right);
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

            // An object of another type becomes null here and so gives false.
            return Equals(obj as Feature<T>);
        }

        /// <summary>
        /// Uses the same two members as Equals, with the key hash multiplied by 397 before XOR.
        /// </summary>
        public override int GetHashCode()
        {
            return ((Key != null ? Key.GetHashCode() : 0) * 397) ^ ((FeatureType != null) ? FeatureType.GetHashCode() : 0);
        }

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
            return Equals(other.Key, Key) && Equals(other.FeatureType, FeatureType);
        }
    }
}
