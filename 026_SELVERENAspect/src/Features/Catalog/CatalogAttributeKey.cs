/*
 * Identifies a catalog category by its category name together with its part type name, with value
 * equality, so two keys built separately for the same pair compare equal in lookups, in Find and
 * with ==.
 */
namespace SELVEREN.Aspect.Features.Catalog
{
    public class CatalogAttributeKey
    {
        public CatalogAttributeKey(string categoryName, string partTypeName)
        {
            CategoryName = categoryName;
            PartTypeName = partTypeName;
        }

        /// <summary>
        /// Both properties are settable, so changing one after the key is stored in a hashed
        /// collection changes its hash code.
        /// </summary>
        public string CategoryName { get; set; }
        public string PartTypeName { get; set; }

        public bool Equals(CatalogAttributeKey other)
        {
            if (ReferenceEquals(null, other)) return false;
            if (ReferenceEquals(this, other)) return true;
            // The static object.Equals compares the strings by value, case-sensitively, and treats
            // two nulls as equal.
            return Equals(other.CategoryName, CategoryName) && Equals(other.PartTypeName, PartTypeName);
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            // Exact type check: an instance of a derived type never equals a CatalogAttributeKey.
            if (obj.GetType() != typeof(CatalogAttributeKey)) return false;
            return Equals((CatalogAttributeKey)obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // A null name hashes as 0, so a key with both names null has hash 0.
                return ((CategoryName != null ? CategoryName.GetHashCode() : 0) * 397) ^ (PartTypeName != null ? PartTypeName.GetHashCode() : 0);
            }
        }

        public static bool operator ==(CatalogAttributeKey left, CatalogAttributeKey right)
        {
            // The static Equals handles nulls before calling the override, so null == null is true
            // and null == key is false.
            return Equals(left, right);
        }

        public static bool operator !=(CatalogAttributeKey left, CatalogAttributeKey right)
        {
            return !Equals(left, right);
        }
    }
}
