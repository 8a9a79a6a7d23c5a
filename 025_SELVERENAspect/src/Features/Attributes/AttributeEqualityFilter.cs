/*
 * Base for filters that compare one named attribute against a single value under an
 * EqualityFilterComparison. It adds the comparison and value to AttributeFilter's name for
 * equality and hashing, and passes conversion to and from storage to SerializableEqualityFilter.
 */
using System.Xml.Serialization;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features.Attributes {
    [System.Serializable()]
    public abstract class AttributeEqualityFilter : AttributeFilter, IEqualityFilter, ISerializableAttributeFilter {
        
        protected AttributeEqualityFilter(string attributeName, EqualityFilterComparison comparison, object comparisonValue)
            : base(attributeName) {
            Comparison = comparison;
            ComparisonValue = comparisonValue;
        }

        public EqualityFilterComparison Comparison { get; private set; }

        public object ComparisonValue { get; protected set; }

        
        /// <summary>
        /// Two filters match only when the base name check passes, the comparisons agree and
        /// object.Equals finds the values equal, so two null values count as equal.
        /// </summary>
        protected bool Equals(AttributeEqualityFilter other) {
            return base.Equals(other) && Comparison == other.Comparison
                   && object.Equals(ComparisonValue, other.ComparisonValue);
        }

        public override bool Equals(object obj) {
            if (System.Object.ReferenceEquals(null, obj)) return false;
            if (System.Object.ReferenceEquals(this, obj)) return true;
            if (obj.GetType() != GetType()) return false;
            return Equals((AttributeEqualityFilter) obj);
        }

        public override int GetHashCode() {
            int result = base.GetHashCode();
            // Each step multiplies the running hash by 397 and XORs in the next part; a null value
            // contributes 0.
            result = (result*397) ^ (int) Comparison;
            result = (result*397) ^ (ComparisonValue != null ? ComparisonValue.GetHashCode() : 0);
            return result;
        }

        public override IAttributeFilter GetAttributeFilter(Projects.IProjectStorage storage) {
            
            return SerializableEqualityFilter.GetAttributeFilter(storage, this);
        }

        public override ISerializableFilter GetSerializableFilter() {
            
            return new SerializableEqualityFilter(this);
        }
    }
}
