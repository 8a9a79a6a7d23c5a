namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// An IEqualityFilter compares attribute values for equality, using a <see cref="EqualityFilterComparison"/>
    /// </summary>
    public interface IEqualityFilter : ISerializableAttributeFilter
    {
        /// <summary>
        /// How the attribute value is compared with ComparisonValue, which is the right-hand
        /// operand.
        /// </summary>
        EqualityFilterComparison Comparison { get; }
        object ComparisonValue { get; }
    }
}
