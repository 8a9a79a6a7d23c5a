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
        UserSelected,

        // Names the programs use for the kinds above; a photo is kept apart from typed values.
        Catalog = Category,
        Relation = Category,
        ReadOnlyString = Descriptive,
        Guid = Descriptive,
        Required = UserEntered,
        EditableString = UserEntered,
        EditableNumeric = UserEntered,
        Field = UserEntered,
        Standard = UserEntered,
        Comments = UserEntered,
        Selectable = UserSelected,
        DiscreetPickList = UserSelected,
        Photo = 4,
    }
}
