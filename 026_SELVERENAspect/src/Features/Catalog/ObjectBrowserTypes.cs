namespace SELVEREN.Aspect.Features.Catalog {
	/// <summary>
	/// Represents what type of box is visible in the parts browser (e.g. objects, categories, or category values)
	/// </summary>
	public enum ObjectBrowserState {
		ObjectTypeMode, CategoryMode, CategoryValueMode, ObjectMode, DatabaseSelectionMode,

		// Names the programs use.
		Nothing = ObjectTypeMode,
		CatalogList = DatabaseSelectionMode,
	};

	/// <summary>
	/// Represents the navigation state of the object browser (forward & back buttons)
	/// </summary>
	public enum ObjectBrowserNavigationState {
		None, Back,

		// Names the programs use: the browser is in a subset (category) it can go back from.
		Category = Back,
		Subset = Back,
	};

}
