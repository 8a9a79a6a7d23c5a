namespace SELVEREN.Aspect.Features.Attributes {
	/// <summary>
	/// Indicates how two attributes should be compared using an AttributeEqualityFilter.
	/// </summary>
	public enum EqualityFilterComparison { Equal, GreaterThan, LessThan, GreaterThanOrEqual, LessThanOrEqual }

}
