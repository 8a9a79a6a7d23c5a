namespace SELVEREN.Aspect.Features.Attributes {
	/// <summary>
	/// Represents the kinds of feature attributes.
	/// </summary>
	public enum AttributeType { Category, Descriptive, UserEntered, UserSelected }

}
