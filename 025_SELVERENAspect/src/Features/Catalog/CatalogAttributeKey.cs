/*
 * Pairs a category name with a part type name so the pair can act as one key for a catalog
 * attribute. Equality and hashing cover both strings, and a null name is allowed.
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

        public string CategoryName { get; set; }
        public string PartTypeName { get; set; }

        public bool Equals(CatalogAttributeKey other)
        {
            if (ReferenceEquals(null, other))
                return false;
            if (ReferenceEquals(this, other))
                return true;
            // The static object.Equals calls handle null names, so two keys with the same null
            // name are equal. Non-null names are compared with string equality, which is exact and
            // case-sensitive.
            return Equals(other.CategoryName, CategoryName) && Equals(other.PartTypeName, PartTypeName);
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj))
                return false;
            if (ReferenceEquals(this, obj))
                return true;
            // This is an exact type check, so an instance of a derived type never equals a key of
            // this type. That keeps equality symmetric.
            if (obj.GetType() != typeof (CatalogAttributeKey))
                return false;
            return Equals((CatalogAttributeKey) obj);
        }

        public override int GetHashCode()
        {
            // Multiplying the first hash by 397 before the XOR makes keys with swapped names hash
            // differently. A null name contributes 0.
            return ((CategoryName != null
                         ? CategoryName.GetHashCode()
                         : 0)*397) ^
                   (PartTypeName != null
                        ? PartTypeName.GetHashCode()
                        : 0);
        }

        public static bool operator ==(CatalogAttributeKey left, CatalogAttributeKey right)
        {
            // object.Equals returns true for two nulls and false for one null before it reaches
            // the overridden Equals.
            return Equals(left, right);
        }

        public static bool operator !=(CatalogAttributeKey left, CatalogAttributeKey right)
        {
            return !Equals(left, right);
        }
    }
}
