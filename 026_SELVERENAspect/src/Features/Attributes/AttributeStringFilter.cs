/*
 * Holds an attribute name, a comparison kind and a comparison value, all fixed at construction,
 * and provides value equality over them. GetAttributeFilter asks a project storage for its own
 * string filter built from the same three values, and GetSerializableFilter wraps this filter for
 * serialization.
 */
using System;

using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Features.Attributes
{
    [Serializable]
    public abstract class AttributeStringFilter : AttributeFilter, IStringFilter, ISerializableAttributeFilter, ISerializableFilter
    {
        protected AttributeStringFilter(string attributeName, string comparisonValue, StringFilterComparison comparison)
            : base(attributeName)
        {
            ComparisonValue = comparisonValue;
            Comparison = comparison;
        }

        public StringFilterComparison Comparison { get; private set; }

        public string ComparisonValue { get; private set; }

        /// <summary>
        /// Two filters are equal when the base comparison holds, the comparison kinds match and the
        /// values are ordinal-equal; two null values count as equal.
        /// </summary>
        protected bool Equals(AttributeStringFilter other)
        {
            return base.Equals(other)
                && Comparison == other.Comparison
                && string.Equals(ComparisonValue, other.ComparisonValue);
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
            // The runtime types must match exactly, so two different subclasses holding equal
            // values are not equal.
            if (obj.GetType() != GetType())
            {
                return false;
            }
            return Equals((AttributeStringFilter)obj);
        }

        public override int GetHashCode()
        {
            // Unchecked lets the multiplications by 397 wrap on overflow instead of throwing; a
            // null value contributes 0.
            unchecked
            {
                var hashCode = base.GetHashCode();
                hashCode = (hashCode * 397) ^ (int)Comparison;
                hashCode = (hashCode * 397) ^ (ComparisonValue != null ? ComparisonValue.GetHashCode() : 0);
                return hashCode;
            }
        }

        public override IAttributeFilter GetAttributeFilter(IProjectStorage storage)
        {
            return storage.GetStringFilter(AttributeName, ComparisonValue, Comparison);
        }

        public override ISerializableFilter GetSerializableFilter()
        {
            return new SerializableStringFilter(this);
        }
    }
}
