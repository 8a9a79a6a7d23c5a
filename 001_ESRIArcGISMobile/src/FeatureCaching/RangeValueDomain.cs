using System;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// A subclass of the IDomain that represents a range of values
    /// through a minimum and a maximum value.
    /// </summary>
    public sealed class RangeValueDomain : IDomain
    {
        /// <summary>
        /// Creates a new instance of the RangeValueDomain
        /// </summary>
        /// <param name="name">The name of the domain.</param>
        /// <param name="minValue">The minimum value of the range</param>
        /// <param name="maxValue">The maximum value of the range.</param>
        internal RangeValueDomain(string name, object minValue, object maxValue)
        {
            Name = name;
            MinimumValue = minValue;
            MaximumValue = maxValue;
        }

        #region IDomain Members

        /// <summary>
        /// Gets the name of the domain
        /// </summary>
        public string Name { get; private set; }

        /// <summary>
        /// Gets the minimum value of the range
        /// </summary>
        public object MinimumValue { get; private set; }

        /// <summary>
        /// Gets the maximum value of the range
        /// </summary>
        public object MaximumValue { get; private set; }

        /// <summary>
        /// Checks that the proposed value is valid for the range.  Returns <code>false</code> if
        /// the proposed value is not a valid value for this domain.
        /// </summary>
        /// <param name="proposedValue"></param>
        public bool Validate(object proposedValue)
        {
            // Null and DBNull are rejected before any comparison, whatever the range.
            if (proposedValue == null) return false;
            if (proposedValue == System.DBNull.Value) return false;
            // Both bounds are inclusive, so a value equal to MinimumValue or MaximumValue passes.
            IComparable value = MinimumValue as IComparable;
            // The bound's own CompareTo decides, so the proposed value must be a type it accepts.
            // For example, Int32.CompareTo throws ArgumentException when given a Double.
            if (value.CompareTo(proposedValue) > 0) return false;
            IComparable value2 = MaximumValue as IComparable;
            if (value2.CompareTo(proposedValue) < 0) return false;
            return true;
        }
        #endregion
    }
}
