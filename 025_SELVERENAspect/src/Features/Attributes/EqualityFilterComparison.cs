namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// Specifies the way in which an <see cref="IEqualityFilter" /> compares values.
    /// </summary>
    public enum EqualityFilterComparison
    {
        /// <summary>
        /// Members are implicit ints numbered from 0 in this order. Appending new members keeps
        /// existing values unchanged.
        /// </summary>
        Equal,
        GreaterThan,
        LessThan,
        GreaterThanOrEqual,
        LessThanOrEqual,

        // Names the programs use.
        Equals = Equal,
        IsGreaterThan = GreaterThan,
        IsLessThan = LessThan,
        IsGreaterThanOrEqualTo = GreaterThanOrEqual,
        IsLessThanOrEqualTo = LessThanOrEqual,
    }
}
