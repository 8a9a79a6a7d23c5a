namespace SELVEREN.Aspect.Features.Attributes {
	/// <summary>
	/// Represents the kinds of feature attributes.
	/// </summary>
	public enum AttributeType {
		Category, Descriptive, UserEntered, UserSelected,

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
