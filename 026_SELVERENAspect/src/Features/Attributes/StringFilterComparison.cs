namespace SELVEREN.Aspect.Features.Attributes {
	/// <summary>
	/// Indicates how an attribute should be compared with a value using an AttributeStringFilter.
	/// </summary>
	public enum StringFilterComparison {
		IsExactly, Contains, DoesNotContain, IsNotNullOrEmpty, IsNullOrEmpty, IsNot,

		// Names the programs use; EndsWith matches the end of the value.
		Equals = IsExactly,
		NotEquals = IsNot,
		IsEmpty = IsNullOrEmpty,
		IsNotEmpty = IsNotNullOrEmpty,
		EndsWith = 6,
	}

}
