namespace SELVEREN.Aspect.Features.Catalog
{
    /// <summary>
    /// A representation of a match between a category and a value.
    /// </summary>
    public class CategoryMatch
    {
        /// <summary>
        /// Constructs a CategoryMatch.
        /// </summary>
        /// <param name="catalogAttributeKey">The aspect key of the category</param>
        /// <param name="value">The aspect value that belongs to this category.</param>
        public CategoryMatch(CatalogAttributeKey catalogAttributeKey, string value)
        {
            CatalogAttributeKey = catalogAttributeKey;
            Value = value;
        }


        /// <summary>
        /// The catalogAttributeKey of the category.
        /// </summary>
        public CatalogAttributeKey CatalogAttributeKey { get; private set; }


        /// <summary>
        /// The string value that matches the category and part.
        /// </summary>
        public string Value { get; private set; }


        /// <summary>
        /// Test to see if this category match is the same as another category match.
        /// </summary>
        /// <param name="other">The other category match to compare to.</param>
        /// <returns></returns>
        public bool Equals(CategoryMatch other)
        {
            if (ReferenceEquals(null, other)) return false;
            if (ReferenceEquals(this, other)) return true;
            // Two matches are equal when both the attribute key and the value are equal, and a
            // null on both sides also counts as equal.
            return Equals(other.CatalogAttributeKey, CatalogAttributeKey) 
                && Equals(other.Value, Value);
        }

        /// <summary>
        /// Determines if this category match object is equal to another category match object.
        /// </summary>
        /// <param name="obj">The other object to compare to.</param>
        /// <returns>True if they're the same, false otherwise.</returns>
        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            // The exact type must match, so an instance of a subclass is never equal to a
            // CategoryMatch.
            if (obj.GetType() != typeof(CategoryMatch)) return false;
            return Equals((CategoryMatch)obj);
        }

        /// <summary>
        /// Provides a hash code for this category match.
        /// </summary>
        /// <returns>A hash code for this category match.</returns>
        public override int GetHashCode()
        {
            unchecked
            {
                // Null members hash as 0. Since * binds tighter than ^, this is (keyHash * 397) ^
                // valueHash, and unchecked lets the multiply wrap on overflow.
                return (CatalogAttributeKey != null ? CatalogAttributeKey.GetHashCode() : 0) * 397 ^ (Value != null ? Value.GetHashCode() : 0);
            }
        }

        /// <summary>
        /// Determines if the left category match is the same as the right category match.
        /// </summary>
        /// <param name="left">A category match value.</param>
        /// <param name="right">A category match value.</param>
        /// <returns>True if the left category match is the same as the right.</returns>
        public static bool operator ==(CategoryMatch left, CategoryMatch right)
        {
            // This calls object.Equals(left, right), which handles nulls on either side before
            // reaching the override.
            return Equals(left, right);
        }


        /// <summary>
        /// Determines if the left category match is different than the right category match.
        /// </summary>
        /// <param name="left">A category match value.</param>
        /// <param name="right">A category match value.</param>
        /// <returns>True if the left is different from the right, false otherwise.</returns>
        public static bool operator !=(CategoryMatch left, CategoryMatch right)
        {
            return !Equals(left, right);
        }
    }
}
