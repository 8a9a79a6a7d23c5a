namespace SELVEREN.Aspect.Features.Attributes {
	/// <summary>
	/// Indicates how two attributes should be compared using an AttributeEqualityFilter.
	/// </summary>
	public enum EqualityFilterComparison {
		Equal, GreaterThan, LessThan, GreaterThanOrEqual, LessThanOrEqual,

		// Names the programs use.
		Equals = Equal,
		IsGreaterThan = GreaterThan,
		IsLessThan = LessThan,
		IsGreaterThanOrEqualTo = GreaterThanOrEqual,
		IsLessThanOrEqualTo = LessThanOrEqual,
	}

}
