/*
 * Plain, settable form of a string filter. It copies the name, comparison and value from any
 * IStringFilter and turns back into a live filter through the project storage.
 */
using System.Xml.Serialization;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Features.Attributes {
    [System.Serializable()]
    public class SerializableStringFilter : IStringFilter, ISerializableAttributeFilter {
        protected bool Equals(SerializableStringFilter other) {
            // Here string.Equals is ordinal and case-sensitive, and two null values count as
            // equal.
            return string.Equals(AttributeName, other.AttributeName) && Comparison == other.Comparison
                   && string.Equals(ComparisonValue, other.ComparisonValue);
        }

        public override bool Equals(object obj) {
            if (System.Object.ReferenceEquals(null, obj)) return false;
            if (System.Object.ReferenceEquals(this, obj)) return true;
            if (obj.GetType() != GetType()) return false;
            return Equals((SerializableStringFilter) obj);
        }

        public override int GetHashCode() {
            unchecked {
                // For example, a null name, a comparison whose enum value is 2 and a null value
                // give 0*397^2 = 2, then 2*397^0 = 794.
                int result = (AttributeName != null ? AttributeName.GetHashCode() : 0);
                result = (result*397) ^ (int) Comparison;
                result = (result*397) ^ (ComparisonValue != null ? ComparisonValue.GetHashCode() : 0);
                return result;
            }
        }

        /// <summary>
        /// Leaves every property at its default so the values can be set one at a time afterwards.
        /// </summary>
        public SerializableStringFilter() {
        }

        public SerializableStringFilter(IStringFilter stringFilter) {
            AttributeName = stringFilter.AttributeName;
            Comparison = stringFilter.Comparison;
            ComparisonValue = stringFilter.ComparisonValue;
        }

        public IAttributeFilter GetAttributeFilter(IProjectStorage storage) {
            return storage.GetStringFilter(AttributeName, ComparisonValue, Comparison);
        }

        /// <summary>
        /// The instance is already in serializable form, so it returns itself rather than a copy.
        /// </summary>
        public ISerializableFilter GetSerializableFilter() {
            return this;
        }

        public string AttributeName { get; set; }
        public StringFilterComparison Comparison { get; set; }
        public string ComparisonValue { get; set; }
    }
}
