/*
 * A base for attribute filters that hold a comparison kind and a value to compare against, giving
 * value equality over name, comparison and value, and converting to a serializable form through
 * SerializableEqualityFilter.
 */
using System;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Features.Attributes
{
    [Serializable]
    public abstract class AttributeEqualityFilter : AttributeFilter, IEqualityFilter
    {
        protected AttributeEqualityFilter(string attributeName, EqualityFilterComparison comparison,
                                          object comparisonValue)
            : base(attributeName)
        {
            Comparison = comparison;
            ComparisonValue = comparisonValue;
        }

        public EqualityFilterComparison Comparison { get; private set; }

        public object ComparisonValue { get; protected set; }

        protected bool Equals(AttributeEqualityFilter other)
        {
            // The static object.Equals handles a null ComparisonValue on either side, so two
            // filters with null values still match.
            return base.Equals(other) && Comparison == other.Comparison &&
                   Equals(ComparisonValue, other.ComparisonValue);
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

            // Runtime types must match exactly, so two different subclasses with the same name,
            // comparison and value are never equal.
            if (obj.GetType() != GetType())
            {
                return false;
            }

            return Equals((AttributeEqualityFilter) obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                int hashCode = base.GetHashCode();
                // Mixes the name hash, the comparison and the value with multiply-by-397 and XOR,
                // inside unchecked so overflow wraps instead of throwing.
                hashCode = (hashCode*397) ^ (int) Comparison;
                hashCode = (hashCode*397) ^ (ComparisonValue != null ? ComparisonValue.GetHashCode() : 0);
                return hashCode;
            }
        }

        public override IAttributeFilter GetAttributeFilter(IProjectStorage storage)
        {
            return SerializableEqualityFilter.GetAttributeFilter(storage, this);
        }

        public override ISerializableFilter GetSerializableFilter()
        {
            return new SerializableEqualityFilter(this);
        }
    }
}
