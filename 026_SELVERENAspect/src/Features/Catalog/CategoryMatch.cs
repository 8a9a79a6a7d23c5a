/*
 * Records one filtering step as a category key paired with the value chosen for it, with value
 * equality over both parts so matches can be compared and looked up.
 */
namespace SELVEREN.Aspect.Features.Catalog
{
    public class CategoryMatch
    {
        /// <summary>
        /// Both members are fixed at construction, so the hash code of a stored match never
        /// changes.
        /// </summary>
        public CategoryMatch(CatalogAttributeKey catalogAttributeKey, string value)
        {
            CatalogAttributeKey = catalogAttributeKey;
            Value = value;
        }

        public CatalogAttributeKey CatalogAttributeKey { get; private set; }
        public string Value { get; private set; }

        public bool Equals(CategoryMatch other)
        {
            if (ReferenceEquals(null, other)) return false;
            if (ReferenceEquals(this, other)) return true;
            // The key is compared with its own value equality, and Value is compared
            // case-sensitively.
            return Equals(other.CatalogAttributeKey, CatalogAttributeKey) && Equals(other.Value, Value);
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            if (obj.GetType() != typeof(CategoryMatch)) return false;
            return Equals((CategoryMatch)obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // A null key or null value adds 0 to the hash.
                return ((CatalogAttributeKey != null ? CatalogAttributeKey.GetHashCode() : 0) * 397) ^ (Value != null ? Value.GetHashCode() : 0);
            }
        }

        public static bool operator ==(CategoryMatch left, CategoryMatch right)
        {
            return Equals(left, right);
        }

        public static bool operator !=(CategoryMatch left, CategoryMatch right)
        {
            return !Equals(left, right);
        }
    }
}
