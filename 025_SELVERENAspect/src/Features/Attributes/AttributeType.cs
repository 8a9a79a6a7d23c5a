namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// The kind of value an attribute holds.
    /// </summary>
    public enum AttributeType
    {
        /// <summary>
        /// A "Category" attribute.
        /// </summary>
        Category,

        /// <summary>
        /// A "Descriptive" in-field attribute type.
        /// </summary>
        Descriptive,

        /// <summary>
        /// The "UserEntered" in-field attribute type.
        /// </summary>
        UserEntered,

        /// <summary>
        /// The "UserSelected" in-field attribute type.
        /// </summary>
        UserSelected
    }
}
