namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// Specifies the logical grouping of filters, e.g. "And" groups will only evaluate 
    /// to true for an object if all filters return true; "Or" groups will 
    /// evaluate to true if at least one filter returns true.
    /// </summary>
    public enum FilterCombinationType
    {
        /// <summary>
        /// The filters will be combined with the logical "and" operator.
        /// </summary>
        And,

        /// <summary>
        /// The filters will be combined with the logical "or" operator.
        /// </summary>
        Or,
    }
}
