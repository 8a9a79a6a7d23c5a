namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// An IStringFilter determines whether a string, typically a string attribute value,
    /// should be included in some kind collection based on the string filter.
    /// </summary>
    public interface IStringFilter : ISerializableAttributeFilter
    {
        /// <summary>
        /// How the attribute string is compared with ComparisonValue.
        /// </summary>
        StringFilterComparison Comparison { get; }

        string ComparisonValue { get; }
    }
}
