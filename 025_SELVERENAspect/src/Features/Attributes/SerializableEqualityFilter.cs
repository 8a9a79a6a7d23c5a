/*
 * Holds an equality filter as plain properties so it can be serialized, and turns it back into a
 * storage filter on demand. Equality and hashing cover the attribute name, the comparison and the
 * comparison value. The static GetAttributeFilter picks a storage overload from the runtime type
 * of the comparison value, and returns null when no overload fits.
 */
using System;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Logging;

namespace SELVEREN.Aspect.Features.Attributes
{
    [Serializable]
    public class SerializableEqualityFilter : IEqualityFilter, ISerializableAttributeFilter
    {
        /// <summary>
        /// Copies the three values of any equality filter; the reference is not kept.
        /// </summary>
        public SerializableEqualityFilter(IEqualityFilter equalityFilter)
        {
            AttributeName = equalityFilter.AttributeName;
            Comparison = equalityFilter.Comparison;
            ComparisonValue = equalityFilter.ComparisonValue;
        }

        public SerializableEqualityFilter()
        {
        }

        /// <summary>
        /// Builds a storage filter from this instance, so it returns null in the same cases as the
        /// static overload.
        /// </summary>
        public IAttributeFilter GetAttributeFilter(IProjectStorage storage)
        {
            return GetAttributeFilter(storage, this);
        }

        public ISerializableFilter GetSerializableFilter()
        {
            return this;
        }

        public string AttributeName { get; set; }
        public EqualityFilterComparison Comparison { get; set; }
        public Object ComparisonValue { get; set; }

        /// <summary>
        /// The comparison value is compared with object.Equals, so a boxed int 5 and a boxed double
        /// 5.0 are not equal.
        /// </summary>
        protected bool Equals(SerializableEqualityFilter other)
        {
            return string.Equals(AttributeName, other.AttributeName) && Comparison == other.Comparison && Equals(ComparisonValue, other.ComparisonValue);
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
            // Requires the exact same runtime type, so an instance of a derived class never equals
            // a base instance.
            if (obj.GetType() != GetType())
            {
                return false;
            }
            return Equals((SerializableEqualityFilter)obj);
        }

        public override int GetHashCode()
        {
            var hashCode = (AttributeName != null ? AttributeName.GetHashCode() : 0);
            // Mixes each part with the factor 397; a null name or value adds 0.
            hashCode = (hashCode * 397) ^ (int)Comparison;
            hashCode = (hashCode * 397) ^ (ComparisonValue != null ? ComparisonValue.GetHashCode() : 0);
            return hashCode;
        }

        public static IAttributeFilter GetAttributeFilter(IProjectStorage storage, IEqualityFilter filter)
        {
            if (filter.ComparisonValue is int)
            {
                return storage.GetEqualityFilter(filter.AttributeName, Convert.ToInt32(filter.ComparisonValue), filter.Comparison);
            }

            if (filter.ComparisonValue is double || filter.ComparisonValue is float)
            {
                return storage.GetEqualityFilter(filter.AttributeName, Convert.ToDouble(filter.ComparisonValue), filter.Comparison);
            }

            if (filter.ComparisonValue is DateTime)
            {
                return storage.GetEqualityFilter(filter.AttributeName, Convert.ToDateTime(filter.ComparisonValue), filter.Comparison);
            }

            if (filter.ComparisonValue != null)
            {
                ErrorLogger.Error("Failed to convert " + filter.ComparisonValue.GetType() + " to an AttributeEqualityFilter");
            }
            return null;
        }
    }
}
