/*
 * Holds an attribute equality test (attribute name, comparison kind and comparison value) in
 * serializable form and turns it back into a storage-specific filter on demand. GetAttributeFilter
 * hands the stored values to IProjectStorage.GetEqualityFilter, choosing the overload by the
 * runtime type of the comparison value. Equality and hashing use the same three values, so
 * instances with equal contents act as one key in sets or dictionaries.
 */
using System;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Logging;

namespace SELVEREN.Aspect.Features.Attributes
{
    [Serializable()]
    public class SerializableEqualityFilter : IEqualityFilter, ISerializableAttributeFilter, ISerializableFilter
    {
        //Normal constructor that requires an equalityfilter
        public SerializableEqualityFilter(IEqualityFilter equalityFilter)
        {
            // Copies the three values out of the given filter. A null argument throws
            // NullReferenceException here.
            this.AttributeName = equalityFilter.AttributeName;
            this.Comparison = equalityFilter.Comparison;
            this.ComparisonValue = equalityFilter.ComparisonValue;
        }

        //XML constructor
        public SerializableEqualityFilter()
        {
        }

        #region ISerializableAttributeFilter Members

        /// <summary>
        /// Returns a clone of the attribute's <see cref="IAttributeFilter"/>
        /// </summary>
        /// <param name="storage">The <see cref="IProjectStorage"/> for this project</param>
        /// <returns><see cref="IAttributeFilter"/></returns>
        public IAttributeFilter GetAttributeFilter(IProjectStorage storage)
        {
            return GetAttributeFilter(storage, this);
        }

        #endregion

        #region ISerializableFilter Members

        /// <summary>
        /// Returns a clone of the attribute's <see cref="ISerializableFilter"/>
        /// </summary>
        /// <returns><see cref="ISerializableFilter"/></returns>
        public ISerializableFilter GetSerializableFilter()
        {
            // Returns this same instance, since the object is already in serializable form.
            return this;
        }

        #endregion

        #region IEqualityFilter Members
        public string AttributeName { get; set; }

        public EqualityFilterComparison Comparison { get; set; }

        public object ComparisonValue { get; set; }

        #endregion

        #region Equals and GetHashCode implementation
        protected bool Equals(SerializableEqualityFilter other)
        {
            // The static object.Equals treats two nulls as equal and otherwise defers to the
            // value's own Equals. Boxed numbers therefore match only when both type and value
            // agree: an Int32 5 and a Double 5.0 differ.
            return String.Equals(this.AttributeName, other.AttributeName) && this.Comparison == other.Comparison && Equals(this.ComparisonValue, other.ComparisonValue);
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            // Requires the exact same runtime type, so a subclass instance never equals a base
            // instance even with identical values.
            if (obj.GetType() != this.GetType()) return false;
            return Equals((SerializableEqualityFilter)obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                int result = (this.AttributeName != null ? this.AttributeName.GetHashCode() : 0);
                // Combines the three parts by multiplying by 397 and then XORing. The unchecked
                // block makes overflow wrap instead of throwing, and a null name or value
                // contributes 0.
                result = (result * 397) ^ ((int)this.Comparison);
                result = (result * 397) ^ (this.ComparisonValue != null ? this.ComparisonValue.GetHashCode() : 0);
                return result;
            }
        }
        #endregion

        public static IAttributeFilter GetAttributeFilter(IProjectStorage storage, IEqualityFilter filter)
        {
            //convert serializable equalityfilter here
            if (filter.ComparisonValue is Int32)
            {
                return storage.GetEqualityFilter(filter.AttributeName,
                    Convert.ToInt32(filter.ComparisonValue), filter.Comparison);
            }
            // Single values are widened to double, so both floating-point types reach the double
            // overload.
            if (filter.ComparisonValue is Double || filter.ComparisonValue is Single)
            {
                return storage.GetEqualityFilter(filter.AttributeName,
                    Convert.ToDouble(filter.ComparisonValue), filter.Comparison);
            }
            if (filter.ComparisonValue is DateTime)
            {
                return storage.GetEqualityFilter(filter.AttributeName,
                    Convert.ToDateTime(filter.ComparisonValue), filter.Comparison);
            }

            // If we fall to here, there may be an issue (no need to throw an exception).
            if (filter.ComparisonValue != null)
                ErrorLogger.Error("Failed to convert " + filter.ComparisonValue.GetType() +
                    " to an AttributeEqualityFilter");

            // Reached for null values, with no log entry, and for strings or other unhandled
            // types, after the log entry. Either way the caller receives null instead of a filter.
            return null;
        }
    }
}
