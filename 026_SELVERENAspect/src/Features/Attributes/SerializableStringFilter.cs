/*
 * A plain, serializable copy of a string filter's name, comparison and value, which rebuilds a
 * storage-backed filter from a project storage and compares by value.
 */
using System;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Features.Attributes
{
    [Serializable]
    public class SerializableStringFilter : IStringFilter
    {
        protected bool Equals(SerializableStringFilter other)
        {
            // string.Equals is ordinal and handles nulls, so two filters with null values and the
            // same name and comparison are equal.
            return string.Equals(AttributeName, other.AttributeName) && Comparison == other.Comparison &&
                   string.Equals(ComparisonValue, other.ComparisonValue);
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

            if (obj.GetType() != GetType())
            {
                return false;
            }

            return Equals((SerializableStringFilter) obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                int hashCode = AttributeName != null ? AttributeName.GetHashCode() : 0;
                hashCode = (hashCode*397) ^ (int) Comparison;
                hashCode = (hashCode*397) ^ (ComparisonValue != null ? ComparisonValue.GetHashCode() : 0);
                return hashCode;
            }
        }

        public SerializableStringFilter()
        {
        }

        /// <summary>
        /// Copies the three properties from any IStringFilter; a null argument throws
        /// NullReferenceException here.
        /// </summary>
        public SerializableStringFilter(IStringFilter stringFilter)
        {
            AttributeName = stringFilter.AttributeName;
            Comparison = stringFilter.Comparison;
            ComparisonValue = stringFilter.ComparisonValue;
        }

        public IAttributeFilter GetAttributeFilter(IProjectStorage storage)
        {
            // Storage receives the value before the comparison, unlike the order of the
            // properties.
            return storage.GetStringFilter(AttributeName, ComparisonValue, Comparison);
        }

        public ISerializableFilter GetSerializableFilter()
        {
            // Already serializable, so it returns itself rather than a copy; changes to the result
            // change this object.
            return this;
        }

        public string AttributeName { get; set; }

        public StringFilterComparison Comparison { get; set; }

        public string ComparisonValue { get; set; }
    }
}
